''' <summary>
''' On load, the form fills the version and machine-name fields, creates and empties the protocol
''' file, reads the ini settings, then calls the database routines for login data, connection,
''' licence and logged-in user before testing the server connection. The buttons then drive the
''' session. Connect empties the protocol again and starts Timer1, which reads that file once. Each
''' send or receive button acts only when VerbindungPruefen returns "OK". Logout and closing the
''' form both pass a logout text built from the mobile ID, the user name and the current time to
''' VerbindungSchliessen.
''' </summary>
Public Class frm_Hauptmaske

#Region "Variablen"

    ''' <summary>
    ''' Shown in T_Version; the info text set in HauptmaskeStarten repeats the same number as its
    ''' own literal, so both must change together.
    ''' </summary>
    Private Const VersionProgramm As String = "1.2.08"

#End Region


    Public Sub HauptmaskeStarten()

        T_InfoVersion.Text = "copyright© 2013-2015 by M.CONNECT® Systemhaus GmbH Version 1.2.08"
        T_Version.Text = VersionProgramm
        T_ComputerName.Text = Environment.MachineName

        'Datei Protokoll anlegen und den Inhalt leeren
        bas_ProtokollLesenSchreiben.DateiAnlegen()
        ' Passing an empty string empties the protocol file that DateiAnlegen has just ensured
        ' exists.
        bas_ProtokollLesenSchreiben.SchreibenDatei("")

        'aus Mobildienst.ini Datei die Sicherheits-Informationen auslesen
        bas_IniAuslesen.DatabaseIniAuslesen()

        'Datenbank auflisten
        bas_DatenbankLesenSchreiben.AnmeldeImformationen()

        'Geräteanmeldung lesen / schreiben
        bas_DatenbankLesenSchreiben.DatenbankVerbindung()
        ' Runs after DatenbankVerbindung, and BenutzerAngemeldet follows it, so these steps depend
        ' on the connection having been attempted first.
        bas_DatenbankLesenSchreiben.LizenzAuslesen()
        bas_DatenbankLesenSchreiben.BenutzerAngemeldet()

        'automatisch den Port eingeben, auch ohne Datenbank
        If T_Port.Text = "" Then T_Port.Text = "5780"

        'Verbindung zum Server testen
        bas_SendenEmpfangen.VerbindungPruefen("False")

    End Sub

    Private Sub B_Verbinden_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Verbinden.Click

        'symbol zur warteanzeige
        Cursor.Current = Cursors.WaitCursor

        'Datei Protokoll anlegen und den Inhalt leeren
        bas_ProtokollLesenSchreiben.DateiAnlegen()
        bas_ProtokollLesenSchreiben.SchreibenDatei("")

        'verbinden
        bas_SendenEmpfangen.Verbinden()


        ' Timer1 reads the protocol file on its first tick and then switches itself off, so each
        ' connect gives one delayed read after Verbinden returns.
        Timer1.Enabled = True

        ' symbol zur warteanzeige wieder aus
        Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' The message has the form "Abmeldung: ID / Name / date time", the same text that B_Abmelden
    ''' sends.
    ''' </summary>
    Private Sub frm_Hauptmaske_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        'Abmeldung: Gtest 25.10.2013 09:56:40

        bas_SendenEmpfangen.VerbindungSchliessen("Abmeldung: " & T_MobilKennung.Text & " / " & T_NameAngemeldet.Text & " / " & Now.Date & " " & Now.ToLongTimeString)

    End Sub

    Private Sub frm_Hauptmaske_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'alles starten
        HauptmaskeStarten()

    End Sub

    Private Sub B_VerbindungPruefen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_VerbindungPruefen.Click
        'verbindung prüfen
        bas_SendenEmpfangen.VerbindungPruefen("True")
    End Sub


    Private Sub B_Senden_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If bas_SendenEmpfangen.VerbindungPruefen("True") = "OK" Then

            'ip adressen noch angeben
            bas_DatenbankLesenSchreiben.AdressenSenden()
        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        bas_ProtokollLesenSchreiben.LesenDatei()
        Timer1.Enabled = False
    End Sub

    Private Sub B_Abmelden_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Abmelden.Click
        ' Resets the buttons to the logged-out state, where only Verbinden stays enabled, before
        ' the session is closed.
        B_Verbinden.Enabled = True
        B_Abmelden.Enabled = False
        B_AdressenSenden.Enabled = False
        B_BelegeSenden.Enabled = False
        B_ArtikelEmpfangen.Enabled = False
        B_BerichteEmpfangen.Enabled = False
        bas_SendenEmpfangen.VerbindungSchliessen("Abmeldung: " & T_MobilKennung.Text & " / " & T_NameAngemeldet.Text & " / " & Now.Date & " " & Now.ToLongTimeString)

    End Sub

    Private Sub B_AdressenSenden_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_AdressenSenden.Click

        ' If the check does not return "OK", nothing is sent and the button state is left
        ' unchanged.
        If bas_SendenEmpfangen.VerbindungPruefen("False") = "OK" Then

            ' The button is off while AdressenSenden runs and is turned back on after it returns.
            B_AdressenSenden.Enabled = False

            'ip adressen 
            bas_DatenbankLesenSchreiben.AdressenSenden()

            B_AdressenSenden.Enabled = True

        End If

    End Sub

    Private Sub B_BelegeSenden_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_BelegeSenden.Click

        If bas_SendenEmpfangen.VerbindungPruefen("False") = "OK" Then
            B_BelegeSenden.Enabled = False

            'belege senden
            bas_DatenbankLesenSchreiben.RechnungenSenden()
            ' Invoices go first, then delivery notes, both covered by the single connection check
            ' above.
            bas_DatenbankLesenSchreiben.LieferscheineSenden()

            B_BelegeSenden.Enabled = True

        End If
    End Sub

    Private Sub B_ArtikelEmpfangen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_ArtikelEmpfangen.Click
        If bas_SendenEmpfangen.VerbindungPruefen("False") = "OK" Then
            'Datei Protokoll anlegen und den Inhalt leeren
            bas_ProtokollLesenSchreiben.DateiAnlegenArtikel()
            ' The article protocol is created and emptied before Timer2 starts, so the ticks read
            ' only this run's output.
            bas_ProtokollLesenSchreiben.SchreibenDateiArtikel("")


            ' The button is switched off here, and this handler does not turn it back on after
            ' ArtikelAktualisieren returns.
            B_ArtikelEmpfangen.Enabled = False
            Timer2.Enabled = True
            bas_DatenbankLesenSchreiben.ArtikelAktualisieren()

        End If


    End Sub

    ''' <summary>
    ''' Reads the article protocol on every tick; unlike Timer1, this handler leaves its timer
    ''' running.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        ' Timer 2

        bas_ProtokollLesenSchreiben.LesenDateiArtikel()

    End Sub


End Class
