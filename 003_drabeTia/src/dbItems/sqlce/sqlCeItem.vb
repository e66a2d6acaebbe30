' Adapts the shared database layer to SQL Server Compact files. A connection string is built from
' a path and password, and Connect checks the file, opens it and applies the schema modification
' list. The command, parameter and reader helpers then work on that open connection. getAllData
' and getData map reader rows through a sqlCeTableItem subclass, and the metadata helpers query
' INFORMATION_SCHEMA with bound parameters. ForceConnectToLocalDB and
' DisconnectTemporaryConnection decide what to do by comparing the connection's data source with
' the local file path, as in the OLE DB version.
Namespace dbItems.sqlce
    ''' <summary>
    ''' Passes every argument unchanged to the base form helper, taking a SqlCeConnection.
    ''' </summary>
    Public Class frmUtil
        Inherits dbItems.frmUtil

        Public Sub New(pGeneralRegistoryPath As String, _
               pformRegistoryPath As String, _
               pConn As System.Data.SqlServerCe.SqlCeConnection, _
               pTheme As dbItems.themeItem, _
               pSystemInfo As systemInfoItem, _
               pGCLineCount As Integer)

            MyBase.New(pGeneralRegistoryPath, _
               pformRegistoryPath, _
               pConn, _
               pTheme, _
               pSystemInfo, _
               pGCLineCount)

        End Sub
    End Class

    ''' <summary>
    ''' SQL Server Compact 用データベース共通アイテム
    ''' </summary>
    ''' <remarks></remarks>
    Public Class sqlCeItem
        Inherits dbItem

        ''' <summary>
        ''' MDB 接続文字列
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MDB_CONNECT_PREFIX As String = _
             "Data Source=***DB_PATH***;" _
             & "Persist Security Info=True;" _
             & "Password=***DB_PASS***;" _
             & "Mode=Read Write"


        Private Const INVALID_PASSWD_ERROR As Integer = -2147217843

        ''' <summary>
        ''' Backing field for Conn, read by getAllData and getData, so it must hold an open
        ''' connection before they run.
        ''' </summary>
        Protected vConn As Data.SqlServerCe.SqlCeConnection = Nothing
        Public Property Conn As Data.SqlServerCe.SqlCeConnection
            Get
                Return vConn
            End Get
            Set(ByVal value As Data.SqlServerCe.SqlCeConnection)
                vConn = value
            End Set
        End Property

        ''' <summary>
        ''' Forwards to dbItem; Conn stays Nothing until it is assigned.
        ''' </summary>
        Public Sub New(pDBModifyItems As System.Collections.Generic.List(Of dbModifies.dbModifyBase), _
                       pFrmUtil As dbItems.frmUtil, _
                       pTheme As dbItems.themeItem)

            MyBase.New(pDBModifyItems, pFrmUtil, pTheme)

        End Sub

        ''' <summary>
        ''' MDB 用接続文字列を取得する
        ''' </summary>
        ''' <param name="pPath"></param>
        ''' <param name="pPassword"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function getMDBconnectionPhrase(pPath As String, pPassword As String) As String
            ' The password is substituted first, then the file path into Data Source.
            Return MDB_CONNECT_PREFIX. _
                Replace(MDB_REPLACE_PASS, pPassword). _
                Replace(MDB_REPLACE_PATH, pPath). _
                Replace(MDB_REPLACE_PATH, pPath)
        End Function

        ''' <summary>
        ''' MDBファイルに接続する
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pPath"></param>
        ''' <param name="pPass"></param>
        ''' <param name="pSystemName"></param>
        ''' <param name="pDbModifies"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Shadows Function Connect(pConn As System.Data.Common.DbConnection, pPath As String, pPass As String, pSystemName As String, Optional pDbModifies As ArrayList = Nothing) As System.Data.Common.DbConnection
            ' A missing file fails before the passed connection is touched.
            If Not (System.IO.File.Exists(pPath)) Then
                Throw (New Exception("データベースファイル[" & pPath & "]がありません。"))
            End If

            ' pConn is ByVal: the caller's connection object is closed and disposed here, so the
            ' caller must take the returned connection.
            If pConn IsNot Nothing Then
                If pConn.State <> ConnectionState.Closed Then
                    pConn.Close()
                End If
                pConn.Dispose()
                pConn = Nothing
            End If

            '接続が無理ならExceptionが発生すること
            Try
                ' Building and opening share one Try, and every failure, a wrong password
                ' included, gets the same login-failure message with the driver text appended.
                pConn = New System.Data.SqlServerCe.SqlCeConnection(getMDBconnectionPhrase(pPath, pPass))
                pConn.Open()
            Catch ex As Exception
                Throw (New System.Exception("データベースへのログインに失敗しました。" & ex.Message))
            End Try
            ' Schema updates run on the newly opened connection, as in oleDbItem.Connect, which a
            ' failure closes.
            Try
                ' Nothing skips modifications. Elements that are not dbModifyBase make Cast throw,
                ' which is reported as an update failure after the new connection is disposed.
                If pDbModifies IsNot Nothing Then dbModifies.dbModifyLaunch.Execute(pConn, pDbModifies.Cast(Of dbModifies.dbModifyBase)().ToList())
            Catch ex As Exception
                pConn.Dispose()
                Throw New Exception("データベースの更新に失敗しました。" & ex.Message)
            End Try

            Return pConn
        End Function

        ''' <summary>
        ''' コマンド用パラメータを設定する
        ''' </summary>
        ''' <param name="pCmd"></param>
        ''' <param name="pName"></param>
        ''' <param name="pValue"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function setDbParameter(pCmd As System.Data.SqlServerCe.SqlCeCommand, pName As String, pValue As Object) As System.Data.SqlServerCe.SqlCeCommand
            ' Adds to the command's own collection and returns the command for chaining.
            pCmd.Parameters.Add(New Data.SqlServerCe.SqlCeParameter(pName, pValue))
            Return pCmd
        End Function

        ''' <summary>
        ''' コマンド用パラメータを設定する
        ''' </summary>
        ''' <param name="pItems"></param>
        ''' <param name="pName"></param>
        ''' <param name="pValue"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function setDbParameter(pItems As ArrayList, pName As String, pValue As Object) As ArrayList
            ' A Nothing list is created here, so callers pass Nothing first and reassign the
            ' result on each call.
            If pItems Is Nothing Then
                pItems = New ArrayList
            End If
            pItems.Add(New Data.SqlServerCe.SqlCeParameter(pName, pValue))
            Return pItems
        End Function

        ''' <summary>
        ''' コマンド用パラメータを設定する
        ''' </summary>
        ''' <param name="pItems"></param>
        ''' <param name="pName"></param>
        ''' <param name="pValue"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function setDbParameter(pItems As System.Collections.Generic.List(Of Data.SqlServerCe.SqlCeParameter), pName As String, pValue As Object) As System.Collections.Generic.List(Of Data.SqlServerCe.SqlCeParameter)
            ' Typed-list variant of the ArrayList overload above.
            If pItems Is Nothing Then
                pItems = New System.Collections.Generic.List(Of Data.SqlServerCe.SqlCeParameter)
            End If
            pItems.Add(New Data.SqlServerCe.SqlCeParameter(pName, pValue))
            Return pItems
        End Function

        ''' <summary>
        ''' SQL を発行し、リーダーを取得する
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pSQL"></param>
        ''' <param name="pParameters"></param>
        ''' <param name="pTr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function getDataReader(pConn As Data.SqlServerCe.SqlCeConnection, pSQL As String, Optional pParameters As ArrayList = Nothing, Optional pTr As Data.SqlServerCe.SqlCeTransaction = Nothing) As Data.SqlServerCe.SqlCeDataReader
            ' No reconnect or retry here, unlike the SQL Server version; failures from the base
            ' reader reach the caller.
            Return dbItem.getDataReader(pConn, pSQL, pParameters, pTr, -1)
        End Function

        ''' <summary>
        ''' すべてのデータをアイテムで取得する
        ''' </summary>
        ''' <param name="pDBitem"></param>
        ''' <param name="pTableItem"></param>
        ''' <param name="pSQL"></param>
        ''' <param name="pParameters"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function getAllData(pDBitem As sqlCeItem, pTableItem As sqlCeTableItem, pSQL As String, Optional pParameters As ArrayList = Nothing) As ArrayList
            ' Calls getItem once per row in read order. An empty result yields an empty list, and
            ' the base sqlCeTableItem gives Nothing per row unless overridden.
            Dim ret As ArrayList = New ArrayList

            Using dr As Data.SqlServerCe.SqlCeDataReader = getDataReader(pDBitem.Conn, pSQL, pParameters)
                While dr.Read()
                    ret.Add(pTableItem.getItem(pDBitem, dr))
                End While
                dr.Close()
            End Using

            Return ret
        End Function

        ''' <summary>
        ''' データをアイテムで取得する
        ''' </summary>
        ''' <param name="pDBitem"></param>
        ''' <param name="pTableItem"></param>
        ''' <param name="pSQL"></param>
        ''' <param name="pParameters"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function getData(pDBitem As sqlCeItem, pTableItem As sqlCeTableItem, pSQL As String, Optional pParameters As ArrayList = Nothing) As Object
            ' Maps the first row only. No rows yields Nothing, and the reader is disposed on both
            ' paths.
            Using dr As Data.SqlServerCe.SqlCeDataReader = getDataReader(pDBitem.Conn, pSQL, pParameters)
                If dr.Read() Then
                    Return pTableItem.getItem(pDBitem, dr)
                Else
                    Return Nothing
                End If
            End Using
        End Function

        ''' <summary>
        ''' 新規コマンドを取得する
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function getNewCommand(pConn As System.Data.SqlServerCe.SqlCeConnection) As System.Data.SqlServerCe.SqlCeCommand
            ' Only a connection whose state equals Open gets a command; Nothing and every other
            ' state throw.
            If pConn Is Nothing Then
                Throw New Exception("コネクションが存在しない状態でコマンドを発行しようとしました。")
            End If
            If pConn.State = ConnectionState.Open Then
            Else
                Throw New Exception("コネクションが開いていない状態でコマンドを発行しようとしました。")
            End If

            Return pConn.CreateCommand()
        End Function

        ''' <summary>
        ''' トランザクションをロールバックする
        ''' </summary>
        ''' <param name="pTr"></param>
        ''' <remarks></remarks>
        Public Overloads Shared Sub rollbackTransaction(pTr As Data.SqlServerCe.SqlCeTransaction)
            ' Rollback errors are swallowed and a Nothing transaction is ignored, so a Catch block
            ' calling this keeps its own exception.
            Try
                If pTr IsNot Nothing Then
                    pTr.Rollback()
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' コネクションが外部DBに接続している可能性を考慮してローカルの
        ''' データベースに強制的に接続する。
        ''' 必ず、外部接続しているかどうかを確認してから全体処理を実行すること。
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pCore"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function ForceConnectToLocalDB(pConn As Data.Common.DbConnection, pCore As core) As Data.Common.DbConnection
            ' A DataSource equal to the local path returns the same connection. Otherwise a new
            ' one is opened to the local file with no schema modifications, and the original is
            ' left open.
            If pConn.DataSource = pCore.UtilItem.getMdbPath() Then
                Return pConn
            End If

            Return Connect(New Data.SqlServerCe.SqlCeConnection, pCore.UtilItem.getMdbPath(), pCore.UtilItem.MdbPassword, pCore.SystemInfo.SystemName, Nothing)
        End Function

        ''' <summary>
        ''' 強制接続したDBを切断する
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pCore"></param>
        ''' <remarks></remarks>
        Public Overloads Shared Sub DisconnectTemporaryConnection(pConn As System.Data.SqlServerCe.SqlCeConnection, pCore As core)
            ' Disconnects only connections whose DataSource differs from the local path; one
            ' already on the local file stays open.
            If pConn.DataSource <> pCore.UtilItem.getMdbPath() Then
                dbItem.Disconnect(pConn)
            End If
        End Sub

        ''' <summary>
        ''' フィールド名一覧を取得する
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pTableName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function getFieldNames(pConn As System.Data.SqlServerCe.SqlCeConnection, pTableName As String) As System.Collections.Generic.List(Of String)
            Dim ret As System.Collections.Generic.List(Of String) = Nothing
            Dim params As ArrayList = Nothing
            Dim sql As System.Text.StringBuilder = Nothing

            sql = New System.Text.StringBuilder()
            ' The join matches on column name alone, so one column can meet several primary key
            ' index rows. DISTINCT over position and name keeps one row per column, and ordering
            ' by ordinal position gives definition order.
            sql.Append("SELECT DISTINCT ")
            sql.Append("A.ORDINAL_POSITION,A.COLUMN_NAME AS FIELD_NAME ")
            sql.Append("FROM INFORMATION_SCHEMA.COLUMNS AS A ")
            sql.Append("LEFT OUTER JOIN INFORMATION_SCHEMA.INDEXES AS B ")
            sql.Append("ON A.COLUMN_NAME = B.COLUMN_NAME AND B.PRIMARY_KEY = 1 ")
            sql.Append("WHERE ")
            sql.Append("A.TABLE_NAME = @p_table_name ")
            sql.Append("ORDER BY A.ORDINAL_POSITION")

            ' The parameter name keeps the @ sign, matching the placeholder in the query text.
            params = setDbParameter(params, "@p_table_name", pTableName)

            Using dr As System.Data.SqlServerCe.SqlCeDataReader = _
                getDataReader(pConn, _
                              sql.ToString(), _
                              params)
                ' The list is created only after the reader opens, so a table with no rows in
                ' INFORMATION_SCHEMA.COLUMNS gives an empty list rather than Nothing.
                ret = New System.Collections.Generic.List(Of String)
                While dr.Read()
                    ret.Add(getStringField(dr, "FIELD_NAME", False, ""))
                End While
                dr.Close()
            End Using

            Return ret
        End Function

        ''' <summary>
        ''' カラムが存在するかをチェックする
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pTableName"></param>
        ''' <param name="pColumnName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function isExistsColumn(pConn As System.Data.SqlServerCe.SqlCeConnection, pTableName As String, pColumnName As String) As Boolean
            Dim params As ArrayList = Nothing

            ' Both names are bound as parameters. COUNT returns one row, so the result is True
            ' when at least one column matches both the table name and the column name.
            params = setDbParameter(params, "@p_table_name", pTableName)
            params = setDbParameter(params, "@p_column_name", pColumnName)

            Using dr As System.Data.SqlServerCe.SqlCeDataReader = _
                          getDataReader(pConn, _
                                        "SELECT COUNT(*) AS cnt FROM INFORMATION_SCHEMA.COLUMNS WHERE (TABLE_NAME = @p_table_name) AND (COLUMN_NAME = @p_column_name)", _
                                        params)
                If dr.Read() Then
                    Return (getIntField(dr, "cnt", True, 0) > 0)
                End If
                Return False
            End Using

        End Function

        ''' <summary>
        ''' インスタンス名を追加した接続文字列を取得する
        ''' </summary>
        ''' <param name="pConnectionString"></param>
        ''' <param name="pInstanceName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function getAppendInstanceName(pConnectionString As String, pInstanceName As String) As String
            ' The instance name is ignored and the string returned unchanged, giving the same call
            ' shape as the SQL Server helper.
            Return pConnectionString
        End Function
    End Class

    ''' <summary>
    ''' テーブルアイテム（SQL Server Compact 用）
    ''' </summary>
    ''' <remarks></remarks>
    Public Class sqlCeTableItem
        Inherits tableItem

        ''' <summary>
        ''' 単一アイテムを取得する
        ''' </summary>
        ''' <param name="pDBitem"></param>
        ''' <param name="pDr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getItem(pDBitem As sqlCeItem, pDr As System.Data.SqlServerCe.SqlCeDataReader) As Object

            ' Returns Nothing. Subclasses override it to turn the current reader row into the
            ' object that getAllData and getData collect.
            Return Nothing

        End Function

    End Class

End Namespace
