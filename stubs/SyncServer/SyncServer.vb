' Stand-in für den Sync-Server des Mobile-Clients: ein echter Server ist hier nicht zu haben.
' Nur zum Testen: gibt empfangene Zeilen entschlüsselt aus und antwortet einfach.
' Aufruf: SyncServer [Port] (Standard 5780). Konsole: "datei <Pfad>", "abmelden <Text>".

Module bas_SyncServer
    Private Const Verschluesselungsstaerke = 256
    Private Verbindungen As New List(Of Verbindung)

    Private Class Verbindung
        Public client As TcpClient
        Public stream_w As StreamWriter
        Public stream_r As StreamReader
        Public AdressenErwartet As Integer = -1
        Public AdressenEmpfangen As Integer
    End Class

    Sub Main(ByVal args() As String)
        Dim Port As Integer
        Dim listener As TcpListener
        Dim t_konsole As Thread
        Dim t_empfaenger As Thread
        Dim con As Verbindung

        Port = 5780
        If args.Length > 0 Then Port = CInt(args(0))
        listener = New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Console.WriteLine("Sync-Server (Stand-in) auf 127.0.0.1:" & Port)

        t_konsole = New Thread(AddressOf KonsoleLesen)
        t_konsole.IsBackground = True
        t_konsole.Start()

        Do
            con = New Verbindung
            con.client = listener.AcceptTcpClient()
            con.stream_w = New StreamWriter(con.client.GetStream)
            con.stream_r = New StreamReader(con.client.GetStream)
            SyncLock Verbindungen
                Verbindungen.Add(con)
            End SyncLock
            Console.WriteLine("Client verbunden: " & con.client.Client.RemoteEndPoint.ToString)
            t_empfaenger = New Thread(AddressOf Empfaenger)
            t_empfaenger.Start(con)
        Loop
    End Sub

    Private Sub Empfaenger(ByVal con As Verbindung)
        Dim v As String
        Do
            Try
                v = con.stream_r.ReadLine()
            Catch ex As Exception
                v = Nothing
            End Try
            If v Is Nothing Then Exit Do
            Try
                v = Decrypt(Verschluesselungsstaerke, v, "<ENCRYPTION_KEY>")
            Catch ex As Exception
                Console.WriteLine("Nicht entschlüsselbar: " & ex.Message)
                Continue Do
            End Try
            Console.WriteLine(v)
            If Not Verarbeiten(con, v) Then Exit Do
        Loop
        Schliessen(con)
    End Sub

    ' False: Verbindung beenden.
    Private Function Verarbeiten(ByVal con As Verbindung, ByVal v As String) As Boolean
        Dim Praefix As String
        Dim Text As String
        Dim pos As Integer

        pos = InStr(v, "|")
        If pos = 0 Then Return True
        Praefix = Left(v, pos - 1)
        Text = Mid(v, pos + 1)

        Select Case Praefix
            Case "client.Verschluesselungsstaerke."
                Senden(con, "client.Verschluesselungsstaerke.Server.|Verschlüsselungsstärke Server: " & Verschluesselungsstaerke)
            Case "client.Version."
                Senden(con, "client.Versionpruefung.Server.|Versionprüfung Server: " & Text & " empfangen")
            Case "client.Anmeldung.Lizenz."
                Senden(con, "client.Anmeldung.Lizenz.|Lizenzüberprüfung: Lizenz " & Text & " ungültig")
            Case "client.Adressen.Anzahl"
                con.AdressenErwartet = 0
                con.AdressenEmpfangen = 0
                pos = InStr(Text, "Anzahl ")
                If pos > 0 Then con.AdressenErwartet = CInt(Val(Mid(Text, pos + 7)))
                If con.AdressenErwartet = 0 Then Senden(con, "client.Adressen.|0 Adressen empfangen")
            Case "client.Adressen."
                con.AdressenEmpfangen = con.AdressenEmpfangen + 1
                If con.AdressenErwartet < 0 Or con.AdressenEmpfangen = con.AdressenErwartet Then
                    Senden(con, "client.Adressen.|" & con.AdressenEmpfangen & " Adressen empfangen")
                End If
            Case "client.Artikel."
                ArtikelSenden(con)
            Case "client.Abmeldung."
                Return False
        End Select
        Return True
    End Function

    Private Sub ArtikelSenden(ByVal con As Verbindung)
        Dim Anzahl As Integer

        Anzahl = 0
        For Each Zeile As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "Artikel.txt"))
            If Trim(Zeile) <> "" Then
                Senden(con, "client.Artikel.|" & Zeile)
                Anzahl = Anzahl + 1
            End If
        Next
        Senden(con, "client.Anzahl.Artikel|Artikelanzahl empfangen: " & Anzahl)
    End Sub

    Private Sub Senden(ByVal con As Verbindung, ByVal SendenString As String)
        Try
            SyncLock con
                con.stream_w.WriteLine(Encrypt(Verschluesselungsstaerke, SendenString, "<ENCRYPTION_KEY>"))
                con.stream_w.Flush()
            End SyncLock
        Catch ex As Exception
            Console.WriteLine("Senden: " & ex.Message)
        End Try
    End Sub

    Private Sub Schliessen(ByVal con As Verbindung)
        SyncLock Verbindungen
            If Not Verbindungen.Remove(con) Then Return
        End SyncLock
        Try
            con.client.Close()
        Catch ex As Exception
        End Try
        Console.WriteLine("Client getrennt.")
    End Sub

    Private Function AlleVerbindungen() As Verbindung()
        SyncLock Verbindungen
            Return Verbindungen.ToArray()
        End SyncLock
    End Function

    Private Sub KonsoleLesen()
        Dim Zeile As String
        Dim Befehl As String
        Dim Rest As String
        Dim pos As Integer

        Do
            Zeile = Console.ReadLine()
            If Zeile Is Nothing Then Return ' Eingabe zu Ende: Server läuft weiter
            Zeile = Trim(Zeile) & " "
            pos = InStr(Zeile, " ")
            Befehl = LCase(Left(Zeile, pos - 1))
            Rest = Trim(Mid(Zeile, pos + 1))

            If Befehl = "datei" Then
                DateiSenden(Rest)
            ElseIf Befehl = "abmelden" Then
                For Each con As Verbindung In AlleVerbindungen()
                    Senden(con, "client.Abmeldung.Server.|" & Rest)
                    Schliessen(con)
                Next
            ElseIf Befehl <> "" Then
                Console.WriteLine("Befehle: datei <Pfad> | abmelden <Text>")
            End If
        Loop
    End Sub

    Private Sub DateiSenden(ByVal Pfad As String)
        Dim bytes() As Byte
        Dim DateiName As String

        Try
            bytes = File.ReadAllBytes(Pfad)
        Catch ex As Exception
            Console.WriteLine("Datei nicht lesbar: " & ex.Message)
            Return
        End Try
        DateiName = Path.GetFileName(Pfad)
        For Each con As Verbindung In AlleVerbindungen()
            Senden(con, "client.info." & DateiName & ";" & bytes.Length)
            Senden(con, "client.file." & Convert.ToBase64String(bytes))
        Next
        Console.WriteLine("Datei gesendet: " & DateiName)
    End Sub
End Module
