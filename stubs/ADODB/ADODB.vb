' Stand-in for the ADODB COM library (there is no COM here): only the members that the program
' calls, handing on to MariaDB through MySqlConnector.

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

Public Enum EditModeEnum
    adEditNone = 0
    adEditInProgress = 1
    adEditAdd = 2
End Enum

Public Enum DataTypeEnum
    adInteger = 3
    adDouble = 5
    adBoolean = 11
    adNumeric = 131
    adDBTimeStamp = 135
    adVarWChar = 202
End Enum

Public Class Connection
    Friend Verbindung As MySqlConnection

    Public Sub Open(ByVal ConnectionString As String)
        Dim Teile As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Teil In ConnectionString.Split(";"c)
            Dim Paar = Split(Teil, "=", 2)
            If Paar.Length = 2 Then Teile(Trim(Paar(0))) = Trim(Paar(1))
        Next
        Dim Ziel As New MySqlConnectionStringBuilder With {.Database = Teile("Initial Catalog")}
        If Teile.ContainsKey("INTEGRATED SECURITY") Then
            Ziel.Server = "/run/mysqld/mysqld.sock"
            Ziel.ConnectionProtocol = MySqlConnectionProtocol.UnixSocket
            Ziel.UserID = Environment.UserName
        Else
            Ziel.Server = Teile("Data Source")
            Ziel.UserID = Teile("user id")
            Ziel.Password = Teile("password")
        End If
        Verbindung = New MySqlConnection(Ziel.ConnectionString)
        Verbindung.Open()
    End Sub
End Class

