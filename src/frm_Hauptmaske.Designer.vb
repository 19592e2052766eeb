<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_Hauptmaske
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frm_Hauptmaske))
        Me.T_IPAdresse = New System.Windows.Forms.TextBox()
        Me.T_Port = New System.Windows.Forms.TextBox()
        Me.B_Verbinden = New System.Windows.Forms.Button()
        Me.B_VerbindungPruefen = New System.Windows.Forms.Button()
        Me.T_Kennwort = New System.Windows.Forms.TextBox()
        Me.T_AnmeldeName = New System.Windows.Forms.TextBox()
        Me.T_DatenbankName = New System.Windows.Forms.TextBox()
        Me.T_SQLServerName = New System.Windows.Forms.TextBox()
        Me.T_Lizenz = New System.Windows.Forms.TextBox()
        Me.T_MobilKennung = New System.Windows.Forms.TextBox()
        Me.T_ComputerName = New System.Windows.Forms.TextBox()
        Me.T_NameAngemeldet = New System.Windows.Forms.TextBox()
        Me.B_Test = New System.Windows.Forms.Button()
        Me.B_Abmelden = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.B_AdressenSenden = New System.Windows.Forms.Button()
        Me.B_BelegeSenden = New System.Windows.Forms.Button()
        Me.B_ArtikelEmpfangen = New System.Windows.Forms.Button()
        Me.B_BerichteEmpfangen = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.T_InfoVersion = New System.Windows.Forms.TextBox()
        Me.T_TEST = New System.Windows.Forms.TextBox()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.T_Version = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'T_IPAdresse
        '
        Me.T_IPAdresse.Location = New System.Drawing.Point(2, 346)
        Me.T_IPAdresse.Name = "T_IPAdresse"
        Me.T_IPAdresse.Size = New System.Drawing.Size(169, 20)
        Me.T_IPAdresse.TabIndex = 2
        Me.T_IPAdresse.Visible = False
        '
        'T_Port
        '
        Me.T_Port.Location = New System.Drawing.Point(177, 372)
        Me.T_Port.Name = "T_Port"
        Me.T_Port.Size = New System.Drawing.Size(188, 20)
        Me.T_Port.TabIndex = 3
        Me.T_Port.Visible = False
        '
        'B_Verbinden
        '
        Me.B_Verbinden.Location = New System.Drawing.Point(7, 1)
        Me.B_Verbinden.Name = "B_Verbinden"
        Me.B_Verbinden.Size = New System.Drawing.Size(82, 23)
        Me.B_Verbinden.TabIndex = 4
        Me.B_Verbinden.Text = "verbinden"
        Me.B_Verbinden.UseVisualStyleBackColor = True
        '
        'B_VerbindungPruefen
        '
        Me.B_VerbindungPruefen.Location = New System.Drawing.Point(107, 1)
        Me.B_VerbindungPruefen.Name = "B_VerbindungPruefen"
        Me.B_VerbindungPruefen.Size = New System.Drawing.Size(104, 23)
        Me.B_VerbindungPruefen.TabIndex = 10
        Me.B_VerbindungPruefen.Text = "Verbindung prüfen"
        Me.B_VerbindungPruefen.UseVisualStyleBackColor = True
        '
        'T_Kennwort
        '
        Me.T_Kennwort.Location = New System.Drawing.Point(1, 398)
        Me.T_Kennwort.Name = "T_Kennwort"
        Me.T_Kennwort.Size = New System.Drawing.Size(170, 20)
        Me.T_Kennwort.TabIndex = 39
        Me.T_Kennwort.Visible = False
        '
        'T_AnmeldeName
        '
        Me.T_AnmeldeName.Location = New System.Drawing.Point(1, 372)
        Me.T_AnmeldeName.Name = "T_AnmeldeName"
        Me.T_AnmeldeName.Size = New System.Drawing.Size(170, 20)
        Me.T_AnmeldeName.TabIndex = 38
        Me.T_AnmeldeName.Visible = False
        '
        'T_DatenbankName
        '
        Me.T_DatenbankName.Location = New System.Drawing.Point(1, 450)
        Me.T_DatenbankName.Name = "T_DatenbankName"
        Me.T_DatenbankName.Size = New System.Drawing.Size(170, 20)
        Me.T_DatenbankName.TabIndex = 37
        Me.T_DatenbankName.Visible = False
        '
        'T_SQLServerName
        '
        Me.T_SQLServerName.Location = New System.Drawing.Point(1, 424)
        Me.T_SQLServerName.Name = "T_SQLServerName"
        Me.T_SQLServerName.Size = New System.Drawing.Size(170, 20)
        Me.T_SQLServerName.TabIndex = 36
        Me.T_SQLServerName.Visible = False
        '
        'T_Lizenz
        '
        Me.T_Lizenz.Location = New System.Drawing.Point(177, 398)
        Me.T_Lizenz.Name = "T_Lizenz"
        Me.T_Lizenz.Size = New System.Drawing.Size(188, 20)
        Me.T_Lizenz.TabIndex = 40
        Me.T_Lizenz.Visible = False
        '
        'T_MobilKennung
        '
        Me.T_MobilKennung.Location = New System.Drawing.Point(217, 3)
        Me.T_MobilKennung.Name = "T_MobilKennung"
        Me.T_MobilKennung.ReadOnly = True
        Me.T_MobilKennung.Size = New System.Drawing.Size(46, 20)
        Me.T_MobilKennung.TabIndex = 41
        Me.T_MobilKennung.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'T_ComputerName
        '
        Me.T_ComputerName.Location = New System.Drawing.Point(177, 424)
        Me.T_ComputerName.Name = "T_ComputerName"
        Me.T_ComputerName.Size = New System.Drawing.Size(188, 20)
        Me.T_ComputerName.TabIndex = 42
        Me.T_ComputerName.Visible = False
        '
        'T_NameAngemeldet
        '
        Me.T_NameAngemeldet.Location = New System.Drawing.Point(177, 450)
        Me.T_NameAngemeldet.Name = "T_NameAngemeldet"
        Me.T_NameAngemeldet.Size = New System.Drawing.Size(188, 20)
        Me.T_NameAngemeldet.TabIndex = 43
        Me.T_NameAngemeldet.Visible = False
        '
        'B_Test
        '
        Me.B_Test.Location = New System.Drawing.Point(290, 346)
        Me.B_Test.Name = "B_Test"
        Me.B_Test.Size = New System.Drawing.Size(75, 23)
        Me.B_Test.TabIndex = 45
        Me.B_Test.Text = "TEST"
        Me.B_Test.UseVisualStyleBackColor = True
        Me.B_Test.Visible = False
        '
        'B_Abmelden
        '
        Me.B_Abmelden.Location = New System.Drawing.Point(283, 3)
        Me.B_Abmelden.Name = "B_Abmelden"
        Me.B_Abmelden.Size = New System.Drawing.Size(75, 23)
        Me.B_Abmelden.TabIndex = 47
        Me.B_Abmelden.Text = "trennen"
        Me.B_Abmelden.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 5000
        '
        'B_AdressenSenden
        '
        Me.B_AdressenSenden.Location = New System.Drawing.Point(6, 19)
        Me.B_AdressenSenden.Name = "B_AdressenSenden"
        Me.B_AdressenSenden.Size = New System.Drawing.Size(82, 23)
        Me.B_AdressenSenden.TabIndex = 51
        Me.B_AdressenSenden.Text = "Adressen"
        Me.B_AdressenSenden.UseVisualStyleBackColor = True
        '
        'B_BelegeSenden
        '
        Me.B_BelegeSenden.Location = New System.Drawing.Point(6, 19)
        Me.B_BelegeSenden.Name = "B_BelegeSenden"
        Me.B_BelegeSenden.Size = New System.Drawing.Size(75, 23)
        Me.B_BelegeSenden.TabIndex = 52
        Me.B_BelegeSenden.Text = "Belege"
        Me.B_BelegeSenden.UseVisualStyleBackColor = True
        '
        'B_ArtikelEmpfangen
        '
        Me.B_ArtikelEmpfangen.Location = New System.Drawing.Point(6, 19)
        Me.B_ArtikelEmpfangen.Name = "B_ArtikelEmpfangen"
        Me.B_ArtikelEmpfangen.Size = New System.Drawing.Size(75, 23)
        Me.B_ArtikelEmpfangen.TabIndex = 53
        Me.B_ArtikelEmpfangen.Text = "Artikel"
        Me.B_ArtikelEmpfangen.UseVisualStyleBackColor = True
        '
        'B_BerichteEmpfangen
        '
        Me.B_BerichteEmpfangen.Enabled = False
        Me.B_BerichteEmpfangen.Location = New System.Drawing.Point(87, 19)
        Me.B_BerichteEmpfangen.Name = "B_BerichteEmpfangen"
        Me.B_BerichteEmpfangen.Size = New System.Drawing.Size(75, 23)
        Me.B_BerichteEmpfangen.TabIndex = 54
        Me.B_BerichteEmpfangen.Text = "Berichte"
        Me.B_BerichteEmpfangen.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.B_AdressenSenden)
        Me.GroupBox1.Location = New System.Drawing.Point(1, 30)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(94, 49)
        Me.GroupBox1.TabIndex = 55
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "aktualisieren"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.B_BerichteEmpfangen)
        Me.GroupBox2.Controls.Add(Me.B_ArtikelEmpfangen)
        Me.GroupBox2.Location = New System.Drawing.Point(196, 30)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(169, 49)
        Me.GroupBox2.TabIndex = 56
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "empfangen"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.B_BelegeSenden)
        Me.GroupBox3.Location = New System.Drawing.Point(101, 31)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(89, 48)
        Me.GroupBox3.TabIndex = 57
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "senden"
        '
        'ListBox1
        '
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Location = New System.Drawing.Point(1, 85)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(405, 420)
        Me.ListBox1.TabIndex = 58
        '
        'T_InfoVersion
        '
        Me.T_InfoVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.T_InfoVersion.Location = New System.Drawing.Point(1, 508)
        Me.T_InfoVersion.Name = "T_InfoVersion"
        Me.T_InfoVersion.ReadOnly = True
        Me.T_InfoVersion.Size = New System.Drawing.Size(405, 20)
        Me.T_InfoVersion.TabIndex = 59
        '
        'T_TEST
        '
        Me.T_TEST.Location = New System.Drawing.Point(178, 345)
        Me.T_TEST.Name = "T_TEST"
        Me.T_TEST.Size = New System.Drawing.Size(100, 20)
        Me.T_TEST.TabIndex = 60
        Me.T_TEST.Visible = False
        '
        'Timer2
        '
        Me.Timer2.Interval = 5000
        '
        'T_Version
        '
        Me.T_Version.Location = New System.Drawing.Point(364, 3)
        Me.T_Version.Name = "T_Version"
        Me.T_Version.Size = New System.Drawing.Size(35, 20)
        Me.T_Version.TabIndex = 61
        Me.T_Version.Visible = False
        '
        'frm_Hauptmaske
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(406, 528)
        Me.Controls.Add(Me.T_Version)
        Me.Controls.Add(Me.T_TEST)
        Me.Controls.Add(Me.T_InfoVersion)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.B_Test)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.B_Abmelden)
        Me.Controls.Add(Me.T_NameAngemeldet)
        Me.Controls.Add(Me.T_ComputerName)
        Me.Controls.Add(Me.T_MobilKennung)
        Me.Controls.Add(Me.T_Lizenz)
        Me.Controls.Add(Me.T_Kennwort)
        Me.Controls.Add(Me.T_AnmeldeName)
        Me.Controls.Add(Me.T_DatenbankName)
        Me.Controls.Add(Me.T_SQLServerName)
        Me.Controls.Add(Me.B_VerbindungPruefen)
        Me.Controls.Add(Me.B_Verbinden)
        Me.Controls.Add(Me.T_Port)
        Me.Controls.Add(Me.T_IPAdresse)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frm_Hauptmaske"
        Me.Text = "Daten mit OBRORIO SERVER synchronisieren"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents T_IPAdresse As System.Windows.Forms.TextBox
    Friend WithEvents T_Port As System.Windows.Forms.TextBox
    Friend WithEvents B_Verbinden As System.Windows.Forms.Button
    Friend WithEvents B_VerbindungPruefen As System.Windows.Forms.Button
    Friend WithEvents T_Kennwort As System.Windows.Forms.TextBox
    Friend WithEvents T_AnmeldeName As System.Windows.Forms.TextBox
    Friend WithEvents T_DatenbankName As System.Windows.Forms.TextBox
    Friend WithEvents T_SQLServerName As System.Windows.Forms.TextBox
    Friend WithEvents T_Lizenz As System.Windows.Forms.TextBox
    Friend WithEvents T_MobilKennung As System.Windows.Forms.TextBox
    Friend WithEvents T_ComputerName As System.Windows.Forms.TextBox
    Friend WithEvents T_NameAngemeldet As System.Windows.Forms.TextBox
    Friend WithEvents B_Test As System.Windows.Forms.Button
    Friend WithEvents B_Abmelden As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents B_AdressenSenden As System.Windows.Forms.Button
    Friend WithEvents B_BelegeSenden As System.Windows.Forms.Button
    Friend WithEvents B_ArtikelEmpfangen As System.Windows.Forms.Button
    Friend WithEvents B_BerichteEmpfangen As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents T_InfoVersion As System.Windows.Forms.TextBox
    Friend WithEvents T_TEST As System.Windows.Forms.TextBox
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents T_Version As System.Windows.Forms.TextBox
End Class
