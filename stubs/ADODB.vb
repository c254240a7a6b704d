' Stand-in for ADO (ADODB) with SQL Server's provider and the Exchange store's provider. SQL goes to
' PostgreSQL through Npgsql; store URLs and store queries go to the item files of Store.vb.
Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenDynamic = 2
    End Enum

    Public Enum LockTypeEnum
        adLockBatchOptimistic = 4
    End Enum

    Public Class Connection
        Public Property ConnectionString As String
        Friend Db As NpgsqlConnection
        ''' <summary>True for a connection on the Exchange store, as a Record hands it out.</summary>
        Friend IsStore As Boolean

        Public ReadOnly Property State As Integer
            Get
                Return If(IsStore OrElse (Db IsNot Nothing AndAlso Db.State = ConnectionState.Open), 1, 0)
            End Get
        End Property

        Public Sub Open(Optional ByVal ConnectionString As String = Nothing)
            If ConnectionString IsNot Nothing Then Me.ConnectionString = ConnectionString
            Db = New NpgsqlConnection(Me.ConnectionString)
            Db.Open()
        End Sub

        ''' <summary>
        ''' Unlike ADO, where Execute hands back a Recordset for a row-returning command, this stub
        ''' always runs the text as a non-query and returns Nothing, and it ignores Options.
        ''' </summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Object
            Using cmd As New NpgsqlCommand(ToPostgres(CommandText), Db)
                RecordsAffected = cmd.ExecuteNonQuery()
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' The T-SQL forms that PostgreSQL spells otherwise: DELETE without FROM, DATEADD's unit
        ''' keyword, and UPDATE ... FROM with the target table joined again.
        ''' </summary>
        Friend Shared Function ToPostgres(ByVal sql As String) As String
            Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            sql = Regex.Replace(sql, "^\s*DELETE\s+(?!FROM\b)([\w.]+)\s+WHERE\b", "DELETE FROM $1 WHERE", Opts)
            sql = Regex.Replace(sql, "\bDATEADD\(\s*(\w+)\s*,", "DATEADD('$1',", Opts)
            Return Regex.Replace(sql, "^\s*UPDATE\s+([\w.]+)\s+SET\s+(.*?)\s+FROM\s+\1\s+INNER\s+JOIN\s+([\w.]+)\s+ON\s+(.*?)\s+WHERE\s+(.*)$", _
                                 "UPDATE $1 SET $2 FROM $3 WHERE ($4) AND ($5)", Opts)
        End Function
    End Class

    Public Class Parameter
        Friend Inner As NpgsqlParameter
        Public Property Value As Object = DBNull.Value
    End Class

    Public Class Parameters
        Private ReadOnly Owner As Command
        Private ReadOnly Items As New List(Of Parameter)

        Friend Sub New(ByVal owner As Command)
            Me.Owner = owner
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Parameter
            Get
                Return Items(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        ''' <summary>Asks the database for the procedure's arguments; Item(0) is the return value.</summary>
        Public Sub Refresh()
            Dim cmd As New NpgsqlCommand(Owner.CommandText, Owner.ActiveConnection.Db) With {.CommandType = CommandType.StoredProcedure}
            NpgsqlCommandBuilder.DeriveParameters(cmd)
            Items.Clear()
            Items.Add(New Parameter)
            For Each p As NpgsqlParameter In cmd.Parameters
                Items.Add(New Parameter With {.Inner = p})
            Next
        End Sub
    End Class

    Public Class Command
        Public Property CommandText As String
        Public Property CommandType As Integer
        Public Property CommandTimeout As Integer
        Public Property ActiveConnection As Connection
        Public ReadOnly Property Parameters As Parameters

        Public Sub New()
            Parameters = New Parameters(Me)
        End Sub

        ''' <summary>
        ''' Runs the stored procedure: each value is converted to its argument's type, INOUT values
        ''' come back, and the return value is 0 when the procedure ran.
        ''' </summary>
        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Params As Object = Nothing, Optional ByVal Options As Integer = -1) As Object
            Using cmd As New NpgsqlCommand(CommandText, ActiveConnection.Db) With {.CommandType = Data.CommandType.StoredProcedure, .CommandTimeout = CommandTimeout}
                For i As Integer = 1 To Parameters.Count - 1
                    Dim p As NpgsqlParameter = Parameters(i).Inner.Clone()
                    p.Value = ToArgumentType(p.NpgsqlDbType, Parameters(i).Value)
                    cmd.Parameters.Add(p)
                Next
                cmd.ExecuteNonQuery()
                For i As Integer = 1 To Parameters.Count - 1
                    Parameters(i).Value = cmd.Parameters(i - 1).Value
                Next
            End Using
            Parameters(0).Value = 0
            Return Nothing
        End Function

        Private Shared Function ToArgumentType(ByVal type As NpgsqlTypes.NpgsqlDbType, ByVal value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            Select Case type
                Case NpgsqlTypes.NpgsqlDbType.Integer : Return CInt(value)
                Case NpgsqlTypes.NpgsqlDbType.Smallint : Return CShort(value)
                Case NpgsqlTypes.NpgsqlDbType.Bigint : Return CLng(value)
                Case NpgsqlTypes.NpgsqlDbType.Timestamp, NpgsqlTypes.NpgsqlDbType.Date : Return CDate(value)
                Case Else : Return CStr(value)
            End Select
        End Function
    End Class

    Public Class Field
        Private ReadOnly Getter As Func(Of Object)
        Private ReadOnly Setter As Action(Of Object)

        Friend Sub New(ByVal getter As Func(Of Object), ByVal setter As Action(Of Object))
            Me.Getter = getter
            Me.Setter = setter
        End Sub

        Public Property Value As Object
            Get
                Return Getter()
            End Get
            Set(ByVal value As Object)
                Setter(value)
            End Set
        End Property

        ''' <summary>The first Length characters of the value; a null value stays null.</summary>
        Public Function GetChunk(ByVal Length As Integer) As Object
            Dim v As Object = Getter()
            If IsDBNull(v) Then Return v
            Return Left(CStr(v), Length)
        End Function
    End Class

    ''' <summary>
    ''' Rows are read at Open. An edited or added row is written on Update, MoveNext or Close; an
    ''' added row inserts only the fields that were set, so column defaults apply.
    ''' </summary>
    Public Class Recordset
        Public Property CursorLocation As Integer
        Public Property ActiveConnection As Connection
        Private Rows As DataTable
        Private Position As Integer
        Private TableName As String
        ''' <summary>The table's primary key columns, looked up once at the first write.</summary>
        Private KeyColumns As List(Of String)
        ''' <summary>The item file of each row, for a recordset on the store.</summary>
        Private ItemFiles As List(Of String)

        ''' <summary>
        ''' CursorType and LockType are ignored. With adLockBatchOptimistic, ADO keeps changes in
        ''' its local cache until UpdateBatch; here each edited or added row goes to the database as
        ''' soon as it is updated or left.
        ''' </summary>
        Public Sub Open(ByVal Source As String, Optional ByVal ActiveConnection As Connection = Nothing, Optional ByVal CursorType As Integer = -1, _
                        Optional ByVal LockType As Integer = -1, Optional ByVal Options As Integer = -1)
            If ActiveConnection IsNot Nothing Then Me.ActiveConnection = ActiveConnection
            Position = 0
            KeyColumns = Nothing
            If Me.ActiveConnection.IsStore Then
                OpenStoreQuery(Source)
                Return
            End If
            Dim sql As String = Source
            If Options = 2 Then
                TableName = Source
                sql = "SELECT * FROM " & Source
            Else
                TableName = Regex.Match(Source, "\bFROM\s+([\w.]+)", RegexOptions.IgnoreCase).Groups(1).Value
            End If
            Rows = New DataTable
            Using adapter As New NpgsqlDataAdapter(sql, Me.ActiveConnection.Db)
                adapter.Fill(Rows)
            End Using
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Rows.Rows.Count
            End Get
        End Property

        Public Function Fields(ByVal Index As Object) As Field
            Dim row As DataRow = Rows.Rows(Position)
            Dim column As DataColumn = If(TypeOf Index Is String, Rows.Columns(CStr(Index)), Rows.Columns(CInt(Index)))
            If column Is Nothing Then Throw New ArgumentException("Item cannot be found: " & CStr(Index))
            Return New Field(Function() row(column), Sub(v) row(column) = If(v, DBNull.Value))
        End Function

        Public Sub AddNew()
            Rows.Rows.Add(Rows.NewRow())
            Position = Rows.Rows.Count - 1
        End Sub

        Public Sub Update()
            SaveRow()
        End Sub

        Public Sub MoveNext()
            SaveRow()
            Position += 1
        End Sub

        ''' <summary>
        ''' ADO raises an error on Close during an edit in immediate mode and drops unsent changes
        ''' in batch mode; this stub writes the pending row instead.
        ''' </summary>
        Public Sub Close()
            If Not EOF Then SaveRow()
        End Sub

        ''' <summary>Removes the current row; the cursor stays on it.</summary>
        Public Sub Delete()
            Dim row As DataRow = Rows.Rows(Position)
            If ItemFiles IsNot Nothing Then
                File.Delete(ItemFiles(Position))
            Else
                Using cmd As New NpgsqlCommand("", ActiveConnection.Db)
                    cmd.CommandText = "DELETE FROM " & TableName & " WHERE " & KeyCondition(row, cmd.Parameters)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            row.AcceptChanges()
        End Sub

        Private Sub SaveRow()
            If EOF Then Return
            Dim row As DataRow = Rows.Rows(Position)
            Dim names As New List(Of String)
            Using cmd As New NpgsqlCommand("", ActiveConnection.Db)
                For Each c As DataColumn In Rows.Columns
                    Dim changed As Boolean = If(row.RowState = DataRowState.Added, Not row.IsNull(c), _
                                                row.RowState = DataRowState.Modified AndAlso Not row(c, DataRowVersion.Original).Equals(row(c)))
                    If changed Then
                        names.Add("""" & c.ColumnName & """")
                        cmd.Parameters.AddWithValue("v" & names.Count, row(c))
                    End If
                Next
                If names.Count = 0 Then Return
                If row.RowState = DataRowState.Added Then
                    Dim values As New List(Of String)
                    For i As Integer = 1 To names.Count
                        values.Add("@v" & i)
                    Next
                    cmd.CommandText = "INSERT INTO " & TableName & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", values) & ")"
                Else
                    For i As Integer = 0 To names.Count - 1
                        names(i) &= " = @v" & (i + 1)
                    Next
                    cmd.CommandText = "UPDATE " & TableName & " SET " & String.Join(", ", names) & " WHERE " & KeyCondition(row, cmd.Parameters)
                End If
                cmd.ExecuteNonQuery()
            End Using
            row.AcceptChanges()
        End Sub

        ''' <summary>"key = @k1 AND ..." over the table's primary key, with the row's original values.</summary>
        Private Function KeyCondition(ByVal row As DataRow, ByVal cmdParameters As NpgsqlParameterCollection) As String
            If KeyColumns Is Nothing Then
                KeyColumns = New List(Of String)
                Using cmd As New NpgsqlCommand("SELECT a.attname FROM pg_index i JOIN pg_attribute a ON a.attrelid = i.indrelid AND a.attnum = ANY(i.indkey) " & _
                                               "WHERE i.indrelid = @t::regclass AND i.indisprimary", ActiveConnection.Db)
                    cmd.Parameters.AddWithValue("t", TableName)
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            KeyColumns.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            End If
            Dim parts As New List(Of String)
            Dim version As DataRowVersion = If(row.HasVersion(DataRowVersion.Original), DataRowVersion.Original, DataRowVersion.Current)
            For Each key As String In KeyColumns
                parts.Add("""" & key & """ = @k" & parts.Count)
                cmdParameters.AddWithValue("k" & (parts.Count - 1), row(key, version))
            Next
            If parts.Count = 0 Then Throw New InvalidOperationException("Table " & TableName & " has no primary key")
            Return String.Join(" AND ", parts)
        End Function

        ''' <summary>
        ''' SELECT "p", ... | * FROM scope('shallow traversal of "folder url"') [WHERE "p" op 'v' [AND ...]]
        ''' </summary>
        Private Sub OpenStoreQuery(ByVal query As String)
            Dim m As Match = Regex.Match(query, "^\s*SELECT\s+(.*?)\s+FROM\s+scope\('shallow traversal of ""([^""]*)""'\)\s*(?:WHERE\s+(.*?))?\s*$", _
                                         RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New ArgumentException("Unsupported store query: " & query)
            Dim conditions As MatchCollection = Regex.Matches(m.Groups(3).Value, """([^""]+)""\s*(<=|>=|<>|=|<|>)\s*'((?:[^']|'')*)'")
            Dim items As New List(Of StoreItem)
            For Each f As String In Directory.GetFiles(PathOf(m.Groups(2).Value), "*.EML")
                Dim item As StoreItem = StoreItem.Load(f)
                Dim keep As Boolean = True
                For Each c As Match In conditions
                    keep = keep AndAlso Matches(item.GetValue(c.Groups(1).Value), c.Groups(2).Value, c.Groups(3).Value.Replace("''", "'"))
                Next
                If keep Then items.Add(item)
            Next
            Dim names As New List(Of String)
            If m.Groups(1).Value.Trim() = "*" Then
                names.Add(PermanentUrl)
                For Each item As StoreItem In items
                    For Each key As String In item.Properties.Keys
                        If Not names.Contains(key) Then names.Add(key)
                    Next
                Next
            Else
                For Each n As Match In Regex.Matches(m.Groups(1).Value, """([^""]+)""")
                    names.Add(n.Groups(1).Value)
                Next
            End If
            Rows = New DataTable
            ItemFiles = New List(Of String)
            For Each n As String In names
                Rows.Columns.Add(n, GetType(Object))
            Next
            For Each item As StoreItem In items
                Dim row As DataRow = Rows.NewRow()
                For Each n As String In names
                    row(n) = item.GetValue(n)
                Next
                Rows.Rows.Add(row)
                ItemFiles.Add(item.FilePath)
            Next
            Rows.AcceptChanges()
        End Sub

        ''' <summary>Compares a property with a literal: as dates where the property is a date, else as text.</summary>
        Private Shared Function Matches(ByVal value As Object, ByVal op As String, ByVal literal As String) As Boolean
            If IsDBNull(value) Then Return False
            Dim order As Integer
            If TypeOf value Is Date Then
                order = CDate(value).CompareTo(Date.Parse(literal, Globalization.CultureInfo.InvariantCulture, _
                                               Globalization.DateTimeStyles.AdjustToUniversal Or Globalization.DateTimeStyles.AssumeUniversal))
            Else
                order = String.CompareOrdinal(CStr(value), literal)
            End If
            Select Case op
                Case "=" : Return order = 0
                Case "<>" : Return order <> 0
                Case "<" : Return order < 0
                Case "<=" : Return order <= 0
                Case ">" : Return order > 0
                Case Else : Return order >= 0
            End Select
        End Function
    End Class

    ''' <summary>A store item or folder opened by its URL. A URL that holds neither throws.</summary>
    Public Class Record
        Public Property ActiveConnection As Connection
        Private Item As StoreItem

        Public Sub Open(ByVal Source As Object, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal Mode As Integer = 0)
            Dim target As String = PathOf(CStr(Source))
            If File.Exists(target) Then
                Item = StoreItem.Load(target)
            ElseIf Not Directory.Exists(target) Then
                Throw New IOException("The store holds no item or folder at " & CStr(Source))
            End If
            Me.ActiveConnection = New Connection With {.IsStore = True}
        End Sub

        Public Function Fields(ByVal Name As String) As Field
            Return Item.Field(Name)
        End Function

        ''' <summary>
        ''' Source and Async are ignored: ADO deletes the entity at Source when one is given, but
        ''' here the record's own item file is always removed.
        ''' </summary>
        Public Sub DeleteRecord(Optional ByVal Source As String = "", Optional ByVal Async As Boolean = False)
            File.Delete(Item.FilePath)
        End Sub

        Public Sub Close()
            Item = Nothing
        End Sub
    End Class

End Namespace
