' Provides SQL Server access through SqlClient. getMDBconnectionPhrase fills a login template, and
' Connect records the credentials in shared fields, opens the connection and applies the schema
' modification list. Readers come from getDataReader, which runs the query again after reConnectDB
' succeeds on a dropped connection, and getAllData and getData map rows through a sqlTableItem.
' Metadata helpers read the sys catalog views, and backup and recovery build BACKUP and RESTORE
' statements on a connection of their own. The connection-string helpers at the end open, use and
' close their own SqlConnection for a single statement or query.
Imports System.Data.Common
Imports System.Text

Namespace dbItems.sql
Public Class sqlDbItem
    Inherits dbItem

    ''' <summary>
    ''' getMDBconnectionPhrase replaces the placeholders for user, password, database and server.
    ''' Persist Security Info=False keeps the password out of the connection string that the open
    ''' connection reports back.
    ''' </summary>
    Public Const MDB_CONNECT_PREFIX As String = "Persist Security Info=False;User ID=***DB_ID***;Password=***DB_PASS***;Initial Catalog=***DB_NAME***;Server=***DB_PATH***"
    Const INVALID_PASSWD_ERROR As Integer = &H80040E4D

    ''' <summary>
    ''' Backing field for Conn. getAllData and getData pass this property ByRef into getDataReader,
    ''' so a successful reconnect there writes the new connection back here.
    ''' </summary>
    Protected vConn As System.Data.SqlClient.SqlConnection
    Public Property Conn() As System.Data.SqlClient.SqlConnection
        Get
            Return vConn
        End Get
        Set(ByVal value As System.Data.SqlClient.SqlConnection)
            vConn = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to dbItem and starts with no connection, so Conn must be assigned before any data
    ''' is read.
    ''' </summary>
    Sub New(ByVal pDBModifyItems As List(Of drabeTia.dbItems.dbModifies.dbModifyBase), ByVal pFrmUtil As frmUtil, ByVal pTheme As themeItem)
        MyBase.New(pDBModifyItems, pFrmUtil, pTheme)

        vConn = Nothing
    End Sub

    '========= MDB間連接文字列の取得
    Public Shared Function getMDBconnectionPhrase(ByVal pPath As String, ByVal pID As String, ByVal pPassword As String, ByVal pDBname As String, Optional ByVal pTimeOut As Integer = -1) As String
        ' Replacement order is password, then path (used as the server), then ID, then database
        ' name.
        Dim Ret As String = _
            MDB_CONNECT_PREFIX.Replace(MDB_REPLACE_PASS, pPassword) _
            .Replace(MDB_REPLACE_PATH, pPath) _
            .Replace(MDB_REPLACE_ID, pID) _
            .Replace(DB_NAME, pDBname)
        ' A timeout of 0 or more is appended; for example, 30 adds ";Connection Timeout=30". The
        ' default -1 leaves SqlClient's own default in place.
        If pTimeOut >= 0 Then
            Ret &= ";Connection Timeout=" & pTimeOut.ToString
        End If
        Return Ret
    End Function

    Public Shared Function Connect(ByVal pConn As System.Data.Common.DbConnection, _
                                           ByVal pPath As String, ByVal pID As String, ByVal pPass As String, ByVal pDBname As String, ByVal pSystemName As String, Optional ByVal pDbModifies As ArrayList = Nothing, Optional ByVal pConnectionTimeout As Integer = -1) As System.Data.Common.DbConnection
        ' The ID, password and database name are written before the open is tried. They therefore
        ' hold the values of the latest call even when that login fails. Because this method is
        ' Shared, they are the same for every instance.
        vUserName = pID
        vPassword = pPass
        vDBname = pDBname

        ' As in the other providers, the passed connection is closed and disposed here, and only
        ' the returned one is usable.
        If pConn IsNot Nothing Then
            If pConn.State <> ConnectionState.Closed Then
                pConn.Close()
            End If
            pConn.Dispose()
            pConn = Nothing
        End If

        Try
            ' The timeout is added here, not through getMDBconnectionPhrase, whose own timeout is
            ' turned off with -1. A value of 15 appends ";Connection Timeout=15;" after the Server
            ' part.
            If pConnectionTimeout >= 0 Then
                pConn = New System.Data.SqlClient.SqlConnection(String.Format("{0};Connection Timeout={1};", sqlDbItem.getMDBconnectionPhrase(pPath, pID, pPass, pDBname, -1), pConnectionTimeout.ToString))
            Else
                pConn = New System.Data.SqlClient.SqlConnection(sqlDbItem.getMDBconnectionPhrase(pPath, pID, pPass, pDBname, -1))
            End If
            pConn.Open()
        Catch ex As Exception
            Throw (New Exception("データベースへのログインに失敗しました。" & ex.Message))
        End Try
        ' Schema updates run on the newly opened connection, as in oleDbItem.Connect, which a
        ' failure closes.
        Try
            ' Nothing skips modifications. Each element must be a dbModifyBase, since Cast throws
            ' on any other element, and that failure is reported as an update failure.
            If pDbModifies IsNot Nothing Then dbModifies.dbModifyLaunch.Execute(pConn, pDbModifies.Cast(Of dbModifies.dbModifyBase)().ToList())
        Catch ex As Exception
            pConn.Dispose()
            Throw New Exception("データベースの更新に失敗しました。" & ex.Message)
        End Try
        Return pConn
    End Function

    '==========   パラメータの設定
    Public Shared Function setDbParameter(ByVal pCmd As System.Data.SqlClient.SqlCommand, ByVal pName As String, ByVal pValue As Object) As System.Data.SqlClient.SqlCommand
        pCmd.Parameters.Add(New System.Data.SqlClient.SqlParameter(pName, pValue))
        Return pCmd
    End Function

    Public Shared Function setDbParameter(ByVal pItems As ArrayList, ByVal pName As String, ByVal pValue As Object) As ArrayList
        If pItems Is Nothing Then
            pItems = New ArrayList
        End If

        pItems.Add(New System.Data.SqlClient.SqlParameter(pName, pValue))
        Return pItems
    End Function

    Public Shared Function setDbParameter(ByVal pItems As List(Of System.Data.SqlClient.SqlParameter), ByVal pName As String, ByVal pValue As Object) As List(Of System.Data.SqlClient.SqlParameter)
        If pItems Is Nothing Then
            pItems = New List(Of System.Data.SqlClient.SqlParameter)
        End If

        pItems.Add(New System.Data.SqlClient.SqlParameter(pName, pValue))
        Return pItems
    End Function

    '========== データリーダーの取得
    Public Shared Function getDataReader(ByRef pConn As System.Data.SqlClient.SqlConnection, ByVal pSQL As String, Optional ByVal pParameters As ArrayList = Nothing, Optional ByVal pTr As System.Data.SqlClient.SqlTransaction = Nothing) As SqlClient.SqlDataReader
        ' pConn is ByRef, so a reconnection can replace the caller's connection.
        Try
            Return DirectCast(dbItem.getDataReader(pConn, pSQL, pParameters, pTr, -1), SqlClient.SqlDataReader)
        Catch ex As Exception
            ' After a failure, the query is run again only when the connection is no longer Open
            ' and reConnectDB reports success with TmpConn. The new connection is written back
            ' through pConn, and the same arguments are reused. A failure on a connection that is
            ' still open, such as bad SQL, is rethrown.
            Dim TmpConn As System.Data.Common.DbConnection = pConn
            If pConn.State <> ConnectionState.Open AndAlso reConnectDB(TmpConn, -1, -1, -1) Then
                pConn = DirectCast(TmpConn, SqlClient.SqlConnection)
                Return getDataReader(pConn, pSQL, pParameters, pTr)
            Else
                Throw ex
            End If
        End Try
    End Function

    '==========   全レコードの取得
    Public Shared Function getAllData(ByVal pDBitem As sqlDbItem, ByVal pTableItem As sqlTableItem, ByVal pSQL As String, Optional ByVal pParameters As ArrayList = Nothing) As ArrayList
        Dim Ret As New ArrayList

        ' The reader is fetched before the Using, but the Using block still disposes it after the
        ' loop. An empty result gives an empty list.
        Dim Dr As SqlClient.SqlDataReader = getDataReader(pDBitem.Conn, pSQL, pParameters)
        Using Dr
            Do While Dr.Read
                Ret.Add(pTableItem.getItem(pDBitem, Dr))
            Loop
            Dr.Close()
        End Using
        Return Ret
    End Function

    '==========   単一レコードの取得
    Public Shared Function getData(ByVal pDBitem As sqlDbItem, ByVal pTableItem As sqlTableItem, ByVal pSQL As String, Optional ByVal pParameters As ArrayList = Nothing) As Object
        Try
            ' Only the first row is mapped through getItem; no rows gives Nothing.
            Dim Dr As SqlClient.SqlDataReader = getDataReader(pDBitem.Conn, pSQL, pParameters)
            Using Dr
                If Dr.Read Then
                    Return pTableItem.getItem(pDBitem, Dr)
                Else
                    Return Nothing
                End If
            End Using
        Catch ex As appException
            Throw (ex)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    '=========== 新しいコマンドの取得
    Public Shared Function getNewCommand(ByVal pConn As System.Data.SqlClient.SqlConnection) As System.Data.SqlClient.SqlCommand
        ' Creates a command only for a connection whose state is exactly Open.
        If pConn Is Nothing Then
            Throw (New Exception("コネクションが存在しない状態でコマンドを発行しようとしました。"))
        ElseIf pConn.State = ConnectionState.Open Then
            Return (pConn.CreateCommand)
        Else
            Throw (New Exception("コネクションが開いていない状態でコマンドを発行しようとしました。"))
        End If
    End Function

    ''' <summary>
    ''' Unlike the other providers, this is an instance method, so it needs a sqlDbItem to call.
    ''' Rollback errors are swallowed, and a Nothing transaction is ignored.
    ''' </summary>
    Public Sub rollbackTransaction(ByVal pTr As SqlClient.SqlTransaction)
        Try
            If pTr IsNot Nothing Then
                pTr.Rollback()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function ForceConnectToLocalDB(ByVal pConn As System.Data.Common.DbConnection, ByVal pCore As core, ByVal pInstanceName As String) As System.Data.Common.DbConnection
        ' Any DataSource containing "localhost" counts as local and is returned as it is.
        ' Otherwise a new connection goes to "localhost\" plus the instance name (for example,
        ' "INST" gives "localhost\INST"), using the user, password and schema name from the core's
        ' utility item. Because it goes through Connect, this also overwrites the shared
        ' credential fields.
        If pConn.DataSource.IndexOf("localhost") >= 0 Then
            Return pConn
        End If

        Return Connect(New System.Data.SqlClient.SqlConnection, "localhost\" & pInstanceName, pCore.UtilItem.DBUserName, pCore.UtilItem.MdbPassword, pCore.UtilItem.DBSchemeName, pCore.SystemInfo.SystemName, Nothing, -1)
    End Function

    Public Shared Sub DisconnectTemporaryConnection(ByVal pConn As System.Data.SqlClient.SqlConnection, ByVal pCore As core)
        ' Mirror of ForceConnectToLocalDB: connections whose DataSource contains "localhost" stay
        ' open, and all others are disconnected.
        If pConn.DataSource.IndexOf("localhost") >= 0 Then
            Return
        End If

        Disconnect(pConn)
    End Sub

    '///////////////////////////// テーブル情報を取得
    Public Shared Function getTableNames(ByVal pConn As System.Data.SqlClient.SqlConnection, Optional ByVal pSchemeName As String = "", Optional ByVal pTr As System.Data.SqlClient.SqlTransaction = Nothing) As Dictionary(Of Integer, String)
        ' A non-empty pSchemeName is placed before Sys.Tables with a dot, so "Sales" gives
        ' "Sales.Sys.Tables", which T-SQL reads as the database part of a three-part name.
        Dim sb As New StringBuilder
        sb.Append("SELECT object_id,name FROM ")
        If pSchemeName <> String.Empty Then
            sb.Append(pSchemeName)
            sb.Append(".")
        End If
        sb.Append("Sys.Tables WHERE TYPE_DESC = 'USER_TABLE' ")

        Using Dr As System.Data.SqlClient.SqlDataReader = getDataReader(pConn, sb.ToString, Nothing, pTr)
            ' Keys are object_id values, which getFieldNames takes as pTableID to list a table's
            ' columns.
            Dim Ret As New Dictionary(Of Integer, String)

            Do While Dr.Read
                Ret.Add(getIntField(Dr, "object_id", False, 0), getStringField(Dr, "name", False, ""))
            Loop
            Dr.Close()
            Return Ret
        End Using
    End Function
    Public Shared Function getFieldNames(ByVal pConn As System.Data.SqlClient.SqlConnection, ByVal pTableID As Integer, Optional ByVal pSchemeName As String = "", Optional ByVal pTr As System.Data.SqlClient.SqlTransaction = Nothing) As List(Of String)
        Dim Ret As New List(Of String)
        Dim sb As New StringBuilder
        Dim Params As ArrayList = Nothing
        ' The table id goes in as a bound parameter used as @p_object_id in the query, while the
        ' scheme prefix is built into the text as in getTableNames.
        Params = dbItem.setDbParameter(DB_TYPE.SQLSV, Params, "p_object_id", pTableID, False)

        sb.Append("SELECT * FROM ")
        If pSchemeName <> String.Empty Then
            sb.Append(pSchemeName)
            sb.Append(".")
        End If
        sb.Append("Sys.Columns ")
        sb.Append("WHERE ")
        sb.Append("object_id = @p_object_id ")
        ' Ordering by column_id returns names in column definition order.
        sb.Append("ORDER BY column_id ")

        Using Dr As System.Data.SqlClient.SqlDataReader = getDataReader(pConn, sb.ToString, Params, pTr)
            Do While Dr.Read
                Ret.Add(getStringField(Dr, "name", False, ""))
            Loop
            Dr.Close()
            Return Ret
        End Using
    End Function
    Public Shared Function isExistsColumn(ByVal pConn As System.Data.SqlClient.SqlConnection, ByVal pTableName As String, ByVal pColumnName As String) As Boolean
        Dim sb As New StringBuilder
        Dim Params As ArrayList = Nothing
        ' Nothing for either name becomes an empty string, so the query still runs with a value
        ' bound.
        Params = setDbParameter(Params, "p_table_name", If(pTableName, String.Empty))
        Params = setDbParameter(Params, "p_column_name", If(pColumnName, String.Empty))
        ' Uses the older syscolumns and sysobjects views. sysobjects is matched by name only, so
        ' an object of any type with that name, such as a view, can match.
        sb.Append("SELECT COUNT(syscolumns.NAME) AS cnt ")
        sb.Append("FROM syscolumns ")
        sb.Append("INNER JOIN sysobjects ON sysobjects.id = syscolumns.id ")
        sb.Append("WHERE sysobjects.NAME = @p_table_name ")
        sb.Append("    AND syscolumns.NAME = @p_column_name ")
        Using Dr As System.Data.SqlClient.SqlDataReader = getDataReader(pConn, sb.ToString, Params)
            If Dr.Read Then
                ' COUNT returns one row, and a count above zero means the column exists.
                Return getIntField(Dr, "cnt", True, 0) > 0
            Else
                Return False
            End If
        End Using
    End Function

    '//////// SQL Serverのバックアップ
    Public Shared Sub backup(ByVal pPath As String, ByVal pID As String, ByVal pPass As String, ByVal pDBname As String, ByVal pSystemName As String, ByVal pBackupFolder As String, ByVal pDiffFoler As String, ByVal pBackupFilename As String, ByVal pBackupScheme As String, Optional ByVal pIsFullbackup As Boolean = True, Optional ByVal pConnectionTimeOut As Integer = -1, Optional ByVal pCommandTimeOut As Integer = -1)
        Dim Conn As System.Data.Common.DbConnection = Nothing
        Dim sb As New StringBuilder
        Dim vTimeStamp As String = String.Empty

        Try
            ' The connection uses pConnectionTimeOut and is released in the Finally block whether
            ' the backup works or not.
            Conn = Connect(Conn, pPath, pID, pPass, pDBname, pSystemName, Nothing, pConnectionTimeOut)

            Using Cmd As System.Data.Common.DbCommand = dbItem.getNewCommand(Conn)
                ' A negative command timeout keeps the command's default.
                If pCommandTimeOut >= 0 Then
                    Cmd.CommandTimeout = pCommandTimeOut
                End If

                ' Single quotes inside the folder, file and scheme text used in literals are
                ' doubled, so they stay inside the T-SQL string literals.
                sb.Append("BACKUP DATABASE ")
                sb.Append(pBackupScheme)
                sb.Append(" TO DISK = '")

                ' A full backup writes folder\file WITH FORMAT, which starts a new media set in
                ' that file.
                If pIsFullbackup Then
                    sb.Append(pBackupFolder.Replace("'", "''"))
                    sb.Append("\")
                    sb.Append(pBackupFilename.Replace("'", "''"))
                    sb.Append("' WITH FORMAT,NAME = 'Full Backup of ")
                    sb.Append(pBackupScheme.Replace("'", "''"))
                    sb.Append("'")
                Else
                    ' A differential backup goes to folder\diff folder\file_timestamp, with the
                    ' timestamp in yyyy-MM-dd_HH-mm-ss form. Each run therefore targets a new
                    ' file, and the backup name carries the same time.
                    vTimeStamp = Now.ToString("yyyy-MM-dd_HH-mm-ss")

                    sb.Append(pBackupFolder.Replace("'", "''"))
                    sb.Append("\")
                    sb.Append(pDiffFoler.Replace("'", "''"))
                    sb.Append("\")
                    sb.Append(pBackupFilename.Replace("'", "''"))
                    sb.Append("_")
                    sb.Append(vTimeStamp)
                    sb.Append("' WITH DIFFERENTIAL,NAME = 'Diff Backup of ")
                    sb.Append(pBackupScheme.Replace("'", "''"))
                    sb.Append(" at ")
                    sb.Append(vTimeStamp)
                    sb.Append("'")
                End If
                Cmd.CommandText = sb.ToString
                Try
                    Cmd.ExecuteNonQuery()
                Catch ex As Exception
                    ' A failed full backup is rethrown. A failed differential backup is replaced
                    ' by a full one through a recursive call, which opens its own connection while
                    ' this one is still open. A failure there is wrapped by both calls' handlers,
                    ' so its message carries the failure prefix twice.
                    If pIsFullbackup Then
                        Throw ex
                    Else
                        backup(pPath, pID, pPass, pDBname, pSystemName, pBackupFolder, pDiffFoler, pBackupFilename, pBackupScheme, True, pConnectionTimeOut, pCommandTimeOut)
                    End If
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception("データベースへのバックアップに失敗しました。" & ex.Message)
        Finally
            dbItem.Disconnect(Conn)
        End Try
    End Sub

    '//////// SQL Serverのリカバリー
    Public Shared Sub recovery(ByVal pPath As String, ByVal pID As String, ByVal pPass As String, ByVal pDBname As String, ByVal pSystemName As String, ByVal pTargetDBname As String, ByVal pBackupFilename As String)
        Dim Conn As System.Data.Common.DbConnection = Nothing
        Dim sb As New StringBuilder

        Try
            ' The connection is opened on pDBname while pTargetDBname is restored. No command
            ' timeout is set, so the command default applies.
            Conn = Connect(Conn, pPath, pID, pPass, pDBname, pSystemName, Nothing, -1)

            Using Cmd As System.Data.Common.DbCommand = dbItem.getNewCommand(Conn)
                sb.Append("RESTORE DATABASE ")
                sb.Append(pTargetDBname)
                sb.Append(" FROM DISK = '")
                sb.Append(pBackupFilename.Replace("'", "''"))
                sb.Append("'")
                Cmd.CommandText = sb.ToString
                Cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New Exception("データベースへのリカバリーに失敗しました。" & ex.Message)
        Finally
            dbItem.Disconnect(Conn)
        End Try
    End Sub

    '//////// インスタンス名連結
    Public Shared Function getAppendInstanceName(ByVal pConnectionString As String, ByVal pInstanceName As String) As String
        ' The check is a substring search: "srv" with "INST" gives "srv\INST", and a string
        ' already holding "\INST" anywhere is returned unchanged.
        If pConnectionString.IndexOf("\" & pInstanceName) >= 0 Then
            Return pConnectionString
        Else
            Return pConnectionString & "\" & pInstanceName
        End If
    End Function

    '//////// SQLを実行し即座に閉じる
    Public Shared Sub executeSQLAfterClose(ByVal pConnectionString As String, ByVal pSQL As String, Optional ByVal pParameters As ArrayList = Nothing, Optional ByVal pCommandTimeOut As Integer = 0)
        ' Opens a connection of its own and runs pSQL in a transaction. It commits on success, and
        ' on failure rolls back before rethrowing. Both Using blocks dispose the command and
        ' connection on every path.
        Using Conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(pConnectionString)
            ''========== トランザクションの定義
            Conn.Open()
            Dim Tr As System.Data.SqlClient.SqlTransaction = Conn.BeginTransaction

            Using Cmd As System.Data.SqlClient.SqlCommand = New SqlClient.SqlCommand

                Try
                    Cmd.Connection = Conn
                    ' The default timeout 0 means SqlClient waits without limit.
                    Cmd.CommandTimeout = pCommandTimeOut
                    Cmd.Transaction = Tr
                    Cmd.CommandText = pSQL

                    If pParameters IsNot Nothing Then
                        ' The parameter objects join this command's collection. SqlClient rejects
                        ' a parameter already held by another command's collection, so a list
                        ' passed here cannot be added to another command afterwards.
                        Cmd.Parameters.AddRange(pParameters.ToArray)
                    End If
                    Cmd.ExecuteNonQuery()
                    Cmd.Transaction.Commit()
                Catch ex As Exception
                    Cmd.Transaction.Rollback()
                    Throw ex
                End Try

            End Using
        End Using
    End Sub

    '//////// データテーブルを返す
    Public Shared Function getDataTable(ByVal pConnectionString As String, ByVal pSQL As String, Optional ByVal pParameters As ArrayList = Nothing, Optional ByVal pCommandTimeOut As Integer = 0) As DataTable
        ' The adapter opens and closes its own connection during Fill. The first result table is
        ' returned, and Tables(0) throws if the query yields no result set.
        Using sda As New System.Data.SqlClient.SqlDataAdapter(pSQL, pConnectionString)
            Dim ds As New System.Data.DataSet

            Try
                sda.SelectCommand.CommandTimeout = pCommandTimeOut
                If pParameters IsNot Nothing Then
                    sda.SelectCommand.Parameters.AddRange(pParameters.ToArray)
                End If
                sda.Fill(ds)

                If ds IsNot Nothing Then
                    Return ds.Tables(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw ex
            Finally
                dbItem.Disconnect(sda.SelectCommand.Connection)
            End Try
        End Using
    End Function

    '//////// データテーブルを返す
    Public Shared Function getTableKeyInfo(ByVal pConnectionString As String, ByVal pTableName As String) As DataTable
        ' Lists the primary key column names of pTableName as col_name rows by joining the PK
        ' constraint to the columns of its unique index. The table is matched by name alone, and
        ' no ORDER BY is given.
        Dim sbSQL As New System.Text.StringBuilder
        sbSQL.AppendLine("SELECT cols.name AS col_name FROM sys.tables AS tbls")
        sbSQL.AppendLine("INNER JOIN sys.key_constraints AS key_const")
        sbSQL.AppendLine("ON tbls.object_id = key_const.parent_object_id")
        sbSQL.AppendLine("AND key_const.type = 'PK'")
        sbSQL.AppendLine("AND tbls.name = @name")
        sbSQL.AppendLine("INNER JOIN sys.index_columns AS idx_cols")
        sbSQL.AppendLine("ON key_const.parent_object_id = idx_cols.object_id")
        sbSQL.AppendLine("AND key_const.unique_index_id  = idx_cols.index_id")
        sbSQL.AppendLine("INNER JOIN sys.columns AS cols")
        sbSQL.AppendLine("ON idx_cols.object_id = cols.object_id")
        sbSQL.AppendLine("AND idx_cols.column_id = cols.column_id")

        Using sda As New System.Data.SqlClient.SqlDataAdapter(sbSQL.ToString, pConnectionString)
            Dim ds As New System.Data.DataSet
            Try
                Dim params As New ArrayList
                ' The parameter "name" is bound to @name in the query through the base helper.
                params = dbItem.setDbParameter(DB_TYPE.SQLSV, params, "name", pTableName, False)
                sda.SelectCommand.Parameters.AddRange(params.ToArray)

                sda.Fill(ds)

                If ds IsNot Nothing Then
                    Return ds.Tables(0)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw ex
            Finally
                dbItem.Disconnect(sda.SelectCommand.Connection)
            End Try
        End Using
    End Function

End Class
End Namespace
