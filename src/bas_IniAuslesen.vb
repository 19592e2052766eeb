''' <summary>
''' Reads connection settings from Database.ini in the application folder and copies them into the
''' text boxes of frm_Hauptmaske, where each value sits on the line right after its bracketed key
''' line. DatabaseIniAuslesen calls IniAuslesen once per key, and each call reopens and rescans the
''' whole file. SQLKennwort is a separate helper that keeps every sixth character of a string.
''' </summary>
Module bas_IniAuslesen
    Private PfadDatenbank As String
    Private suchen02 As String

    ''' <summary>
    ''' Each whole line is compared exactly with the key, brackets included; on a match the next
    ''' line becomes the result and is consumed, so it is never tested as a key itself. Scanning
    ''' continues to the end, so a repeated key yields its last value and a missing key yields an
    ''' empty string.
    ''' </summary>
    Function IniAuslesen(ByVal PfadDatei, ByVal Suchen)
        suchen02 = Suchen
        Dim read As System.IO.StreamReader
        Dim Ergebnis = ""

        read = My.Computer.FileSystem.OpenTextFileReader(PfadDatei)

        Dim Zeile As String
        Do
            Zeile = read.ReadLine

            If Zeile = suchen02 Then
                Ergebnis = read.ReadLine
            End If
        Loop While Not Zeile Is Nothing
        read.Close()
        IniAuslesen = Ergebnis
    End Function

    ''' <summary>
    ''' Keeps characters 6, 12, 18 and so on: for "abcdefghijkl" Temp goes 5 then 11, picking "f"
    ''' and "l", and stops at 17 because 12 is not above it. Input of six characters or fewer gives
    ''' an empty string.
    ''' </summary>
    Function SQLKennwort(ByVal Kennwort)
        Dim NeuesKennwort As String
        Dim Temp As String
        NeuesKennwort = ""
        Temp = 5
        Do While Len(Kennwort) > Temp
            NeuesKennwort = NeuesKennwort & Mid(Kennwort, Temp + 1, 1)
            Temp = Temp + 6

        Loop
        SQLKennwort = NeuesKennwort
    End Function

    Sub DatabaseIniAuslesen()
        ' Kennworte aus der Database.ini aus dem Rootordner auslesen und in die Textboxen kopieren

        PfadDatenbank = My.Application.Info.DirectoryPath

        With frm_Hauptmaske
            .T_Port.Text = IniAuslesen(PfadDatenbank & "\Database.ini", "[Port]")
            .T_IPAdresse.Text = IniAuslesen(PfadDatenbank & "\Database.ini", "[IPAdresse]")

            .T_SQLServerName.Text = IniAuslesen(PfadDatenbank & "\Database.ini", "[ServerHaupt]")
            .T_DatenbankName.Text = IniAuslesen(PfadDatenbank & "\Database.ini", "[ServerDatenbank]")
            .T_AnmeldeName.Text = IniAuslesen(PfadDatenbank & "\Database.ini", "[Anmeldename]")
            .T_Kennwort.Text = IniAuslesen(PfadDatenbank & "\Database.ini", "[Kennwort]")
        End With

    End Sub
End Module