Public Class Recordset
    Friend Namen As New List(Of String)
    Friend Typen As New List(Of System.Type)
    Friend Zeilen As New List(Of Object())
    Friend Zeile As Integer
    Friend Geaendert As New List(Of Integer)
    Friend Vorher As New List(Of Object) ' the changed columns' values before the change, for CancelUpdate
    Dim Verbindung As MySqlConnection
    Dim Tabelle, Bedingung As String
    Dim Neu, Offen As Boolean
    Dim ZeileVorNeu As Integer

    Public Sub Open(ByVal Source As String, ByVal ActiveConnection As Connection, ByVal CursorType As CursorTypeEnum, ByVal LockType As LockTypeEnum)
        If Offen Then Throw New InvalidOperationException("The recordset is already open.")
        Verbindung = ActiveConnection.Verbindung
        Dim Teile = Regex.Match(Source, "FROM\s+(\w+)(?:\s+WHERE\s*(.*))?", RegexOptions.IgnoreCase).Groups
        Tabelle = Teile(1).Value
        Bedingung = Teile(2).Value
        Dim Befehl As New MySqlCommand(Regex.Replace(Source, "^SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1"), Verbindung)
        Using Leser = Befehl.ExecuteReader()
            For i = 0 To Leser.FieldCount - 1
                Namen.Add(Leser.GetName(i))
                Typen.Add(Leser.GetFieldType(i))
            Next
            While Leser.Read()
                Dim Werte(Leser.FieldCount - 1) As Object
                Leser.GetValues(Werte)
                Zeilen.Add(Werte)
            End While
        End Using
        Offen = True
    End Sub

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(Offen, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
        End Get
    End Property

    Public ReadOnly Property EditMode As EditModeEnum
        Get
            Return If(Neu, EditModeEnum.adEditAdd, If(Geaendert.Count > 0, EditModeEnum.adEditInProgress, EditModeEnum.adEditNone))
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean
        Get
            Return Zeilen.Count = 0
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return Zeile >= Zeilen.Count
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            Return Zeilen.Count
        End Get
    End Property

    Public ReadOnly Property Fields(ByVal Index As Object) As Field
        Get
            ' Unlike ADODB, an unknown field name raises no error here: FindIndex gives -1, and
            ' only a later use of Name or Value fails.
            If TypeOf Index Is String Then Return New Field(Me, Namen.FindIndex(Function(Name) String.Equals(Name, Index, StringComparison.OrdinalIgnoreCase)))
            Return New Field(Me, CInt(Index))
        End Get
    End Property

    Public Sub AddNew()
        Dim Werte(Namen.Count - 1) As Object
        For i = 0 To Namen.Count - 1
            Werte(i) = DBNull.Value
        Next
        Zeilen.Add(Werte)
        ' ADODB calls Update on a pending edit before adding a record. This AddNew keeps the
        ' pending column list instead, so those changes are never written from their own row.
        ZeileVorNeu = Zeile
        Zeile = Zeilen.Count - 1
        Neu = True
    End Sub

    Public Sub Update()
        If Geaendert.Count = 0 Then Return
        Dim Befehl As New MySqlCommand("", Verbindung)
        For Each i In Geaendert
            Befehl.Parameters.AddWithValue("@p" & i, Zeilen(Zeile)(i))
        Next
        If Neu Then
            Befehl.CommandText = "INSERT INTO " & Tabelle & " (" & String.Join(",", Geaendert.Select(Function(i) Namen(i))) & ") VALUES (" & String.Join(",", Geaendert.Select(Function(i) "@p" & i)) & ")"
        Else
            ' ADODB updates only the current record. This UPDATE uses the WHERE condition of the
            ' Source query, so it changes every row that condition matches.
            Befehl.CommandText = "UPDATE " & Tabelle & " SET " & String.Join(",", Geaendert.Select(Function(i) Namen(i) & " = @p" & i)) & " WHERE " & Bedingung
        End If
        Befehl.ExecuteNonQuery()
        Geaendert.Clear()
        Vorher.Clear()
        Neu = False
    End Sub

    Public Sub CancelUpdate()
        If EditMode = EditModeEnum.adEditNone Then Throw New InvalidOperationException("There is no change to cancel.")
        If Neu Then
            Zeilen.RemoveAt(Zeile)
            Zeile = ZeileVorNeu
        Else
            For i = 0 To Geaendert.Count - 1
                Zeilen(Zeile)(Geaendert(i)) = Vorher(i)
            Next
        End If
        Geaendert.Clear()
        Vorher.Clear()
        Neu = False
    End Sub

    Public Sub MoveNext()
        ' ADODB raises an error when MoveNext is called at EOF, and it saves a pending edit before
        ' moving. This stub does neither and only advances the position.
        Zeile = Zeile + 1
    End Sub

    Public Sub Close()
        If Not Offen Then Throw New InvalidOperationException("The recordset is not open.")
        If EditMode <> EditModeEnum.adEditNone Then Throw New InvalidOperationException("Call Update or CancelUpdate before Close.")
        Offen = False
        Namen.Clear()
        Typen.Clear()
        Zeilen.Clear()
        Zeile = 0
    End Sub
End Class

Public Class Field
    ReadOnly Satz As Recordset
    ReadOnly Spalte As Integer

    Friend Sub New(ByVal Satz As Recordset, ByVal Spalte As Integer)
        Me.Satz = Satz
        Me.Spalte = Spalte
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Satz.Namen(Spalte)
        End Get
    End Property

    Public ReadOnly Property Type As DataTypeEnum
        Get
            Select Case System.Type.GetTypeCode(Satz.Typen(Spalte))
                Case TypeCode.Int32 : Return DataTypeEnum.adInteger
                Case TypeCode.Double : Return DataTypeEnum.adDouble
                Case TypeCode.Boolean : Return DataTypeEnum.adBoolean
                Case TypeCode.Decimal : Return DataTypeEnum.adNumeric
                Case TypeCode.DateTime : Return DataTypeEnum.adDBTimeStamp
                Case Else : Return DataTypeEnum.adVarWChar
            End Select
        End Get
    End Property

    Public Property Value As Object
        Get
            Return Satz.Zeilen(Satz.Zeile)(Spalte)
        End Get
        Set(ByVal Wert As Object)
            If Not TypeOf Wert Is DBNull Then Wert = CTypeDynamic(Wert, Satz.Typen(Spalte))
            If Not Satz.Geaendert.Contains(Spalte) Then Satz.Geaendert.Add(Spalte) : Satz.Vorher.Add(Value)
            Satz.Zeilen(Satz.Zeile)(Spalte) = Wert
        End Set
    End Property
End Class
