Imports System.Data.SqlClient

''' <summary>
''' All methods here share one ADODB connection and two recordsets held in module fields, so the
''' ADODB methods must run one after another and only after DatenbankVerbindung has opened the
''' connection.
''' </summary>
Module bas_DatenbankLesenSchreiben
    ''' <summary>
    ''' Login values copied from the main form by AnmeldeImformationen; both connection builders
    ''' read them, so that method has to run before either builder is used.
    ''' </summary>
    Private SQLServerName As String
    Private DatenbankName As String
    Private AnmeldeName As String
    Private Kennwort As String

    ''' <summary>
    ''' conn is opened by DatenbankVerbindung and closed by DatenbankVerbindungSchliessen; rs holds
    ''' the outer record set of a send or receive run, and rs2 holds the nested one for positions,
    ''' rich texts and the matchcode and EAN rows.
    ''' </summary>
    Private conn As New ADODB.Connection()
    Private rs As New ADODB.Recordset()
    Private SQL As String
    Private rs2 As New ADODB.Recordset()
    Private SQL2 As String
    Private X As String
    Private SQLString As String


    ''' <summary>
    ''' These are module fields rather than locals, so the error handler in ArtikelEmpfangen can
    ''' report which column and type were being written when the failure happened.
    ''' </summary>
    Private SpaltenName As String
    Private SpaltenWert As String
    Private SpaltenTyp As String

    Private TextVerschluesseln As String

    ''' <summary>
    ''' Appending an empty string turns Nothing into "" and any other value into its string form;
    ''' doubling each single quote keeps the value inside an N'...' literal, e.g. O'Brien becomes
    ''' O''Brien.
    ''' </summary>
    Private Function SQLText(ByVal Wert As Object) As String
        Return Replace(Wert & "", "'", "''")
    End Function

    ''' <summary>
    ''' Reads the four login boxes of frm_Hauptmaske into the module fields; GetConnectionString and
    ''' DatenbankVerbindung see only the values from the last call.
    ''' </summary>
    Public Sub AnmeldeImformationen()
        With frm_Hauptmaske
            SQLServerName = .T_SQLServerName.Text
            DatenbankName = .T_DatenbankName.Text
            AnmeldeName = .T_AnmeldeName.Text
            ' The password box text goes through SQLKennwort, and only its result is stored and
            ' later placed in the connection strings.
            Kennwort = SQLKennwort(.T_Kennwort.Text)
        End With
    End Sub

    ''' <summary>
    ''' Builds the SqlClient connection string used by LizenzAuslesen and BenutzerAngemeldet,
    ''' choosing SQL login or Windows login from the stored credentials.
    ''' </summary>
    Public Function GetConnectionString() As String
        Dim myConnectionString As String

        ' Both fields must be non-empty for a SQL login: with AnmeldeName "u1" and an empty
        ' Kennwort the Else branch uses integrated security and ignores the user name; before
        ' AnmeldeImformationen has run, both are Nothing, which compares equal to "", so the same
        ' branch is taken.
        If AnmeldeName <> "" And Kennwort <> "" Then
            myConnectionString = "USER=" & AnmeldeName & ";Password=" & Kennwort & ";Data Source=" & _
                    SQLServerName & ";Database=" & DatenbankName
        Else
            myConnectionString = "Data Source=" & SQLServerName & ";Database=" & _
                        DatenbankName & ";Integrated Security=SSPI;"
        End If

        Return myConnectionString
    End Function

#Region "SQL-Methoden"
    ''' <summary>
    ''' Reads the licence number and mobile ID from the first row of the permission table into the
    ''' form; the mobile ID later prefixes the count and article messages sent by the other methods.
    ''' </summary>
    Public Sub LizenzAuslesen()
        SQLString = "SELECT TOP 1 " & _
                     "Lizenznummer," & _
                    "MobilKennung " & _
            "FROM tbl_S_ServiceBerechtigung01"

        Dim myConnectionString As String = GetConnectionString()
        Using myConnection As New SqlConnection(myConnectionString)
            myConnection.Open()

            Dim myCommand As SqlCommand = myConnection.CreateCommand()
            myCommand.CommandText = SQLString

            Dim myDataReader As SqlDataReader = myCommand.ExecuteReader()
            ' TOP 1 limits the loop to at most one pass; when there is no row or the first column
            ' is DBNull, both text boxes keep their previous contents.
            While myDataReader.Read()
                If myDataReader(0) Is System.DBNull.Value Then
                Else
                    frm_Hauptmaske.T_Lizenz.Text = myDataReader(0)
                    frm_Hauptmaske.T_MobilKennung.Text = myDataReader(1)
                End If
            End While

            myDataReader.Close()
            myConnection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Looks up the computer named in T_ComputerName, joined to its address record, and shows the
    ''' stored computer name and the person's name on the form.
    ''' </summary>
    Public Sub BenutzerAngemeldet()
        SQLString = "SELECT tbl_S_Computer.ComputerName, tbl_S_Computer.Angemeldet, tbl_AD_Adressen.Name_Vorname " & _
            "FROM   tbl_AD_Adressen INNER JOIN " & _
                         "tbl_S_Computer ON tbl_AD_Adressen.AdressenNr = tbl_S_Computer.AdressenNr " & _
            "WHERE (tbl_S_Computer.ComputerName = @ComputerName)"

        Dim myConnectionString As String = GetConnectionString()
        Using myConnection As New SqlConnection(myConnectionString)
            myConnection.Open()

            Dim myCommand As SqlCommand = myConnection.CreateCommand()
            myCommand.CommandText = SQLString
            ' The computer name is passed as a parameter rather than concatenated, so quotes in
            ' the box need no escaping.
            myCommand.Parameters.AddWithValue("@ComputerName", frm_Hauptmaske.T_ComputerName.Text)

            Dim myDataReader As SqlDataReader = myCommand.ExecuteReader()
            While myDataReader.Read()
                If myDataReader(0) Is System.DBNull.Value Then
                Else
                    ' Writes back into the same box that supplied the search value; if several
                    ' rows match, the last one read wins, and with no match the form stays
                    ' unchanged.
                    frm_Hauptmaske.T_ComputerName.Text = myDataReader(0)
                    frm_Hauptmaske.T_NameAngemeldet.Text = myDataReader(2)
                End If
            End While

            myDataReader.Close()
            myConnection.Close()
        End Using
    End Sub

#End Region

    ''' <summary>
    ''' Opens the shared ADODB connection with the same credential rule as GetConnectionString, but
    ''' in OLE DB syntax; any failure is swallowed, so later rs.Open calls on the closed connection
    ''' fail inside their own handlers and show a message box.
    ''' </summary>
    Public Sub DatenbankVerbindung()
        Try

            ' Verbindung herstellen
            If AnmeldeName <> "" And Kennwort <> "" Then
                conn.Open("Provider = SQLOLEDB" & _
                       ";user id = " & AnmeldeName & _
                       ";password = " & Kennwort & _
                       " ;Initial Catalog = " & DatenbankName & _
                       " ;Data Source = " & SQLServerName)
            Else
                ' Without a complete SQL login, Windows authentication is used and the user id is
                ' left empty.
                conn.Open("Provider = SQLOLEDB" & _
                             ";INTEGRATED SECURITY=SSPI" & _
                              ";PERSIST SECURITY INFO=FALSE" & _
                              ";USER ID=" & _
                              ";Initial Catalog = " & DatenbankName & _
                              " ;Data Source = " & SQLServerName)
            End If


        Catch ex As Exception
            'Server oder Datenbank nicht erreichbar 
        End Try
    End Sub

    ''' <summary>
    ''' Errors from Close are ignored, e.g. when the connection was never opened because
    ''' DatenbankVerbindung failed.
    ''' </summary>
    Public Sub DatenbankVerbindungSchliessen()
        Try
            conn.Close()
        Catch ex As Exception

        End Try
    End Sub

