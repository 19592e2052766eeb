' Gemeinsame Hilfen der Tests: Datenbank aus Database.ini, Hauptfenster, Warten mit laufender
' Nachrichtenschleife und ein Server, dessen Rolle der Test selbst spielt.
Module Hilfen
    ''' <summary>
    ''' Folder of the form's assembly; Database.ini is read from here, and received files must stay
    ''' inside it.
    ''' </summary>
    Public ReadOnly Ordner As String = Path.GetDirectoryName(GetType(frm_Hauptmaske).Assembly.Location)

    ''' <summary>
    ''' Each call opens a new connection from four ini entries; the stored password entry passes
    ''' through SQLKennwort first.
    ''' </summary>
    Private Function Verbindung() As SqlConnection
        Dim ini As String = Path.Combine(Ordner, "Database.ini")
        Dim v As New SqlConnection("Data Source=" & IniAuslesen(ini, "[ServerHaupt]") & ";Database=" & IniAuslesen(ini, "[ServerDatenbank]") & _
            ";User ID=" & IniAuslesen(ini, "[Anmeldename]") & ";Password=" & SQLKennwort(IniAuslesen(ini, "[Kennwort]")))
        v.Open()
        Return v
    End Function

    Public Function Sql(ByVal anweisung As String, ByVal ParamArray werte() As Object) As Object
        Using v As SqlConnection = Verbindung(), befehl As SqlCommand = v.CreateCommand()
            befehl.CommandText = anweisung
            For i As Integer = 0 To werte.Length - 1
                befehl.Parameters.AddWithValue("@p" & i, werte(i))
            Next
            Return befehl.ExecuteScalar()
        End Using
    End Function

    ' Frische Standardinstanz des Hauptfensters, gezeigt, so dass Load läuft.
    Public Function Hauptmaske() As frm_Hauptmaske
        ' Clearing the My.Forms default instance makes the next access build a new form, so Load
        ' runs again for every test.
        Global.OBRORIO.Mobile.Client.My.MyProject.Forms.frm_Hauptmaske = Nothing
        Dim f As frm_Hauptmaske = Global.OBRORIO.Mobile.Client.My.MyProject.Forms.frm_Hauptmaske
        f.Show()
        ' Lets the messages queued by Show be processed before the test reads fields.
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' Polls every 50 ms while pumping messages, since the form's events run on this thread; the
    ''' final check lets a success right at the deadline still count.
    ''' </summary>
    Public Function Warten(ByVal bedingung As Func(Of Boolean), Optional ByVal sekunden As Integer = 15) As Boolean
        Dim ende As Date = Now.AddSeconds(sekunden)
        Do Until bedingung() OrElse Now > ende
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return bedingung()
    End Function

    Public Function Liste(ByVal f As frm_Hauptmaske) As String
        ' Joins entries with LF, so tests can search all messages at once or split them again.
        Return String.Join(vbLf, f.ListBox1.Items.Cast(Of Object).Select(Function(x) CStr(x)))
    End Function

    Public Function Log() As String
        Return File.ReadAllText("log.txt")
    End Function
End Module

' Ein Server auf eigenem Port, dessen Rolle der Test spielt: er nimmt einen Client an, liest dessen
' Zeilen mit Decrypt und schickt Zeilen mit Encrypt.
Public Class Testserver
    ''' <summary>
    ''' Port 0 lets the system choose a free port; Port reads it back for the form's port field.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Private leser As StreamReader
    Private schreiber As StreamWriter
    Public ReadOnly Zeilen As New List(Of String)
    Public Geschlossen As Boolean

    ''' <summary>
    ''' Listening starts before the form connects; the background thread accepts without blocking
    ''' the test and without keeping the process alive.
    ''' </summary>
    Public Sub New()
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Annehmen)
        t.IsBackground = True
        t.Start()
    End Sub

    Public ReadOnly Property Port As String
        Get
            Return CStr(CType(listener.LocalEndpoint, IPEndPoint).Port)
        End Get
    End Property

    Private Sub Annehmen()
        ' Exactly one client is accepted, and reader and writer exist only after it connects, so
        ' Senden and Trennen need a connected client.
        Dim client As TcpClient = listener.AcceptTcpClient()
        schreiber = New StreamWriter(client.GetStream())
        leser = New StreamReader(client.GetStream())
        Try
            Dim zeile As String = leser.ReadLine()
            ' Each line is decrypted with the shared key and stored; any exception ends the loop
            ' quietly, and Geschlossen is set either way.
            Do Until zeile Is Nothing
                ' Locked because tests read Zeilen through Enthaelt from their own thread.
                SyncLock Zeilen
                    Zeilen.Add(Decrypt(256, zeile, "<ENCRYPTION_KEY>"))
                End SyncLock
                zeile = leser.ReadLine()
            Loop
        Catch ex As Exception
        End Try
        Geschlossen = True
    End Sub

    ' Der Server schließt die Verbindung von sich aus, ohne Abmeldung.
    Public Sub Trennen()
        schreiber.Close()
    End Sub

    Public Function Enthaelt(ByVal anfang As String) As Boolean
        SyncLock Zeilen
            Return Zeilen.Any(Function(z) z.StartsWith(anfang))
        End SyncLock
    End Function

    Public Sub Senden(ByVal zeile As String)
        schreiber.WriteLine(Encrypt(256, zeile, "<ENCRYPTION_KEY>"))
        schreiber.Flush()
    End Sub
End Class
