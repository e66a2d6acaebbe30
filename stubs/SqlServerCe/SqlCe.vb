' Stand-in for Microsoft SQL Server Compact (System.Data.SqlServerCe) on this machine, which
' cannot have it. Only the members that drabeTia's sqlCeItem and dbItem call, handing the
' work to SQLite through Mono.Data.Sqlite: the Data Source of the connection string is the
' database file, which must exist. INFORMATION_SCHEMA.TABLES, COLUMNS and INDEXES are temporary
' views built from SQLite's catalog; SELECT TOP n becomes SQLite's LIMIT n.

Public Class SqlCeConnection
    Inherits DbConnection

    Private vConnectionString As String = String.Empty
    Private vDataSource As String = String.Empty
    Friend Inner As SqliteConnection = Nothing

    Public Sub New()
    End Sub

    Public Sub New(ByVal pConnectionString As String)
        ConnectionString = pConnectionString
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return vConnectionString
        End Get
        Set(ByVal value As String)
            vConnectionString = value
            Dim vBuilder As New DbConnectionStringBuilder With {.ConnectionString = value}
            vDataSource = If(vBuilder.ContainsKey("Data Source"), CStr(vBuilder("Data Source")), String.Empty)
        End Set
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return vDataSource
        End Get
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return vDataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            ' A fixed string, whereas SQL Server Compact reports the version of the engine that
            ' opened the file.
            Return "4.0"
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return If(Inner Is Nothing, ConnectionState.Closed, Inner.State)
        End Get
    End Property

    Public Overrides Sub Open()
        Dim vPath As String = vDataSource.Replace("\", "/")
        If Not IO.File.Exists(vPath) Then
            ' SQL Server Compact reports a missing database file as a SqlCeException; this stub
            ' throws FileNotFoundException with similar text, so a Catch written for
            ' SqlCeException does not see it.
            Throw New IO.FileNotFoundException("The database file cannot be found. [ Data Source = " & vDataSource & " ]", vDataSource)
        End If
        ' Only the file path is passed on; the other options of the connection string, such as
        ' Password, are dropped here, while SQL Server Compact applies them.
        Inner = New SqliteConnection("Data Source=" & vPath & ";Version=3;FailIfMissing=True")
        Inner.Open()
        Using vCmd As SqliteCommand = Inner.CreateCommand()
            ' These views carry only the columns listed, and DATA_TYPE is the declared SQLite type
            ' text with any length kept. The INDEXES view lists only primary-key columns, while
            ' SQL Server Compact's INFORMATION_SCHEMA.INDEXES covers every index with its name.
            vCmd.CommandText =
                "CREATE TEMP VIEW IF NOT EXISTS INFORMATION_SCHEMA_TABLES AS SELECT name AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%';" &
                "CREATE TEMP VIEW IF NOT EXISTS INFORMATION_SCHEMA_COLUMNS AS SELECT m.name AS TABLE_NAME, c.name AS COLUMN_NAME, c.cid + 1 AS ORDINAL_POSITION, c.type AS DATA_TYPE FROM main.sqlite_master AS m, pragma_table_info(m.name) AS c WHERE m.type = 'table';" &
                "CREATE TEMP VIEW IF NOT EXISTS INFORMATION_SCHEMA_INDEXES AS SELECT m.name AS TABLE_NAME, c.name AS COLUMN_NAME, 1 AS PRIMARY_KEY FROM main.sqlite_master AS m, pragma_table_info(m.name) AS c WHERE m.type = 'table' AND c.pk > 0;"
            vCmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Overrides Sub Close()
        If Inner IsNot Nothing Then
            Inner.Close()
            Inner.Dispose()
            Inner = Nothing
        End If
    End Sub

    Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        Throw New NotSupportedException()
    End Sub

    Public Shadows Function CreateCommand() As SqlCeCommand
        Return New SqlCeCommand() With {.Connection = Me}
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return CreateCommand()
    End Function

    Public Shadows Function BeginTransaction() As SqlCeTransaction
        Return New SqlCeTransaction(Me, Inner.BeginTransaction())
    End Function

    ''' <summary>
    ''' The isolationLevel argument is ignored, whereas SQL Server Compact starts the transaction at
    ''' the requested level.
    ''' </summary>
    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
        Return BeginTransaction()
    End Function

End Class

Public Class SqlCeTransaction
    Inherits DbTransaction

    Private ReadOnly vConnection As SqlCeConnection
    Friend ReadOnly Inner As SqliteTransaction

    Friend Sub New(ByVal pConnection As SqlCeConnection, ByVal pInner As SqliteTransaction)
        vConnection = pConnection
        Inner = pInner
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return vConnection
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return Inner.IsolationLevel
        End Get
    End Property

    Public Overrides Sub Commit()
        Inner.Commit()
    End Sub

    Public Overrides Sub Rollback()
        Inner.Rollback()
    End Sub

End Class

Public Class SqlCeParameter
    Inherits DbParameter

    Public Sub New()
    End Sub

    Public Sub New(ByVal pName As String, ByVal pValue As Object)
        ParameterName = pName
        Value = pValue
    End Sub

    Public Overrides Property DbType As DbType = DbType.Object
    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean = True
    Public Overrides Property ParameterName As String = String.Empty
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String = String.Empty
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property Value As Object

    Public Overrides Sub ResetDbType()
        DbType = DbType.Object
    End Sub

End Class

Public Class SqlCeParameterCollection
    Inherits DbParameterCollection

    Private ReadOnly vItems As New List(Of DbParameter)

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return vItems.Count
        End Get
    End Property

    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return vItems
        End Get
    End Property

    Public Overrides Function Add(ByVal value As Object) As Integer
        vItems.Add(DirectCast(value, DbParameter))
        Return vItems.Count - 1
    End Function

    Public Overrides Sub AddRange(ByVal values As Array)
        For Each vItem As Object In values
            Add(vItem)
        Next
    End Sub

    Public Overrides Sub Clear()
        vItems.Clear()
    End Sub

    Public Overrides Function Contains(ByVal value As Object) As Boolean
        Return vItems.Contains(TryCast(value, DbParameter))
    End Function

    Public Overrides Function Contains(ByVal value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function

    Public Overrides Sub CopyTo(ByVal array As Array, ByVal index As Integer)
        DirectCast(vItems, ICollection).CopyTo(array, index)
    End Sub

    Public Overrides Function GetEnumerator() As IEnumerator
        Return vItems.GetEnumerator()
    End Function

    Public Overrides Function IndexOf(ByVal value As Object) As Integer
        Return vItems.IndexOf(TryCast(value, DbParameter))
    End Function

    Public Overrides Function IndexOf(ByVal parameterName As String) As Integer
        Return vItems.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
        vItems.Insert(index, DirectCast(value, DbParameter))
    End Sub

    Public Overrides Sub Remove(ByVal value As Object)
        vItems.Remove(TryCast(value, DbParameter))
    End Sub

    Public Overrides Sub RemoveAt(ByVal index As Integer)
        vItems.RemoveAt(index)
    End Sub

    Public Overrides Sub RemoveAt(ByVal parameterName As String)
        vItems.RemoveAt(IndexOf(parameterName))
    End Sub

    Protected Overrides Function GetParameter(ByVal index As Integer) As DbParameter
        Return vItems(index)
    End Function

    Protected Overrides Function GetParameter(ByVal parameterName As String) As DbParameter
        Return vItems(IndexOf(parameterName))
    End Function

    Protected Overrides Sub SetParameter(ByVal index As Integer, ByVal value As DbParameter)
        vItems(index) = value
    End Sub

    Protected Overrides Sub SetParameter(ByVal parameterName As String, ByVal value As DbParameter)
        vItems(IndexOf(parameterName)) = value
    End Sub

End Class

Public Class SqlCeCommand
    Inherits DbCommand

    Private ReadOnly vParameters As New SqlCeParameterCollection

    Public Overrides Property CommandText As String = String.Empty
    Public Overrides Property CommandTimeout As Integer = 0
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource
    Protected Overrides Property DbConnection As DbConnection
    Protected Overrides Property DbTransaction As DbTransaction

    Public Shadows ReadOnly Property Parameters As SqlCeParameterCollection
        Get
            Return vParameters
        End Get
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return vParameters
        End Get
    End Property

    ''' <summary>
    ''' A SQLite command for this text, connection, transaction and parameters.
    ''' </summary>
    Private Function toSqlite() As SqliteCommand
        Dim vConn As SqlCeConnection = DirectCast(DbConnection, SqlCeConnection)
        If vConn Is Nothing OrElse vConn.Inner Is Nothing Then
            Throw New InvalidOperationException("The connection is not open.")
        End If
        Dim vCmd As SqliteCommand = vConn.Inner.CreateCommand()
        ' CommandType is never read, so the text always runs as SQL; TableDirect, which SQL Server
        ' Compact supports, does not open a table here.
        vCmd.CommandText = CommandText.Replace("INFORMATION_SCHEMA.", "INFORMATION_SCHEMA_")
        ' SELECT [DISTINCT] TOP n ... becomes ... LIMIT n.
        Dim vTop As Match = Regex.Match(vCmd.CommandText, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s*", RegexOptions.IgnoreCase)
        If vTop.Success Then vCmd.CommandText = vTop.Groups(1).Value & vCmd.CommandText.Substring(vTop.Length) & " LIMIT " & vTop.Groups(2).Value
        If DbTransaction IsNot Nothing Then vCmd.Transaction = DirectCast(DbTransaction, SqlCeTransaction).Inner
        ' Only the name and value of each parameter reach SQLite; DbType, Size and Direction are
        ' dropped, unlike SQL Server Compact, which uses them.
        For Each vParam As DbParameter In vParameters
            vCmd.Parameters.AddWithValue(vParam.ParameterName, If(vParam.Value Is Nothing, DBNull.Value, vParam.Value))
        Next
        Return vCmd
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Using vCmd As SqliteCommand = toSqlite()
            Return vCmd.ExecuteNonQuery()
        End Using
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Using vCmd As SqliteCommand = toSqlite()
            Return vCmd.ExecuteScalar()
        End Using
    End Function

    Public Shadows Function ExecuteReader() As SqlCeDataReader
        Return New SqlCeDataReader(toSqlite().ExecuteReader())
    End Function

    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        Return New SqlCeDataReader(toSqlite().ExecuteReader(behavior))
    End Function

    Public Overrides Sub Cancel()
    End Sub

    ''' <summary>
    ''' An empty body: SQL Server Compact prepares the command on the data source, while here the
    ''' text becomes a SQLite command only when the command runs.
    ''' </summary>
    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New SqlCeParameter()
    End Function

End Class

Public Class SqlCeDataReader
    Inherits DbDataReader

    Private ReadOnly vInner As SqliteDataReader

    Friend Sub New(ByVal pInner As SqliteDataReader)
        vInner = pInner
    End Sub

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return vInner.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return vInner.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return vInner.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return vInner.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return vInner.RecordsAffected
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    Public Overrides Sub Close()
        vInner.Close()
    End Sub

    Public Overrides Function Read() As Boolean
        Return vInner.Read()
    End Function

    Public Overrides Function NextResult() As Boolean
        Return vInner.NextResult()
    End Function

    Public Overrides Function GetOrdinal(ByVal name As String) As Integer
        Return vInner.GetOrdinal(name)
    End Function

    Public Overrides Function GetName(ByVal ordinal As Integer) As String
        Return vInner.GetName(ordinal)
    End Function

    Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
        Return vInner.GetDataTypeName(ordinal)
    End Function

    Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
        Return vInner.GetFieldType(ordinal)
    End Function

    Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
        Return vInner.GetValue(ordinal)
    End Function

    Public Overrides Function GetValues(ByVal values As Object()) As Integer
        Return vInner.GetValues(values)
    End Function

    Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
        Return vInner.IsDBNull(ordinal)
    End Function

    Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
        Return vInner.GetBoolean(ordinal)
    End Function

    Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
        Return vInner.GetByte(ordinal)
    End Function

    Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer As Byte(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return vInner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
        Return vInner.GetChar(ordinal)
    End Function

    Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer As Char(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return vInner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
        Return vInner.GetDateTime(ordinal)
    End Function

    Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
        Return vInner.GetDecimal(ordinal)
    End Function

    Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
        Return vInner.GetDouble(ordinal)
    End Function

    Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
        Return vInner.GetFloat(ordinal)
    End Function

    Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
        Return vInner.GetGuid(ordinal)
    End Function

    Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
        Return vInner.GetInt16(ordinal)
    End Function

    Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
        Return vInner.GetInt32(ordinal)
    End Function

    Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
        Return vInner.GetInt64(ordinal)
    End Function

    Public Overrides Function GetString(ByVal ordinal As Integer) As String
        Return vInner.GetString(ordinal)
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me)
    End Function

End Class
