Imports System.Threading

Imports System.IO
Imports System.Net.Sockets
Module bas_SendenEmpfangen
    ''' <summary>
    ''' Passed as the first argument to both the Encrypt and the Decrypt call and announced to the
    ''' server at login, so sending and receiving use the same value.
    ''' </summary>
    Private Const Verschluesselungsstaerke = 256
    ''' <summary>
    ''' Shared by every sub here and by the receive thread; Verbinden replaces it on each call, and
    ''' both empfaenger and VerbindungSchliessen close it.
    ''' </summary>
    Private client As TcpClient
    ''' <summary>
    ''' Used only by Senden and created over the client's network stream after a successful connect.
    ''' </summary>
    Private stream_w As StreamWriter
    Private stream_r As StreamReader
    Private t_empfaenger As Threading.Thread
    Private AbmeldungServer As String
    Private TextVerschluesseln As String
    ''' <summary>
    ''' Returns the text after the first "|": for "client.Adressen.|Hallo" InStr gives 17, the
    ''' length is 22, and Right keeps 5 characters, "Hallo". Without a "|" InStr gives 0 and the
    ''' whole string comes back.
    ''' </summary>
    Function MeldungConsole(ByVal TextString)
        Dim position As Integer
        position = InStr(TextString, "|")
        Return Right(TextString, Len(TextString) - position)
    End Function

    ''' <summary>
    ''' Verbinden appends one entry for each successful connection.
    ''' </summary>
    Private list As New List(Of userlist)
    Public Sub Verbinden()

        AbmeldungServer = ""

        client = New TcpClient

        Try

            ' T_Port is text that is converted to the port number implicitly; text that is not a
            ' valid number, or a refused connection, ends in the Catch, which resets the buttons
            ' to the disconnected state.
            client.Connect(frm_Hauptmaske.T_IPAdresse.Text, frm_Hauptmaske.T_Port.Text)
        Catch ex As Exception

            frm_Hauptmaske.ListBox1.Items.Add("Fehler beim Verbinden")
            frm_Hauptmaske.B_Verbinden.Enabled = True
            frm_Hauptmaske.B_Abmelden.Enabled = False
            frm_Hauptmaske.B_AdressenSenden.Enabled = False
            frm_Hauptmaske.B_BelegeSenden.Enabled = False
            frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = False
            frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False
            Return

        End Try

        If client.Connected Then
            frm_Hauptmaske.ListBox1.Items.Add("Verbindung OK")
            frm_Hauptmaske.B_Verbinden.Enabled = False
            frm_Hauptmaske.B_Abmelden.Enabled = True
            stream_w = New StreamWriter(client.GetStream)
            ' The receive thread does not read through this reader; it gets a second StreamReader
            ' over the same network stream in its userlist.
            stream_r = New StreamReader(client.GetStream)

            ' Each outgoing message is a tag ending in "|" followed by text, the same layout
            ' empfaenger parses. The four login messages are sent before the receive thread
            ' starts, and any replies wait in the network stream until it reads them.
            Senden("client.Anmeldung.|Anmeldung: " & frm_Hauptmaske.T_MobilKennung.Text & " / " & frm_Hauptmaske.T_NameAngemeldet.Text & " / " & Now.Date & " " & Now.ToLongTimeString)
            Senden("client.Version.|Clientversion: " & frm_Hauptmaske.T_Version.Text)
            Senden("client.Verschluesselungsstaerke.|Verschlüsselungsstärke: " & Verschluesselungsstaerke)
            Senden("client.Anmeldung.Lizenz.|" & frm_Hauptmaske.T_Lizenz.Text)

            Dim con As New userlist
            con.stream_r = New StreamReader(client.GetStream)
            con.maske = frm_Hauptmaske


            list.Add(con)
            ' userlist is a Structure, so the thread works on its own copy, and the filename it
            ' sets later never reaches the entry stored in list.
            t_empfaenger = New System.Threading.Thread(AddressOf empfaenger)
            t_empfaenger.Start(con)
        Else
            frm_Hauptmaske.ListBox1.Items.Add("Fehler beim Verbinden")
            frm_Hauptmaske.B_Verbinden.Enabled = True
            frm_Hauptmaske.B_Abmelden.Enabled = False
            frm_Hauptmaske.B_AdressenSenden.Enabled = False
            frm_Hauptmaske.B_BelegeSenden.Enabled = False
            frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = False
            frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Runs on the background thread and handles one line per pass. Each line is decrypted and then
    ''' tested by independent Ifs, so one line can trigger more than one handler.
    ''' </summary>
    Private Sub empfaenger(ByVal con As userlist)
        Do
            Dim v As String = Nothing
            Try

                v = con.stream_r.ReadLine()

                v = Decrypt(Verschluesselungsstaerke, v, "<ENCRYPTION_KEY>")

                ' These status replies are only appended to log.txt from this thread; the list box
                ' shows them once LesenDatei runs on the form's thread, as it does after a server
                ' logout.
                If Left(v, 40) = "client.Verschluesselungsstaerke.Server.|" Then SchreibenDatei(MeldungConsole(v))

                If Left(v, 25) = "client.Anmeldung.Lizenz.|" Then SchreibenDatei(MeldungConsole(v))
                If Left(v, 25) = "client.Abmeldung.Lizenz.|" Then SchreibenDatei(MeldungConsole(v))
                If Left(v, 31) = "client.Versionpruefung.Server.|" Then SchreibenDatei(MeldungConsole(v))

                If Left(v, 25) = "client.Abmeldung.Server.|" Then
                    SchreibenDatei(MeldungConsole(v))
                    client.Close()
                    ' Controls may only be touched on the form's thread, so LesenDatei is queued
                    ' there with BeginInvoke; the IsHandleCreated check avoids the exception
                    ' BeginInvoke raises when the form has no window handle.
                    If con.maske.IsHandleCreated Then con.maske.BeginInvoke(New MethodInvoker(AddressOf LesenDatei))
                    Return

                End If

                ' InStr returns a position and any non-zero value counts as True, so this tag
                ' matches anywhere in the line, unlike the prefix checks around it.
                If InStr(v, "client.Adressen.|") Then SchreibenDatei(MeldungConsole(v))
                If Left(v, 16) = "client.Artikel.|" Then ArtikelEmpfangen(MeldungConsole(v))
                If Left(v, 22) = "client.Anzahl.Artikel|" Then ArtikelOK(MeldungConsole(v))

                ' #### sichern von benutzten variblen in con.
                If InStr(v, "client.info.") Then
                    ' The tag "client.info." is 12 characters long, so Mid from 13 keeps what
                    ' follows; for "client.info.a.txt;10" the split gives "a.txt" as the name for
                    ' the next client.file. line. Reassigning v also stops the file check below
                    ' from matching this line.
                    v = Mid(v, 13)
                    Dim l() As String
                    l = Split(v, ";")
                    con.filename = l(0)
                End If
                If InStr(v, "client.file.") Then
                    v = Mid(v, 13)
                    ' This relies on an earlier client.info. line having set con.filename; without
                    ' one, Path.Combine receives Nothing and throws, and the Catch skips the line
                    ' because v is set.
                    Dim bytes() As Byte = Convert.FromBase64String(v)
                    Dim basisPfad As String = System.IO.Path.GetFullPath(My.Application.Info.DirectoryPath)
                    Dim zielPfad As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(basisPfad, con.filename))
                    ' Only paths that resolve inside the application folder are written: a name
                    ' such as "..\a.txt" leaves the folder, fails the prefix test and is dropped
                    ' without notice. The appended separator keeps a sibling folder whose name
                    ' merely begins with the same text from matching.
                    If zielPfad.StartsWith(basisPfad.TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                        ' WriteAllBytes replaces an existing file of the same name.
                        System.IO.File.WriteAllBytes(zielPfad, bytes)
                    End If

                End If
            Catch ex As Exception
                ' Eine Zeile, die sich nicht verarbeiten lässt, beendet den Empfang nicht; nur wenn nichts
                ' mehr zu lesen ist, wird geschlossen und die Verbindung im Thread der Maske geprüft.
                If v Is Nothing Then
                    client.Close()
                    ' dAddText matches VerbindungPruefen's single argument, and "True" makes it
                    ' report in the list box; with the client already closed it takes one of its
                    ' failure paths.
                    If con.maske.IsHandleCreated Then con.maske.BeginInvoke(New dAddText(AddressOf VerbindungPruefen), "True")
                    Return
                End If
            End Try
        Loop While True


    End Sub


    ''' <summary>
    ''' Abmelden is disabled first so it stays off even if the rest throws.
    ''' </summary>
    Public Sub VerbindungSchliessen(ByVal MeldungString)

        frm_Hauptmaske.B_Abmelden.Enabled = False

        Try
            If client.Connected Then
                frm_Hauptmaske.B_Verbinden.Enabled = True
                frm_Hauptmaske.B_Abmelden.Enabled = False
                frm_Hauptmaske.B_AdressenSenden.Enabled = False
                frm_Hauptmaske.B_BelegeSenden.Enabled = False
                frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = False
                frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False
                ' An empty message closes without telling the server; otherwise the logout message
                ' is sent while the socket is still open, before Close.
                If MeldungString <> "" Then
                    frm_Hauptmaske.ListBox1.Items.Add(MeldungString)
                    Senden("client.Abmeldung.|" & MeldungString)
                End If

                client.Close()
            Else
                frm_Hauptmaske.ListBox1.Items.Add("Verbindung war schon geschlossen.")
                frm_Hauptmaske.B_Verbinden.Enabled = True
                frm_Hauptmaske.B_Abmelden.Enabled = False
                frm_Hauptmaske.B_AdressenSenden.Enabled = False
                frm_Hauptmaske.B_BelegeSenden.Enabled = False
                frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = False
                frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False
            End If
        Catch ex As Exception
            frm_Hauptmaske.ListBox1.Items.Add("Verbindung war schon geschlossen.")
            frm_Hauptmaske.B_Verbinden.Enabled = True
            frm_Hauptmaske.B_Abmelden.Enabled = False
            frm_Hauptmaske.B_AdressenSenden.Enabled = False
            frm_Hauptmaske.B_BelegeSenden.Enabled = False
            frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = False
            frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False
        End Try


    End Sub

    ''' <summary>
    ''' Each call encrypts the string and sends it as one line. When there is no connection, or the
    ''' write fails, the message is lost, "keine Verbindung" is listed and the buttons return to the
    ''' disconnected state.
    ''' </summary>
    Public Sub Senden(ByVal SendenString)
        Try
            If client.Connected Then
                SendenString = Encrypt(Verschluesselungsstaerke, SendenString, "<ENCRYPTION_KEY>")

                stream_w.WriteLine(SendenString)
                ' Flush sends the line now instead of leaving it in the StreamWriter's buffer.
                stream_w.Flush()

            Else
                frm_Hauptmaske.ListBox1.Items.Add("keine Verbindung")
                frm_Hauptmaske.B_Verbinden.Enabled = True
                frm_Hauptmaske.B_Abmelden.Enabled = False
                frm_Hauptmaske.B_AdressenSenden.Enabled = False
                frm_Hauptmaske.B_BelegeSenden.Enabled = False
                frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = False
                frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False


            End If
        Catch ex As Exception
            frm_Hauptmaske.ListBox1.Items.Add("keine Verbindung")
            frm_Hauptmaske.B_Verbinden.Enabled = True
            frm_Hauptmaske.B_Abmelden.Enabled = False
            frm_Hauptmaske.B_AdressenSenden.Enabled = False
            frm_Hauptmaske.B_BelegeSenden.Enabled = False
            frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = False
            frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False


        End Try

    End Sub


    ''' <summary>
    ''' Returns "OK" or "FEHLER" and sets the buttons to match; only the argument "True" adds
    ''' "Verbindung OK" to the list. B_BerichteEmpfangen stays disabled in every branch.
    ''' </summary>
    Public Function VerbindungPruefen(ByVal MelungTrueFalse)
        Dim VerbindungOK As Object
        VerbindungOK = "FEHLER"
        Try
            If client.Connected Then
                VerbindungOK = "OK"
                If MelungTrueFalse = "True" Then frm_Hauptmaske.ListBox1.Items.Add("Verbindung OK")
                frm_Hauptmaske.B_Verbinden.Enabled = False
                frm_Hauptmaske.B_Abmelden.Enabled = True
                frm_Hauptmaske.B_AdressenSenden.Enabled = True
                frm_Hauptmaske.B_BelegeSenden.Enabled = True
                frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = True
                frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False

            Else

                frm_Hauptmaske.ListBox1.Items.Add("keine Verbindung")
                frm_Hauptmaske.B_Verbinden.Enabled = True
                frm_Hauptmaske.B_Abmelden.Enabled = False
                frm_Hauptmaske.B_AdressenSenden.Enabled = False
                frm_Hauptmaske.B_BelegeSenden.Enabled = False
                frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = False
                frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False


            End If
        Catch ex As Exception
            frm_Hauptmaske.ListBox1.Items.Add("keine Verbindung")
            frm_Hauptmaske.B_Verbinden.Enabled = True
            frm_Hauptmaske.B_Abmelden.Enabled = False
            frm_Hauptmaske.B_AdressenSenden.Enabled = False
            frm_Hauptmaske.B_BelegeSenden.Enabled = False
            frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = False
            frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False
        End Try
        Return VerbindungOK
    End Function

    ''' <summary>
    ''' The order matters: Verbinden reads T_IPAdresse, T_Port, T_MobilKennung, T_NameAngemeldet,
    ''' T_Version and T_Lizenz, so every step that fills the form runs before it.
    ''' </summary>
    Public Sub HauptmaskeStarten()
        frm_Hauptmaske.T_ComputerName.Text = System.Environment.MachineName
        DateiAnlegen()
        ' Leaves log.txt holding a single empty line, which DumpLog skips.
        SchreibenDatei("")
        DatabaseIniAuslesen()
        LizenzAuslesen()
        BenutzerAngemeldet()

        ' Set after DatabaseIniAuslesen, so this port replaces any [Port] value read from
        ' Database.ini.
        frm_Hauptmaske.T_Port.Text = "5780"


        Verbinden()

    End Sub

    ''' <summary>
    ''' Signature used to queue VerbindungPruefen on the form's thread with one string argument.
    ''' </summary>
    Private Delegate Sub dAddText(ByVal text As String)

    ''' <summary>
    ''' Per-connection state handed to the receive thread: Verbinden sets stream_r and maske, and
    ''' empfaenger fills filename from client.info. lines.
    ''' </summary>
    Private Structure userlist
        Public stream_w As StreamWriter
        Public stream_r As StreamReader
        Public filename As String
        Public maske As frm_Hauptmaske
    End Structure

End Module
