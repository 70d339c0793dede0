' A replacement of System.Data.OleDb for builds without Windows: it takes the calls the add-in
' makes and hands the work to SQLite through Mono.Data.Sqlite. On Windows the real OLE DB provider
' serves instead. The Data Source of the connection string names the SQLite file; the Provider is
' ignored.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>OLE DB type codes, only those the add-in names.</summary>
    Friend Enum OleDbType
        [Date] = 7
        VarChar = 200
    End Enum

    Friend Class OleDbConnection
        Inherits DbConnection

        Private _connectionString As String = ""
        Friend ReadOnly Sqlite As New SqliteConnection

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = value
                Dim given As New DbConnectionStringBuilder With {.ConnectionString = value}
                Sqlite.ConnectionString = New SqliteConnectionStringBuilder With {.DataSource = CStr(given("Data Source"))}.ToString()
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Sqlite.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Sqlite.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Sqlite.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        Public Overrides Sub Open()
            Sqlite.Open()
        End Sub

        Public Overrides Sub Close()
            Sqlite.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            ' Throws NotSupportedException here, where the real OleDbConnection passes the change
            ' of database on to the provider.
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' Starting a transaction always throws NotSupportedException here; the real
            ' OleDbConnection starts a provider transaction, so BeginTransaction cannot be used
            ' against this class.
            Throw New NotSupportedException()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand With {.Connection = Me}
        End Function
    End Class

    Friend Class OleDbCommand
        Inherits DbCommand

        Private ReadOnly _parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Protected Overrides Property DbConnection As DbConnection
        Protected Overrides Property DbTransaction As DbTransaction

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>
        ''' The command as SQLite takes it. "SELECT TOP n ..." becomes "... LIMIT n", and every
        ''' '?' or '@name' outside quotes becomes '?' and takes the next parameter by position, as
        ''' OLE DB binds them; parameters past the last marker are left out.
        ''' </summary>
        Private Function ToSqlite() As SqliteCommand
            Dim sql As String = CommandText
            Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If top.Success Then sql = "SELECT " & top.Groups(2).Value & " LIMIT " & top.Groups(1).Value
            Dim markers As Integer = 0
            sql = Regex.Replace(sql, "'[^']*'|""[^""]*""|\[[^\]]*\]|\?|@\w+",
                                Function(m As Match)
                                    If m.Value <> "?" AndAlso Not m.Value.StartsWith("@") Then Return m.Value
                                    markers += 1
                                    Return "?"
                                End Function)
            ' With no Connection set, this throws NullReferenceException, where the real
            ' OleDbCommand throws InvalidOperationException.
            Dim cmd As New SqliteCommand(sql, CType(Connection, OleDbConnection).Sqlite)
            ' SQLite retries a locked file for this long, so threads writing at once wait in turn.
            cmd.CommandTimeout = CommandTimeout
            For i As Integer = 0 To markers - 1
                ' When there are fewer parameters than markers, the index throws
                ' ArgumentOutOfRangeException here, where the real command fails with an
                ' OleDbException from the provider.
                cmd.Parameters.Add(New SqliteParameter With {.Value = _parameters(i).Value})
            Next
            Return cmd
        End Function

        ' A SQLite command disposed while its reader is open goes when the reader closes.
        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Using cmd As SqliteCommand = ToSqlite()
                ' The reader returned is a SqliteDataReader, not an OleDbDataReader, so a cast to
                ' OleDbDataReader fails; only the DbDataReader members are common to both.
                Return cmd.ExecuteReader(behavior)
            End Using
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = ToSqlite()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' Does nothing, where the real OleDbCommand asks the provider to prepare the command.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        ''' <summary>
        ''' Does nothing, where the real OleDbCommand asks the provider to stop a running command.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter
        End Function
    End Class

    Friend Class OleDbParameter
        Inherits DbParameter

        Public Overrides Property DbType As DbType
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = ""
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = ""
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        Public Overrides Sub ResetDbType()
        End Sub
    End Class

    Friend Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly _items As New List(Of OleDbParameter)

        Public Function AddWithValue(parameterName As String, value As Object) As OleDbParameter
            Dim p As New OleDbParameter With {.ParameterName = parameterName, .Value = value}
            _items.Add(p)
            Return p
        End Function

        ' SQLite takes the type from each value, so the OLE DB type and size are not kept.
        Public Overloads Function Add(parameterName As String, oleDbType As OleDbType) As OleDbParameter
            Return AddWithValue(parameterName, Nothing)
        End Function

        Public Overloads Function Add(parameterName As String, oleDbType As OleDbType, size As Integer, sourceColumn As String) As OleDbParameter
            Dim p As OleDbParameter = AddWithValue(parameterName, Nothing)
            p.SourceColumn = sourceColumn
            Return p
        End Function

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return _items
            End Get
        End Property

        Public Overloads Overrides Function Add(value As Object) As Integer
            ' A null value is added as is, and a parameter that already belongs to another
            ' collection is taken too; the real collection throws in both cases.
            _items.Add(CType(value, OleDbParameter))
            Return _items.Count - 1
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each value As Object In values
                Add(value)
            Next
        End Sub

        Public Overrides Sub Clear()
            _items.Clear()
        End Sub

        Public Overloads Overrides Function Contains(value As Object) As Boolean
            Return _items.Contains(TryCast(value, OleDbParameter))
        End Function

        Public Overloads Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(_items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _items.GetEnumerator()
        End Function

        Protected Overloads Overrides Function GetParameter(index As Integer) As DbParameter
            Return _items(index)
        End Function

        Protected Overloads Overrides Function GetParameter(parameterName As String) As DbParameter
            ' An unknown name gives index -1, so the list throws ArgumentOutOfRangeException; the
            ' real collection throws IndexOutOfRangeException. RemoveAt and SetParameter by name
            ' behave the same way.
            Return _items(IndexOf(parameterName))
        End Function

        Public Overloads Overrides Function IndexOf(value As Object) As Integer
            Return _items.IndexOf(TryCast(value, OleDbParameter))
        End Function

        Public Overloads Overrides Function IndexOf(parameterName As String) As Integer
            Return _items.FindIndex(Function(p) p.ParameterName = parameterName)
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            _items.Insert(index, CType(value, OleDbParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            _items.Remove(CType(value, OleDbParameter))
        End Sub

        Public Overloads Overrides Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Overloads Overrides Sub RemoveAt(parameterName As String)
            _items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overloads Overrides Sub SetParameter(index As Integer, value As DbParameter)
            _items(index) = CType(value, OleDbParameter)
        End Sub

        Protected Overloads Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            _items(IndexOf(parameterName)) = CType(value, OleDbParameter)
        End Sub
    End Class

    Friend Class OleDbDataAdapter
        Inherits DbDataAdapter

        ''' <summary>Lets OleDbCommandBuilder supply the INSERT and UPDATE for each row.</summary>
        Friend Event RowUpdating As EventHandler(Of RowUpdatingEventArgs)

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
            ' The add-in calls NewRow before FillSchema. With the key read at Fill, the key column
            ' numbers new rows itself, so that row has a key for Rows.Add; the INSERT leaves the
            ' key out and SQLite assigns its own (the table's AUTOINCREMENT key tells it so).
            MissingSchemaAction = MissingSchemaAction.AddWithKey
        End Sub

        Public Shadows Property SelectCommand As OleDbCommand
            Get
                Return CType(MyBase.SelectCommand, OleDbCommand)
            End Get
            Set(value As OleDbCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

        Public Shadows Property DeleteCommand As OleDbCommand
            Get
                Return CType(MyBase.DeleteCommand, OleDbCommand)
            End Get
            Set(value As OleDbCommand)
                MyBase.DeleteCommand = value
            End Set
        End Property

        Protected Overrides Sub OnRowUpdating(value As RowUpdatingEventArgs)
            RaiseEvent RowUpdating(Me, value)
        End Sub
    End Class

    Friend Class OleDbCommandBuilder
        Inherits DbCommandBuilder

        Public Sub New(adapter As OleDbDataAdapter)
            DataAdapter = adapter
        End Sub

        ' Values carry their own types to SQLite, so the schema adds nothing to a parameter.
        Protected Overrides Sub ApplyParameterInfo(parameter As DbParameter, row As DataRow, statementType As StatementType, whereClause As Boolean)
        End Sub

        Protected Overloads Overrides Function GetParameterName(parameterOrdinal As Integer) As String
            Return "p" & parameterOrdinal
        End Function

        Protected Overloads Overrides Function GetParameterName(parameterName As String) As String
            Return "@" & parameterName
        End Function

        Protected Overrides Function GetParameterPlaceholder(parameterOrdinal As Integer) As String
            Return "?"
        End Function

        ' The base class calls this with the adapter it lets go of and with the one it takes.
        Protected Overrides Sub SetRowUpdatingHandler(adapter As DbDataAdapter)
            If adapter Is DataAdapter Then
                RemoveHandler CType(adapter, OleDbDataAdapter).RowUpdating, AddressOf OnRowUpdating
            Else
                AddHandler CType(adapter, OleDbDataAdapter).RowUpdating, AddressOf OnRowUpdating
            End If
        End Sub

        Private Sub OnRowUpdating(sender As Object, e As RowUpdatingEventArgs)
            RowUpdatingHandler(e)
        End Sub
    End Class

End Namespace
