' Stand-in for ADO's COM library (ADODB), which does not exist here: only the members that the client
' calls, doing the work through System.Data.SqlClient.

Public Enum CursorTypeEnum
    adOpenKeyset = 1
End Enum

Public Enum LockTypeEnum
    adLockReadOnly = 1
    adLockOptimistic = 3
End Enum

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Class Connection
    Friend Verbindung As SqlConnection

    ' Die OLE-DB-Zeichenkette ohne ihren Provider-Teil ist eine SqlClient-Zeichenkette.
    Public Sub Open(ByVal ConnectionString As String)
        Dim teile As New List(Of String)
        For Each teil As String In ConnectionString.Split(";"c)
            If Not teil.Split("="c)(0).Trim().Equals("Provider", StringComparison.OrdinalIgnoreCase) Then teile.Add(teil)
        Next
        Verbindung = New SqlConnection(String.Join(";", teile))
        Verbindung.Open()
    End Sub

    Public Sub Close()
        Verbindung.Close()
    End Sub
End Class

Friend Class Zeile
    Public Werte() As Object
    Public Original() As Object
    Public Geaendert() As Boolean
    Public Neu As Boolean
End Class

Public Class Recordset
    Private Verbindung As Connection
    Private Tabelle As String
    Private Zeilen As New List(Of Zeile)
    Private Position As Integer
    Private _Fields As New Fields
    Private Offen As Boolean

    ' Lädt alle Zeilen der Abfrage; die Tabelle hinter FROM nimmt später Update auf. Wie in ADO nur,
    ' wenn das Recordset geschlossen ist.
    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, ByVal CursorType As CursorTypeEnum, ByVal LockType As LockTypeEnum)
        If Offen Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
        ' CursorType and LockType are ignored, so a recordset opened with adLockReadOnly still
        ' writes on Update, whereas ADO refuses updates on a read-only recordset.
        Verbindung = ActiveConnection
        ' Update writes to the first word after FROM, so for a join or a name like dbo.t (which
        ' gives dbo) the target differs from the base table ADO would use.
        Tabelle = Regex.Match(Source, "\bFROM\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
        Zeilen.Clear()
        Position = 0
        _Fields.Liste.Clear()
        Using befehl As New SqlCommand(Source, Verbindung.Verbindung)
            Using leser As SqlDataReader = befehl.ExecuteReader()
                For i As Integer = 0 To leser.FieldCount - 1
                    _Fields.Liste.Add(New Field(Me, i, leser.GetName(i), leser.GetFieldType(i)))
                Next
                Do While leser.Read()
                    Dim z As New Zeile
                    ReDim z.Werte(leser.FieldCount - 1)
                    leser.GetValues(z.Werte)
                    z.Original = CType(z.Werte.Clone(), Object())
                    ReDim z.Geaendert(leser.FieldCount - 1)
                    Zeilen.Add(z)
                Loop
            End Using
        End Using
        Offen = True
    End Sub

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(Offen, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            Return Zeilen.Count
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return Position >= Zeilen.Count
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean
        Get
            ' BOF here is true only when there are no rows at all, whereas in ADO it also marks a
            ' position before the first row.
            Return Zeilen.Count = 0
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            Return _Fields
        End Get
    End Property

    Friend ReadOnly Property Aktuell As Zeile
        Get
            Return Zeilen(Position)
        End Get
    End Property

    Public Sub MoveNext()
        Position = Position + 1
    End Sub

    Public Sub AddNew()
        Dim z As New Zeile
        ReDim z.Werte(_Fields.Count - 1)
        ReDim z.Geaendert(_Fields.Count - 1)
        For i As Integer = 0 To _Fields.Count - 1
            z.Werte(i) = DBNull.Value
        Next
        z.Neu = True
        Zeilen.Add(z)
        Position = Zeilen.Count - 1
    End Sub

    ' Schreibt die aktuelle Zeile zurück: neu als INSERT der gesetzten Felder, geändert als UPDATE der
    ' geänderten Felder, gesucht über die ursprünglichen Werte der Zeile.
    Public Sub Update()
        Dim z As Zeile = Aktuell
        Dim spalten As New List(Of String)
        Dim bedingungen As New List(Of String)
        Using befehl As SqlCommand = Verbindung.Verbindung.CreateCommand()
            For i As Integer = 0 To _Fields.Count - 1
                If z.Geaendert(i) Then
                    spalten.Add(_Fields(i).Name)
                    befehl.Parameters.AddWithValue("@p" & i, z.Werte(i))
                End If
                If Not z.Neu Then
                    If z.Original(i) Is DBNull.Value Then
                        bedingungen.Add(_Fields(i).Name & " IS NULL")
                    Else
                        bedingungen.Add(_Fields(i).Name & " = @o" & i)
                        befehl.Parameters.AddWithValue("@o" & i, z.Original(i))
                    End If
                End If
            Next
            If spalten.Count = 0 Then Return
            If z.Neu Then
                befehl.CommandText = "INSERT INTO " & Tabelle & " (" & String.Join(", ", spalten) & ") VALUES (" & _
                    String.Join(", ", spalten.Select(Function(s) "@p" & _Fields.Index(s))) & ")"
            Else
                befehl.CommandText = "UPDATE " & Tabelle & " SET " & _
                    String.Join(", ", spalten.Select(Function(s) s & " = @p" & _Fields.Index(s))) & _
                    " WHERE " & String.Join(" AND ", bedingungen)
            End If
            ' The affected-row count is ignored, so an UPDATE that finds no matching row passes
            ' silently, whereas ADO raises an error that the row cannot be located.
            befehl.ExecuteNonQuery()
        End Using
        z.Neu = False
        z.Original = CType(z.Werte.Clone(), Object())
        ReDim z.Geaendert(_Fields.Count - 1)
    End Sub

    Public Sub Close()
        Zeilen.Clear()
        Position = 0
        Offen = False
    End Sub
End Class

Public Class Fields
    Friend Liste As New List(Of Field)

    Public ReadOnly Property Count As Integer
        Get
            Return Liste.Count
        End Get
    End Property

    Friend Function Index(ByVal Name As String) As Integer
        Return Liste.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Ein Feld nach Nummer oder nach Namen, ohne Rücksicht auf Groß- und Kleinschreibung.
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                Dim nummer As Integer = Me.Index(CStr(Index))
                If nummer < 0 Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(Index))
                Return Liste(nummer)
            End If
            Return Liste(CInt(Index))
        End Get
    End Property
End Class

Public Class Field
    Private Besitzer As Recordset
    Private Nummer As Integer
    Private DatenTyp As Type
    Private _Name As String

    Friend Sub New(ByVal Recordset As Recordset, ByVal Nummer As Integer, ByVal Name As String, ByVal DatenTyp As Type)
        Besitzer = Recordset
        Me.Nummer = Nummer
        _Name = Name
        Me.DatenTyp = DatenTyp
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    ' Der Datentyp so nummeriert wie in ADO (DataTypeEnum).
    Public ReadOnly Property Type As Integer
        Get
            Select Case System.Type.GetTypeCode(DatenTyp)
                Case TypeCode.Boolean : Return 11
                Case TypeCode.Byte : Return 17
                Case TypeCode.Int16 : Return 2
                Case TypeCode.Int32 : Return 3
                Case TypeCode.Int64 : Return 20
                Case TypeCode.Single : Return 4
                Case TypeCode.Double : Return 5
                Case TypeCode.Decimal : Return 131
                Case TypeCode.DateTime : Return 135
                ' Every string column reports 202 here, whereas ADO tells char, varchar and
                ' nvarchar columns apart.
                Case TypeCode.String : Return 202
            End Select
            If DatenTyp Is GetType(Guid) Then Return 72
            If DatenTyp Is GetType(Byte()) Then Return 204
            Return 12
        End Get
    End Property

    ' Ein gesetzter Wert wird wie in ADO in den Typ der Spalte umgewandelt.
    Public Property Value As Object
        Get
            Return Besitzer.Aktuell.Werte(Nummer)
        End Get
        Set(ByVal Wert As Object)
            If Wert Is Nothing OrElse Wert Is DBNull.Value Then
                Wert = DBNull.Value
            Else
                Select Case System.Type.GetTypeCode(DatenTyp)
                    Case TypeCode.Boolean : Wert = CBool(Wert)
                    Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32 : Wert = CInt(Wert)
                    Case TypeCode.Int64 : Wert = CLng(Wert)
                    Case TypeCode.Single, TypeCode.Double : Wert = CDbl(Wert)
                    Case TypeCode.Decimal : Wert = CDec(Wert)
                    Case TypeCode.DateTime : Wert = CDate(Wert)
                    Case TypeCode.String : Wert = CStr(Wert)
                End Select
            End If
            Besitzer.Aktuell.Werte(Nummer) = Wert
            Besitzer.Aktuell.Geaendert(Nummer) = True
        End Set
    End Property
End Class