#Region "Adressen senden"


    ''' <summary>
    ''' Sends every address whose AdressenArt is '2': first one count message, then one message per
    ''' row listing every column as Name;Value; pairs.
    ''' </summary>
    Public Sub AdressenSenden()
        Dim i As Double = 0
        Dim SendeString As String = ""

        Try
            SQL = "SELECT * FROM tbl_AD_Adressen WHERE (AdressenArt = N'2')"
            ' A keyset cursor is used because it reports RecordCount before the rows are read; the
            ' count is shown in the list box and sent ahead of the rows.
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

            frm_Hauptmaske.ListBox1.Items.Add("Adressen: Anzahl " & rs.RecordCount & " wurden gesendet.")
            Senden("client.Adressen.Anzahl|" & _
                   frm_Hauptmaske.T_MobilKennung.Text & _
                   " / Adressen: Anzahl " & rs.RecordCount & " wurden empfangen.")

            Do While Not rs.EOF

                i = 0
                SendeString = ""
                ' j only counts the passes, and i is the zero-based field index: with 3 fields, j
                ' runs 1, 2, 3 and i reads fields 0, 1, 2.
                For j As Integer = 1 To rs.Fields.Count Step 1
                    If SendeString <> "" Then
                        SendeString = SendeString & rs.Fields(i).Name & ";" & rs.Fields(i).Value & ";"
                    Else
                        SendeString = rs.Fields(i).Name & ";" & rs.Fields(i).Value & ";"
                    End If

                    i = i + 1
                Next
                ' Example message for columns Name and Ort:
                ' "client.Adressen.|Name;Meier;Ort;Bonn;", always ending with a semicolon.
                Senden("client.Adressen.|" & _
                   SendeString)

                rs.MoveNext()
            Loop

            rs.Close()
        Catch ex As Exception
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            MsgBox("Adresse senden: " & ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Sends each checked delivery note not yet sent (geprueft02 '1', MobilStatus '0'), then its
    ''' positions and its four free texts, and finally marks the row as sent so the next run skips
    ''' it.
    ''' </summary>
    Public Sub LieferscheineSenden()
        Dim i As Double = 0
        Dim SendeString As String = ""
        Dim SendeString2 As String = ""

        Try
            SQL = "SELECT * FROM tbl_FA02_Lieferschein WHERE (geprueft02 = N'1') and (MobilStatus = N'0')"

            ' An optimistic lock is needed here, unlike in AdressenSenden, because MobilStatus and
            ' MobilDatum are written back through the same record set.
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

            frm_Hauptmaske.ListBox1.Items.Add("Lieferscheine: Anzahl " & rs.RecordCount & " wurden gesendet.")

            Senden("client.Lieferscheine.Anzahl|" & _
                   frm_Hauptmaske.T_MobilKennung.Text & _
                   " / Lieferscheine: Anzahl " & rs.RecordCount & " wurden empfangen.")

            Do While Not rs.EOF

                i = 0
                SendeString = ""
                For j As Integer = 1 To rs.Fields.Count Step 1


                    ' A DBNull value is sent as an empty value, "Name;;", so the receiver still
                    ' gets every column name in the same order.
                    If Not (System.DBNull.Value.Equals(rs.Fields(i).Value)) Then

                        ' The four free text columns are always sent empty in the header message;
                        ' their contents follow in separate RichTextString messages from
                        ' LieferscheineRichTextSenden.
                        If rs.Fields(i).Name = "Freiertext" Or rs.Fields(i).Name = "Freiertext2" Or rs.Fields(i).Name = "Freiertext4" Or rs.Fields(i).Name = "Freiertext6" Then

                            SendeString = SendeString & rs.Fields(i).Name & ";;"

                        ElseIf rs.Fields(i).Name = "Adresse" Or rs.Fields(i).Name = "Info" Or rs.Fields(i).Name = "Notiz" Then
                            ' Line breaks in Adresse, Info and Notiz become '|' so the value holds
                            ' no CR/LF; ArtikelEmpfangen applies the reverse replacement to
                            ' incoming values.
                            If SendeString <> "" Then
                                SendeString = SendeString & rs.Fields(i).Name & ";" & Replace( _
                                                rs.Fields(i).Value, vbNewLine, "|") & ";"
                            Else
                                SendeString = rs.Fields(i).Name & ";" & Replace( _
                                               rs.Fields(i).Value, vbNewLine, "|") & ";"
                            End If

                        Else

                            If SendeString <> "" Then
                                SendeString = SendeString & rs.Fields(i).Name & ";" & rs.Fields(i).Value & ";"
                            Else
                                SendeString = rs.Fields(i).Name & ";" & rs.Fields(i).Value & ";"
                            End If

                        End If

                    Else
                        SendeString = SendeString & rs.Fields(i).Name & ";;"

                    End If

                    i = i + 1
                Next

                Senden("client.Lieferscheine.|" & SendeString)

                ' Both helpers use rs2 and leave rs on the current note, so the loop can still
                ' read and update that row afterwards; each helper catches its own errors, so the
                ' note is marked as sent even when one of them fails.
                LieferscheinePositionenSenden(rs.Fields("LieferscheinNr").Value)
                LieferscheineRichTextSenden(rs.Fields("LieferscheinNr").Value)

                ' Marking happens only after header, positions and texts were passed to Senden;
                ' MobilDatum is built as text from today's date plus the long time string.
                rs.Fields("MobilStatus").Value = "1"
                rs.Fields("MobilDatum").Value = Now.Date & " " & Now.ToLongTimeString
                rs.Update()
                rs.MoveNext()
            Loop
            rs.Close()
        Catch ex As Exception
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            MsgBox("Lieferscheine senden: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one message per position row of the given delivery note number; Belegnummer is untyped
    ''' and is quoted through SQLText.
    ''' </summary>
    Public Sub LieferscheinePositionenSenden(ByVal Belegnummer)
        Dim i As Double = 0
        Dim SendeString As String = ""
        Try

            SQL2 = "SELECT * FROM tbl_FA02_Lieferschein_Positionen WHERE (LieferscheinNr = N'" & _
                 SQLText(Belegnummer) & "')"
            rs2.Open(SQL2, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

            Do While Not rs2.EOF

                i = 0
                SendeString = ""
                For j As Integer = 1 To rs2.Fields.Count Step 1
                    ' Only Text01 and Langtext are tested for DBNull and have their line breaks
                    ' turned into '|'; all other columns are appended as they are.
                    If rs2.Fields(i).Name = "Text01" Or rs2.Fields(i).Name = "Langtext" Then
                        If SendeString <> "" Then
                            If Not (System.DBNull.Value.Equals(rs2.Fields(i).Value)) Then
                                SendeString = SendeString & rs2.Fields(i).Name & ";" & Replace( _
                                   rs2.Fields(i).Value, vbNewLine, "|") & ";"
                            Else
                                SendeString = SendeString & rs2.Fields(i).Name & ";;"
                            End If

                        Else
                            If Not (System.DBNull.Value.Equals(rs2.Fields(i).Value)) Then
                                SendeString = rs2.Fields(i).Name & ";" & Replace( _
                              rs2.Fields(i).Value, vbNewLine, "|") & ";"
                            Else
                                SendeString = rs2.Fields(i).Name & ";;"
                            End If

                        End If
                    Else
                        If SendeString <> "" Then
                            SendeString = SendeString & rs2.Fields(i).Name & ";" & rs2.Fields(i).Value & ";"
                        Else
                            SendeString = rs2.Fields(i).Name & ";" & rs2.Fields(i).Value & ";"
                        End If
                    End If
                    i = i + 1
                Next
                ' Every position message has the same prefix and carries no separate header, so
                ' the receiver has to take the note number from the LieferscheinNr column inside
                ' the pairs.
                Senden("client.Lieferscheine.Positionen|" & _
                       SendeString)

                rs2.MoveNext()
            Loop

            rs2.Close()

        Catch ex As Exception
            If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
            MsgBox("Lieferschein Positionen senden: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the four free texts of one delivery note as separate messages, in the order
    ''' Freiertext6, Freiertext2, Freiertext4, Freiertext.
    ''' </summary>
    Public Sub LieferscheineRichTextSenden(ByVal Belegnummer)
        Dim SendeString As String = ""
        Try
            SQL2 = "SELECT TOP 1 * FROM tbl_FA02_Lieferschein WHERE (LieferscheinNr = N'" & _
               SQLText(Belegnummer) & "')"
            rs2.Open(SQL2, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            ' With no matching note, BOF is true and no text message is sent at all.
            If Not rs2.BOF Then


                ' The DBNull tests read the columns from rs, so this runs only while the caller's
                ' loop holds rs on a row that has them; the text itself is taken from rs2.
                If Not (System.DBNull.Value.Equals(rs.Fields("Freiertext6").Value)) Then
                    SendeString = rs2.Fields("Freiertext6").Value
                    SendeString = Replace(SendeString, vbNewLine, "|")
                Else
                    SendeString = ""
                End If

                ' Message format: prefix, then number;column;text, e.g.
                ' "client.Lieferscheine.RichTextString|L100;Freiertext6;line1|line2"; a null text
                ' is sent as an empty text after the last semicolon.
                Senden("client.Lieferscheine.RichTextString|" & Belegnummer & ";Freiertext6;" & SendeString)


                If Not (System.DBNull.Value.Equals(rs.Fields("Freiertext2").Value)) Then
                    SendeString = rs2.Fields("Freiertext2").Value
                    SendeString = Replace(SendeString, vbNewLine, "|")
                Else
                    SendeString = ""
                End If

                Senden("client.Lieferscheine.RichTextString|" & Belegnummer & ";Freiertext2;" & SendeString)

                If Not (System.DBNull.Value.Equals(rs.Fields("Freiertext4").Value)) Then
                    SendeString = rs2.Fields("Freiertext4").Value
                    SendeString = Replace(SendeString, vbNewLine, "|")
                Else
                    SendeString = ""
                End If

                Senden("client.Lieferscheine.RichTextString|" & Belegnummer & ";Freiertext4;" & SendeString)


                If Not (System.DBNull.Value.Equals(rs.Fields("Freiertext").Value)) Then
                    SendeString = rs2.Fields("Freiertext").Value
                    SendeString = Replace(SendeString, vbNewLine, "|")
                Else
                    SendeString = ""
                End If

                Senden("client.Lieferscheine.RichTextString|" & Belegnummer & ";Freiertext;" & SendeString)

            End If

            rs2.Close()

        Catch ex As Exception
            If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
            MsgBox("Lieferschein RichText senden: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as LieferscheineSenden applied to invoices: header message, positions, free texts,
    ''' then MobilStatus '1' with a time stamp.
    ''' </summary>
    Public Sub RechnungenSenden()
        Dim i As Double = 0
        Dim SendeString As String = ""
        Dim SendeString2 As String = ""

        Try
            SQL = "SELECT * FROM tbl_FA02_Rechnung WHERE (geprueft02 = N'1') and (MobilStatus = N'0')"

            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

            frm_Hauptmaske.ListBox1.Items.Add("Rechnungen: Anzahl " & rs.RecordCount & " wurden gesendet.")

            Senden("client.Rechnungen.Anzahl|" & _
                   frm_Hauptmaske.T_MobilKennung.Text & _
                   " / Rechnungen: Anzahl " & rs.RecordCount & " wurden empfangen.")

            Do While Not rs.EOF

                i = 0
                SendeString = ""
                For j As Integer = 1 To rs.Fields.Count Step 1


                    If Not (System.DBNull.Value.Equals(rs.Fields(i).Value)) Then

                        If rs.Fields(i).Name = "Freiertext" Or rs.Fields(i).Name = "Freiertext2" Or rs.Fields(i).Name = "Freiertext4" Or rs.Fields(i).Name = "Freiertext6" Then

                            SendeString = SendeString & rs.Fields(i).Name & ";;"

                        ElseIf rs.Fields(i).Name = "Adresse" Or rs.Fields(i).Name = "Info" Then
                            ' Unlike delivery notes, only Adresse and Info get their line breaks
                            ' replaced here; any other column, Notiz included, is sent with its
                            ' raw text.
                            If SendeString <> "" Then
                                SendeString = SendeString & rs.Fields(i).Name & ";" & Replace( _
                                                rs.Fields(i).Value, vbNewLine, "|") & ";"
                            Else
                                SendeString = rs.Fields(i).Name & ";" & Replace( _
                                               rs.Fields(i).Value, vbNewLine, "|") & ";"
                            End If

                        Else

                            If SendeString <> "" Then
                                SendeString = SendeString & rs.Fields(i).Name & ";" & rs.Fields(i).Value & ";"
                            Else
                                SendeString = rs.Fields(i).Name & ";" & rs.Fields(i).Value & ";"
                            End If

                        End If

                    Else
                        SendeString = SendeString & rs.Fields(i).Name & ";;"

                    End If

                    i = i + 1
                Next

                Senden("client.Rechnungen.|" & SendeString)

                ' The invoice number keys both helper queries, and both helpers run while rs is
                ' still positioned on this invoice.
                RechnungenPositionenSenden(rs.Fields("RechnungNr").Value)
                RechnungenRichTextSenden(rs.Fields("RechnungNr").Value)

                rs.Fields("MobilStatus").Value = "1"
                rs.Fields("MobilDatum").Value = Now.Date & " " & Now.ToLongTimeString
                rs.Update()
                rs.MoveNext()
            Loop
            rs.Close()
        Catch ex As Exception
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            MsgBox("Rechnungen senden: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one message per invoice position, with the same column handling as
    ''' LieferscheinePositionenSenden.
    ''' </summary>
    Public Sub RechnungenPositionenSenden(ByVal Belegnummer)
        Dim i As Double = 0
        Dim SendeString As String = ""
        Try

            SQL2 = "SELECT * FROM tbl_FA02_Rechnung_Positionen WHERE (RechnungNr = N'" & _
                 SQLText(Belegnummer) & "')"
            rs2.Open(SQL2, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)

            Do While Not rs2.EOF

                i = 0
                SendeString = ""
                For j As Integer = 1 To rs2.Fields.Count Step 1
                    If rs2.Fields(i).Name = "Text01" Or rs2.Fields(i).Name = "Langtext" Then
                        If SendeString <> "" Then
                            If Not (System.DBNull.Value.Equals(rs2.Fields(i).Value)) Then
                                SendeString = SendeString & rs2.Fields(i).Name & ";" & Replace( _
                                   rs2.Fields(i).Value, vbNewLine, "|") & ";"
                            Else
                                SendeString = SendeString & rs2.Fields(i).Name & ";;"
                            End If

                        Else
                            If Not (System.DBNull.Value.Equals(rs2.Fields(i).Value)) Then
                                SendeString = rs2.Fields(i).Name & ";" & Replace( _
                              rs2.Fields(i).Value, vbNewLine, "|") & ";"
                            Else
                                SendeString = rs2.Fields(i).Name & ";;"
                            End If

                        End If
                    Else
                        If SendeString <> "" Then
                            SendeString = SendeString & rs2.Fields(i).Name & ";" & rs2.Fields(i).Value & ";"
                        Else
                            SendeString = rs2.Fields(i).Name & ";" & rs2.Fields(i).Value & ";"
                        End If
                    End If
                    i = i + 1
                Next
                Senden("client.Rechnungen.Positionen|" & _
                       SendeString)

                rs2.MoveNext()
            Loop

            rs2.Close()

        Catch ex As Exception
            If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
            MsgBox("Rechnung Positionen senden: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the four invoice free texts in the same order and format as the delivery note version,
    ''' with the Rechnungen prefix.
    ''' </summary>
    Public Sub RechnungenRichTextSenden(ByVal Belegnummer)
        Dim SendeString As String = ""
        Try
            SQL2 = "SELECT TOP 1 * FROM tbl_FA02_Rechnung WHERE (RechnungNr = N'" & _
               SQLText(Belegnummer) & "')"
            rs2.Open(SQL2, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockReadOnly)
            ' With no matching invoice, no text message is sent; the DBNull tests below read rs,
            ' so the caller's invoice row has to be current.
            If Not rs2.BOF Then


                If Not (System.DBNull.Value.Equals(rs.Fields("Freiertext6").Value)) Then
                    SendeString = rs2.Fields("Freiertext6").Value
                    SendeString = Replace(SendeString, vbNewLine, "|")
                Else
                    SendeString = ""
                End If

                Senden("client.Rechnungen.RichTextString|" & Belegnummer & ";Freiertext6;" & SendeString)


                If Not (System.DBNull.Value.Equals(rs.Fields("Freiertext2").Value)) Then
                    SendeString = rs2.Fields("Freiertext2").Value
                    SendeString = Replace(SendeString, vbNewLine, "|")
                Else
                    SendeString = ""
                End If

                Senden("client.Rechnungen.RichTextString|" & Belegnummer & ";Freiertext2;" & SendeString)

                If Not (System.DBNull.Value.Equals(rs.Fields("Freiertext4").Value)) Then
                    SendeString = rs2.Fields("Freiertext4").Value
                    SendeString = Replace(SendeString, vbNewLine, "|")
                Else
                    SendeString = ""
                End If

                Senden("client.Rechnungen.RichTextString|" & Belegnummer & ";Freiertext4;" & SendeString)


                If Not (System.DBNull.Value.Equals(rs.Fields("Freiertext").Value)) Then
                    SendeString = rs2.Fields("Freiertext").Value
                    SendeString = Replace(SendeString, vbNewLine, "|")
                Else
                    SendeString = ""
                End If

                Senden("client.Rechnungen.RichTextString|" & Belegnummer & ";Freiertext;" & SendeString)

            End If

            rs2.Close()

        Catch ex As Exception
            If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
            MsgBox("Rechnung RichText senden: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one request carrying the mobile ID from the form; the data arriving in return is
    ''' handled by ArtikelEmpfangen and ArtikelOK.
    ''' </summary>
    Public Sub ArtikelAktualisieren()

        Senden("client.Artikel.|" & _
              frm_Hauptmaske.T_MobilKennung.Text & _
              " / Artikel aktualisieren.")
    End Sub

    ''' <summary>
    ''' Passes the received text unchanged to SchreibenDateiArtikel.
    ''' </summary>
    Public Sub ArtikelOK(ByVal MeldungString)
        SchreibenDateiArtikel(MeldungString)
    End Sub

    ''' <summary>
    ''' Parses one received article string, finds or creates the article by number and supplier,
    ''' writes every Name;Value pair it carries into that row, and makes sure matching rows exist in
    ''' the matchcode and EAN tables.
    ''' </summary>
    Public Sub ArtikelEmpfangen(ByVal ArtikelStringEmpfang)

        Dim AdressenNrSpalte As String
        Dim AdressenNrLieferant As String
        Dim ArtikelNrSpalte As String
        Dim Artikel_Nr As String = ""
        Dim MatchcodeSpalte As String
        Dim Matchcode As String
        Dim pos As Integer
        Dim temp As String
        Dim temp2 As String
        Dim I1 As Integer
        Dim Zaehler As Integer

        Try

            I1 = 1
            ' The first two semicolon-separated fields are skipped; I1 always points just past the
            ' last semicolon found.
            pos = InStr(I1, ArtikelStringEmpfang, ";") : I1 = pos + 1
            pos = InStr(I1, ArtikelStringEmpfang, ";") : I1 = pos + 1
            ' Fields 3 to 10 are read in fixed order: article column name, article number, two
            ' more fields, matchcode column and value, supplier column and value; with fewer than
            ' ten semicolons, Mid gets a negative length, and the error is shown by the handler.
            pos = InStr(I1, ArtikelStringEmpfang, ";") : ArtikelNrSpalte = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1
            pos = InStr(I1, ArtikelStringEmpfang, ";") : Artikel_Nr = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1
            pos = InStr(I1, ArtikelStringEmpfang, ";") : temp = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1
            pos = InStr(I1, ArtikelStringEmpfang, ";") : temp2 = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1
            pos = InStr(I1, ArtikelStringEmpfang, ";") : MatchcodeSpalte = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1
            pos = InStr(I1, ArtikelStringEmpfang, ";") : Matchcode = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1
            pos = InStr(I1, ArtikelStringEmpfang, ";") : AdressenNrSpalte = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1
            pos = InStr(I1, ArtikelStringEmpfang, ";") : AdressenNrLieferant = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1

            ' Article number and supplier together identify the row; both pass through SQLText
            ' before being placed in the literal.
            SQL = "SELECT TOP 1 * FROM tbl_L2_Artikel WHERE (Artikel_Nr = N'" & _
                    SQLText(Artikel_Nr) & "') and (AdressenNrLieferant = N'" & SQLText(AdressenNrLieferant) & "')"
            rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

            ' An empty result means a new article: a row holding only number and supplier is
            ' inserted, then the query is run again so rs sits on the stored row, whose ID column
            ' is read further down.
            If rs.BOF Then
                rs.AddNew()
                rs.Fields(ArtikelNrSpalte).Value = Artikel_Nr
                rs.Fields(AdressenNrSpalte).Value = AdressenNrLieferant
                rs.Update()
                rs.Close()
                SQL = "SELECT TOP 1 * FROM tbl_L2_Artikel WHERE (Artikel_Nr = N'" & _
                    SQLText(Artikel_Nr) & "') and (AdressenNrLieferant = N'" & SQLText(AdressenNrLieferant) & "')"
                rs.Open(SQL, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)

            End If

            ' Matchcode and supplier are set on both paths, so an existing article gets them as
            ' well.
            rs.Fields(MatchcodeSpalte).Value = Matchcode
            rs.Fields(AdressenNrSpalte).Value = AdressenNrLieferant

            ' After the header, the rest is read as Name;Value; pairs, at most 200; e.g.
            ' "...;Preis;3,50;Einheit;Stk;" sets two columns, and any pairs past 200 are ignored.
            For Zaehler = 1 To 200 Step 1
                pos = InStr(I1, ArtikelStringEmpfang, ";")
                If pos = 0 Then
                    Exit For
                Else
                    ' A name with no closing semicolon after its value ends the loop, so a final
                    ' value without a trailing ';' is dropped.
                    SpaltenName = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1
                    pos = InStr(I1, ArtikelStringEmpfang, ";")
                    If pos = 0 Then
                        Exit For
                    Else
                        SpaltenWert = Mid(ArtikelStringEmpfang, I1, pos - I1) : I1 = pos + 1
                        ' '|' is turned back into line breaks, reversing the replacement the send
                        ' methods apply.
                        SpaltenWert = Replace(SpaltenWert, "|", vbNewLine)
                        ' The column's ADO type code is kept as a string; the comparison below
                        ' converts it back to a number.
                        SpaltenTyp = CStr(rs.Fields(SpaltenName).Type)


                        If SpaltenTyp = 5 Or _
                           SpaltenTyp = 11 Or _
                           SpaltenTyp = 131 Or _
                           SpaltenTyp = 135 Then

                            'Sonderfall für Datenbankspalten mit gmstd
                            ' Wertname nur aktualisieren wenn Wert vorhanden ansonsten \0\0\0\0

                            If SpaltenWert <> "" Then
                                rs.Fields(SpaltenName).Value = SpaltenWert
                            Else
                                rs.Fields(SpaltenName).Value = System.DBNull.Value
                            End If
                        Else
                            ' All other columns receive the text as is, an empty string included.
                            rs.Fields(SpaltenName).Value = SpaltenWert
                        End If
                    End If
                End If
            Next

            ' One Update writes the header values and every parsed column together; an error in
            ' any of them leaves the row unwritten and shows the column in the message box.
            rs.Update()

            'Matchcode:
            SQL2 = "SELECT TOP 1 ID_Artikel FROM tbl_L2_ArtikelMatchcode WHERE ID_Artikel = '" & _
              rs.Fields("ID").Value & "'"
            ' Ensures a matchcode row exists for this article ID; only ID_Artikel is filled when
            ' the row is created.
            rs2.Open(SQL2, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            If rs2.BOF Then
                rs2.AddNew()
                rs2.Fields("ID_Artikel").Value = rs.Fields("ID").Value
                rs2.Update()
            End If
            rs2.Close()

            ' The same check for the EAN table, so each received article ends up with one row in
            ' each side table.
            SQL2 = "SELECT TOP 1 ID_Artikel FROM tbl_L2_ArtikelEAN WHERE ID_Artikel = '" & _
                    rs.Fields("ID").Value & "'"

            rs2.Open(SQL2, conn, ADODB.CursorTypeEnum.adOpenKeyset, ADODB.LockTypeEnum.adLockOptimistic)
            If rs2.BOF Then
                rs2.AddNew()
                rs2.Fields("ID_Artikel").Value = rs.Fields("ID").Value
                rs2.Update()
            End If
            rs2.Close()

            rs.Close()
        Catch ex As Exception
            ' Both recordsets are closed if they are still open, so the next call can open them
            ' again; the message names the article, the last column read and its type.
            If rs2.State = ADODB.ObjectStateEnum.adStateOpen Then rs2.Close()
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            MsgBox(ex.Message & " / " & Artikel_Nr & " / " & SpaltenName & " / " & SpaltenTyp)
        End Try
    End Sub

End Module
