' Stand-in for Microsoft SQL Server, which cannot be had here: a TDS 7.4 endpoint on 127.0.0.1 that
' hands every statement to a local MariaDB through MySqlConnector.
' Aufruf: SqlServer [TDS-Port, 1433] [MariaDB-Port, 3306]
Module SqlServer
    Private MariaDbPort As String = "3306"
    Private ReadOnly Sortierung() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    Sub Main(ByVal args() As String)
        Dim port As Integer = 1433
        If args.Length > 0 Then port = CInt(args(0))
        If args.Length > 1 Then MariaDbPort = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL-Server-Stellvertreter auf 127.0.0.1:" & port & ", MariaDB-Port " & MariaDbPort)
        Do
            Dim t As New Threading.Thread(AddressOf Sitzung)
            t.IsBackground = True
            t.Start(listener.AcceptTcpClient())
        Loop
    End Sub

    Private Sub Sitzung(ByVal client As TcpClient)
        Dim strom As NetworkStream = client.GetStream()
        Dim db As MySqlConnection = Nothing
        Dim typ As Byte
        Dim daten() As Byte
        Try
            Do
                daten = NachrichtLesen(strom, typ)
                If daten Is Nothing Then Exit Do
                ' Any other message type, such as an attention (cancel), gets no reply here,
                ' whereas SQL Server answers a cancel with a DONE token marked as acknowledged.
                Select Case typ
                    Case &H12 : Senden(strom, PreloginAntwort())
                    Case &H10 : Senden(strom, Anmelden(daten, db))
                    Case &H1
                        Dim pos As Integer = BitConverter.ToInt32(daten, 0)
                        Senden(strom, Ausfuehren(db, Encoding.Unicode.GetString(daten, pos, daten.Length - pos), New List(Of MySqlParameter), False))
                    Case &H3 : Senden(strom, Rpc(db, daten))
                End Select
            Loop
        Catch ex As Exception
            Console.WriteLine("Sitzung beendet: " & ex.Message)
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ' Eine TDS-Nachricht: Pakete mit 8 Byte Kopf, bis das Statusbit "Ende der Nachricht" kommt.
    Private Function NachrichtLesen(ByVal strom As Stream, ByRef typ As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim kopf(7) As Byte
        Do
            If Not Lesen(strom, kopf) Then Return Nothing
            typ = kopf(0)
            Dim teil(kopf(2) * 256 + kopf(3) - 9) As Byte
            If Not Lesen(strom, teil) Then Return Nothing
            ms.Write(teil, 0, teil.Length)
        Loop Until (kopf(1) And 1) = 1
        Return ms.ToArray()
    End Function

    Private Function Lesen(ByVal strom As Stream, ByVal puffer() As Byte) As Boolean
        Dim gelesen As Integer = 0
        Dim n As Integer
        Do While gelesen < puffer.Length
            n = strom.Read(puffer, gelesen, puffer.Length - gelesen)
            If n = 0 Then Return False
            gelesen = gelesen + n
        Loop
        Return True
    End Function

    Private Sub Senden(ByVal strom As Stream, ByVal daten() As Byte)
        Dim pos As Integer = 0
        Dim nummer As Integer = 1
        Do
            ' Packets are always at most 4096 bytes here, 4088 of data plus the 8-byte header,
            ' whatever the client asked for at login. SQL Server uses the packet size settled at
            ' login and announces it in an ENVCHANGE token.
            Dim laenge As Integer = Math.Min(4088, daten.Length - pos)
            Dim ende As Boolean = pos + laenge >= daten.Length
            strom.Write({4, CByte(If(ende, 1, 0)), CByte((laenge + 8) \ 256), CByte((laenge + 8) Mod 256), 0, 1, CByte(nummer Mod 256), 0}, 0, 8)
            strom.Write(daten, pos, laenge)
            pos = pos + laenge
            nummer = nummer + 1
        Loop Until pos >= daten.Length
        strom.Flush()
    End Sub

    Private Function PreloginAntwort() As Byte()
        ' VERSION, ENCRYPTION = 2 (nicht unterstützt), INSTOPT, THREADID, MARS
        Return {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
    End Function

    Private Function Text(ByVal daten() As Byte, ByVal feld As Integer) As String
        Return Encoding.Unicode.GetString(daten, BitConverter.ToUInt16(daten, feld), BitConverter.ToUInt16(daten, feld + 2) * 2)
    End Function

    ' LOGIN7: Benutzer, Kennwort (mit TDS' eigener Verwürfelung) und Datenbank öffnen die MariaDB-Verbindung.
    Private Function Anmelden(ByVal daten() As Byte, ByRef db As MySqlConnection) As Byte()
        Dim benutzer As String = Text(daten, 40)
        Dim datenbank As String = Text(daten, 68)
        Dim kw() As Byte = New Byte(BitConverter.ToUInt16(daten, 46) * 2 - 1) {}
        Dim b As Integer
        For i As Integer = 0 To kw.Length - 1
            b = daten(BitConverter.ToUInt16(daten, 44) + i) Xor &HA5
            kw(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        Try
            db = New MySqlConnection("Server=127.0.0.1;Port=" & MariaDbPort & ";User ID=" & benutzer & _
                ";Password=" & Encoding.Unicode.GetString(kw) & ";Database=" & datenbank)
            db.Open()
        Catch ex As Exception
            db = Nothing
            ' SQL Server reports login error 18456 with severity 14; Fehler always sends 16.
            Fehler(w, 18456, "Login failed for user '" & benutzer & "'. " & ex.Message)
            w.Write(Fertig(&HFD, 2, 0))
            Return ms.ToArray()
        End Try
        Dim body As New MemoryStream
        Dim bw As New BinaryWriter(body)
        bw.Write(CByte(1))
        BVarchar(bw, datenbank)
        BVarchar(bw, "")
        Token(w, &HE3, body.ToArray())
        Token(w, &HE3, {7, 5, Sortierung(0), Sortierung(1), Sortierung(2), Sortierung(3), Sortierung(4), 0})
        body = New MemoryStream
        bw = New BinaryWriter(body)
        bw.Write({CByte(1), CByte(&H74), CByte(0), CByte(0), CByte(4)})
        BVarchar(bw, "SqlServer-Stellvertreter")
        bw.Write({CByte(15), CByte(0), CByte(7), CByte(&HD0)})
        Token(w, &HAD, body.ToArray())
        w.Write(Fertig(&HFD, 0, 0))
        Return ms.ToArray()
    End Function

    ' RPC: sp_executesql mit Anweisung, Parameterliste und den Parametern selbst.
    Private Function Rpc(ByVal db As MySqlConnection, ByVal daten() As Byte) As Byte()
        Dim pos As Integer = BitConverter.ToInt32(daten, 0)
        Dim laenge As Integer = BitConverter.ToUInt16(daten, pos)
        ' The procedure name or ID and the option flags are skipped unread, so every RPC runs as
        ' sp_executesql would. The first parameter is the statement, and the second, the parameter
        ' list, is dropped; SQL Server runs the procedure actually named.
        pos = pos + 2 + If(laenge = &HFFFF, 2, laenge * 2) + 2
        Dim anweisung As String = ""
        Dim parameter As New List(Of MySqlParameter)
        Dim nummer As Integer = 0
        Do While pos < daten.Length
            Dim name As String = Encoding.Unicode.GetString(daten, pos + 1, daten(pos) * 2)
            pos = pos + 1 + daten(pos) * 2 + 1
            Dim wert As Object = WertLesen(daten, pos)
            If nummer = 0 Then
                anweisung = CStr(wert)
            ElseIf nummer > 1 Then
                parameter.Add(New MySqlParameter(name, wert))
            End If
            nummer = nummer + 1
        Loop
        Return Ausfuehren(db, anweisung, parameter, True)
    End Function

    Private Function WertLesen(ByVal d() As Byte, ByRef pos As Integer) As Object
        Dim typ As Byte = d(pos)
        Dim laenge As Integer
        Dim wert As Object = DBNull.Value
        Select Case typ
            Case &H26, &H68, &H6D, &H6F
                laenge = d(pos + 2)
                pos = pos + 3
                If laenge > 0 Then
                    Select Case typ
                        Case &H26 : wert = If(laenge = 1, CObj(d(pos)), If(laenge = 2, BitConverter.ToInt16(d, pos), If(laenge = 4, BitConverter.ToInt32(d, pos), BitConverter.ToInt64(d, pos))))
                        Case &H68 : wert = d(pos) <> 0
                        Case &H6D : wert = If(laenge = 4, CDbl(BitConverter.ToSingle(d, pos)), BitConverter.ToDouble(d, pos))
                        Case &H6F : wert = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(d, pos)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, pos + 4) * 10 / 3))
                    End Select
                End If
                pos = pos + laenge
            Case &H6A, &H6C
                Dim skala As Byte = d(pos + 3)
                laenge = d(pos + 4)
                pos = pos + 5
                If laenge > 0 Then
                    Dim b(15) As Byte
                    Array.Copy(d, pos + 1, b, 0, laenge - 1)
                    wert = New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), d(pos) = 0, skala)
                End If
                pos = pos + laenge
            Case &HE7
                Dim maximal As Integer = BitConverter.ToUInt16(d, pos + 1)
                pos = pos + 8
                Dim bytes() As Byte = Nothing
                If maximal = &HFFFF Then
                    If BitConverter.ToUInt64(d, pos) <> UInt64.MaxValue Then
                        Dim ms As New MemoryStream
                        pos = pos + 8
                        Do
                            laenge = BitConverter.ToInt32(d, pos)
                            ms.Write(d, pos + 4, laenge)
                            pos = pos + 4 + laenge
                        Loop While laenge > 0
                        bytes = ms.ToArray()
                    Else
                        pos = pos + 8
                    End If
                Else
                    laenge = BitConverter.ToUInt16(d, pos)
                    pos = pos + 2
                    If laenge <> &HFFFF Then
                        bytes = New Byte(laenge - 1) {}
                        Array.Copy(d, pos, bytes, 0, laenge)
                        pos = pos + laenge
                    End If
                End If
                If bytes IsNot Nothing Then wert = Encoding.Unicode.GetString(bytes)
            Case Else
                ' Parameters of any other type are refused here although SQL Server accepts them.
                ' The exception ends the whole session, because only Sitzung catches it.
                Throw New NotSupportedException("TDS-Typ " & typ & " wird nicht unterstützt")
        End Select
        Return wert
    End Function

    ' Führt die Anweisung in MariaDB aus; T-SQLs SELECT TOP n wird zu LIMIT n.
    Private Function Ausfuehren(ByVal db As MySqlConnection, ByVal anweisung As String, ByVal parameter As List(Of MySqlParameter), ByVal istRpc As Boolean) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        Dim done As Byte = If(istRpc, &HFF, &HFD)
        ' Only a statement that begins with SELECT TOP and a plain number is rewritten; for
        ' example "SELECT TOP 5 * FROM t;" becomes "SELECT * FROM t LIMIT 5". TOP (n), TOP in a
        ' subquery and other T-SQL reach MariaDB unchanged.
        anweisung = Regex.Replace(anweisung, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?);?\s*$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Try
            Using befehl As New MySqlCommand(anweisung, db)
                befehl.Parameters.AddRange(parameter.ToArray())
                Using leser As MySqlDataReader = befehl.ExecuteReader()
                    Dim weiter As Boolean = True
                    Dim anzahl As Long
                    Do While weiter
                        anzahl = If(leser.FieldCount > 0, Zeilen(w, leser), leser.RecordsAffected)
                        weiter = leser.NextResult()
                        w.Write(Fertig(done, &H10 Or If(weiter Or istRpc, 1, 0), anzahl))
                    Loop
                End Using
            End Using
        Catch ex As Exception
            ms.SetLength(0)
            ' Every failed statement is reported as error 50000 with severity 16 and MariaDB's own
            ' message, unlike SQL Server, whose errors carry their own numbers and severities.
            Fehler(w, 50000, ex.Message)
            w.Write(Fertig(&HFD, 2, 0))
            Return ms.ToArray()
        End Try
        If istRpc Then
            w.Write({CByte(&H79), CByte(0), CByte(0), CByte(0), CByte(0)})
            w.Write(Fertig(&HFE, 0, 0))
        End If
        Return ms.ToArray()
    End Function

    ' COLMETADATA und ROW-Token: Int32, Int64, Double, Decimal, Boolean, DateTime, sonst NVARCHAR(MAX).
    Private Function Zeilen(ByVal w As BinaryWriter, ByVal leser As MySqlDataReader) As Long
        Dim anzahl As Long = 0
        Dim arten(leser.FieldCount - 1) As TypeCode
        Dim skalen(leser.FieldCount - 1) As Integer
        Dim schema As DataTable = leser.GetSchemaTable()
        w.Write(CByte(&H81))
        w.Write(CUShort(leser.FieldCount))
        For i As Integer = 0 To leser.FieldCount - 1
            arten(i) = Type.GetTypeCode(leser.GetFieldType(i))
            w.Write(0)
            w.Write(CUShort(1))
            Select Case arten(i)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32
                    arten(i) = TypeCode.Int32 : w.Write({CByte(&H26), CByte(4)})
                Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    arten(i) = TypeCode.Int64 : w.Write({CByte(&H26), CByte(8)})
                Case TypeCode.Single, TypeCode.Double
                    arten(i) = TypeCode.Double : w.Write({CByte(&H6D), CByte(8)})
                Case TypeCode.Decimal
                    skalen(i) = CInt(schema.Rows(i)("NumericScale"))
                    w.Write({CByte(&H6A), CByte(17), CByte(38), CByte(skalen(i))})
                Case TypeCode.Boolean : w.Write({CByte(&H68), CByte(1)})
                Case TypeCode.DateTime : w.Write({CByte(&H6F), CByte(8)})
                Case Else
                    arten(i) = TypeCode.String
                    w.Write({CByte(&HE7), CByte(&HFF), CByte(&HFF)})
                    w.Write(Sortierung)
            End Select
            BVarchar(w, leser.GetName(i))
        Next
        Do While leser.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To leser.FieldCount - 1
                Dim wert As Object = leser.GetValue(i)
                If wert Is DBNull.Value Then
                    If arten(i) = TypeCode.String Then w.Write(UInt64.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case arten(i)
                    Case TypeCode.Int32 : w.Write(CByte(4)) : w.Write(CInt(wert))
                    Case TypeCode.Int64 : w.Write(CByte(8)) : w.Write(CLng(wert))
                    Case TypeCode.Double : w.Write(CByte(8)) : w.Write(CDbl(wert))
                    Case TypeCode.Boolean : w.Write(CByte(1)) : w.Write(CBool(wert))
                    Case TypeCode.DateTime
                        Dim zeit As DateTime = CDate(wert)
                        w.Write(CByte(8))
                        w.Write((zeit.Date - New DateTime(1900, 1, 1)).Days)
                        w.Write(CUInt(Math.Round((zeit - zeit.Date).TotalMilliseconds * 0.3)))
                    Case TypeCode.Decimal
                        Dim zahl As Decimal = Math.Abs(Math.Round(CDec(wert), skalen(i)))
                        For s As Integer = 1 To skalen(i)
                            zahl = zahl * 10D
                        Next
                        Dim bits() As Integer = Decimal.GetBits(Decimal.Truncate(zahl))
                        w.Write(CByte(17))
                        w.Write(CByte(If(CDec(wert) < 0, 0, 1)))
                        w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                    Case Else
                        Dim bytes() As Byte = Encoding.Unicode.GetBytes(wert.ToString())
                        w.Write(CULng(bytes.Length))
                        If bytes.Length > 0 Then w.Write(bytes.Length) : w.Write(bytes)
                        w.Write(0)
                End Select
            Next
            anzahl = anzahl + 1
        Loop
        Return anzahl
    End Function

    Private Sub Fehler(ByVal w As BinaryWriter, ByVal nummer As Integer, ByVal meldung As String)
        Dim body As New MemoryStream
        Dim bw As New BinaryWriter(body)
        bw.Write(nummer)
        bw.Write({CByte(1), CByte(16)})
        bw.Write(CUShort(meldung.Length))
        bw.Write(Encoding.Unicode.GetBytes(meldung))
        BVarchar(bw, "SqlServer")
        BVarchar(bw, "")
        bw.Write(1)
        Token(w, &HAA, body.ToArray())
    End Sub

    Private Function Fertig(ByVal token As Byte, ByVal status As Integer, ByVal anzahl As Long) As Byte()
        Dim b(12) As Byte
        b(0) = token
        BitConverter.GetBytes(CUShort(status)).CopyTo(b, 1)
        BitConverter.GetBytes(anzahl).CopyTo(b, 5)
        Return b
    End Function

    Private Sub Token(ByVal w As BinaryWriter, ByVal typ As Byte, ByVal body() As Byte)
        w.Write(typ)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Private Sub BVarchar(ByVal w As BinaryWriter, ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
End Module
