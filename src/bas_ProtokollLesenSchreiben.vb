''' <summary>
''' Keeps two plain text files in the working directory, log.txt and Artikel.txt. The DateiAnlegen
''' subs empty them, the Schreiben subs append one line through Log, and the Lesen subs pass every
''' line to DumpLog. DumpLog echoes lines to the console, lists the non-empty ones in ListBox1 of
''' frm_Hauptmaske and switches buttons when a line starts with an article-count or license marker.
''' Schreiben writes nothing itself; it rereads log.txt into the list.
''' </summary>
Module bas_ProtokollLesenSchreiben
    Public Sub Schreiben()

        LesenDatei()

    End Sub

    Public Sub DateiAnlegen()
        Dim path As String
        Dim Meldung As String

        path = "log.txt"
        Meldung = ""

        ' Opening with append set to False creates the file or truncates it to zero length, and
        ' writing the empty string leaves it empty.
        Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(path, False)
            sw.Write(Meldung)
        End Using

    End Sub

    Public Sub DateiAnlegenArtikel()
        Dim path As String
        Dim Meldung As String

        path = "Artikel.txt"
        Meldung = ""

        Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(path, False)
            sw.Write(Meldung)
        End Using

    End Sub

    Public Sub LesenDatei()
        Using sr As System.IO.StreamReader = System.IO.File.OpenText("log.txt")
            DumpLog(sr)
        End Using

    End Sub

    Public Sub LesenDateiArtikel()
        Using sr As System.IO.StreamReader = System.IO.File.OpenText("Artikel.txt")
            DumpLog(sr)
        End Using

    End Sub


    Public Sub SchreibenDatei(ByVal MeldungString)

        Using sw As System.IO.StreamWriter = System.IO.File.AppendText("log.txt")
            Log(MeldungString, sw)
        End Using

    End Sub

    Public Sub SchreibenDateiArtikel(ByVal MeldungString)

        Using sw As System.IO.StreamWriter = System.IO.File.AppendText("Artikel.txt")
            Log(MeldungString, sw)
        End Using

    End Sub

    ''' <summary>
    ''' The writer is closed after its single line, so each SchreibenDatei call opens, appends to
    ''' and closes the file again.
    ''' </summary>
    Public Sub Log(ByVal logMessage As String, ByVal w As System.IO.TextWriter)

        w.WriteLine(logMessage)

        w.Close()


    End Sub


    ''' <summary>
    ''' Lines are handled in file order, so when both markers occur the later line sets the final
    ''' button states. The list box is not cleared here, so each call appends every non-empty line
    ''' the file holds, including lines shown by earlier calls.
    ''' </summary>
    Public Sub DumpLog(ByVal r As System.IO.StreamReader)

        Dim line As String
        line = r.ReadLine()
        Do While Not line Is Nothing

            Console.WriteLine(line)
            If Not line = "" Then
                ' The prefix length of 24 is exactly the marker's length, so any article count
                ' after the colon still matches; the same holds for the 21-character license
                ' marker below.
                If Left(line, 24) = "Artikelanzahl empfangen:" Then
                    frm_Hauptmaske.Timer2.Enabled = False
                    frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = True

                End If
                If Left(line, 21) = "Lizenzüberprüfung: OK" Then
                    frm_Hauptmaske.B_AdressenSenden.Enabled = True
                    frm_Hauptmaske.B_BelegeSenden.Enabled = True
                    frm_Hauptmaske.B_ArtikelEmpfangen.Enabled = True
                    frm_Hauptmaske.B_BerichteEmpfangen.Enabled = False
                End If
                frm_Hauptmaske.ListBox1.Items.Add(line)
            End If
            line = r.ReadLine()
        Loop
        r.Close()

    End Sub

End Module
