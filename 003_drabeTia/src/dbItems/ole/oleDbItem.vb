' Gives the program OLE DB access to database files. It builds a Jet or ACE connection string from
' a template, opens it with Connect, and runs the schema modification list against the fresh
' connection. The command, parameter and reader helpers then work on that open connection.
' getAllData and getData hand each reader row to an oleTableItem subclass to build an object.
' ForceConnectToLocalDB and DisconnectTemporaryConnection compare a connection's data source with
' the local file path from the core's utility item to decide whether to open or close a separate
' connection, while frmUtil and themeItem only adapt the shared base types to this provider.
Imports System.Data.OleDb
Imports System.IO

Namespace dbItems.ole
    ''' <summary>
    ''' Passes every argument unchanged to the base form helper, typed here to take an
    ''' OleDbConnection.
    ''' </summary>
    Public Class frmUtil
        Inherits dbItems.frmUtil

        Public Sub New(pGeneralRegistoryPath As String, _
               pformRegistoryPath As String, _
               pConn As OleDbConnection, _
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
    ''' OLE DB 用データベース共通アイテム
    ''' </summary>
    ''' <remarks></remarks>
    Public Class oleDbItem
        Inherits dbItem

        ''' <summary>
        ''' すべてのレコードを対象とする場合に指定する
        ''' </summary>
        ''' <remarks></remarks>
        Public Const QUERY_WILD_CARD As String = "*"

        Public Const BACKUP_EXT As String = "mdb00"

        ''' <summary>
        ''' MDB 接続文字列
        ''' </summary>
        ''' <remarks></remarks>
        Public Const MDB_CONNECT_PREFIX As String = _
            "Provider=<*OLEDB_TYPE*>.<*OLEDB_VER*>;" _
            & "Data Source=***DB_PATH***;" _
            & "Jet OLEDB:Database Password=***DB_PASS***;" _
            & "Jet OLEDB:Database Locking Mode=1;"

        ''' <summary>
        ''' Connect compares this with OleDbException.ErrorCode to tell a rejected password apart
        ''' from other open failures.
        ''' </summary>
        Private Const INVALID_PASSWD_ERROR As Integer = -2147217843

        ''' <summary>
        ''' Backing field for Conn. getAllData and getData read their connection from this property,
        ''' so it must hold an open connection before either is called.
        ''' </summary>
        Protected vConn As OleDbConnection = Nothing
        Public Property Conn As OleDbConnection
            Get
                Return vConn
            End Get
            Set(ByVal value As OleDbConnection)
                vConn = value
            End Set
        End Property

        ''' <summary>
        ''' Hands the modification list, form helper and theme straight to dbItem. The connection is
        ''' not set here and stays Nothing until Conn is assigned.
        ''' </summary>
        Public Sub New(pDBModifyItems As System.Collections.Generic.List(Of dbModifies.dbModifyBase), _
                       pFrmUtil As dbItems.frmUtil, _
                       pTheme As dbItems.themeItem)

            MyBase.New(pDBModifyItems, pFrmUtil, pTheme)

        End Sub

        ''' <summary>
        ''' 新規コマンドを取得する
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Shadows Function getNewCommand(pConn As OleDbConnection) As OleDbCommand
            ' The state must equal Open exactly. Nothing, Closed, Broken or any other state
            ' throws, so callers get this message instead of a provider error later.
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
        ''' クエリにおけるワイルドカードのコードを取得する
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Shadows Function getQueryWildCard() As String
            ' Shadows the base version, so callers going through this class get "*" as the
            ' all-records marker.
            Return QUERY_WILD_CARD
        End Function

        ''' <summary>
        ''' MDB 用接続文字列を取得する
        ''' </summary>
        ''' <param name="pPath"></param>
        ''' <param name="pPassword"></param>
        ''' <param name="pOleDbType"></param>
        ''' <param name="pOleDbVer"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function getMDBconnectionPhrase(pPath As String, pPassword As String, Optional pOleDbType As OLEDB_TYPE = OLEDB_TYPE.Jet, Optional pOleDbVer As OLEDB_VER = OLEDB_VER.Ver4) As String
            ' Any OLEDB_TYPE value other than Jet selects the ACE code.
            Dim typeCode As String = String.Empty
            If pOleDbType = OLEDB_TYPE.Jet Then
                typeCode = OLEDB_TYPE_JET
            Else
                typeCode = OLEDB_TYPE_ACE
            End If

            ' Placeholders are replaced in a fixed order: password, path, version, then provider.
            ' The version enum's integer value is formatted with one decimal place, so a value of
            ' 12 becomes "12.0" in the Provider part.
            Return MDB_CONNECT_PREFIX. _
                Replace(MDB_REPLACE_PASS, pPassword). _
                Replace(MDB_REPLACE_PATH, pPath). _
                Replace(OLEDB_VER_TAG, CType(pOleDbVer, Integer).ToString("0.0")). _
                Replace(OLEDB_TYPE_TAG, typeCode)
        End Function

        ''' <summary>
        ''' MDBファイルに接続する
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pPath"></param>
        ''' <param name="pPass"></param>
        ''' <param name="pSystemName"></param>
        ''' <param name="pDbModifies"></param>
        ''' <param name="pOleDbType"></param>
        ''' <param name="pOleDbVer"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Shadows Function Connect(pConn As System.Data.Common.DbConnection, pPath As String, pPass As String, pSystemName As String, Optional pDbModifies As System.Collections.Generic.List(Of dbModifies.dbModifyBase) = Nothing, Optional pOleDbType As OLEDB_TYPE = OLEDB_TYPE.Jet, Optional pOleDbVer As OLEDB_VER = OLEDB_VER.Ver4) As System.Data.Common.DbConnection
            ' The file is checked before anything else, so a missing path fails at once and leaves
            ' the caller's existing connection untouched.
            If Not (System.IO.File.Exists(pPath)) Then
                Throw (New Exception("データベースファイル[" & pPath & "]がありません。"))
            End If

            ' pConn is passed ByVal, so closing and disposing it here affects the caller's
            ' connection object but not the caller's variable. Callers must replace their
            ' reference with the returned connection.
            If pConn IsNot Nothing Then
                If pConn.State <> ConnectionState.Closed Then
                    pConn.Close()
                End If
                pConn.Dispose()
                pConn = Nothing
            End If

            '接続が無理ならExceptionが発生すること
            Try
                ' Creating the connection inside the Try means a connection string the constructor
                ' rejects is reported through the same Catch blocks as a failed open.
                pConn = New OleDbConnection(getMDBconnectionPhrase(pPath, pPass, pOleDbType, pOleDbVer))
                pConn.Open()
            Catch ex As OleDbException
                ' Only an OleDbException whose ErrorCode equals INVALID_PASSWD_ERROR is reported
                ' as a wrong database. Every other OleDbException is reported as a fault in the
                ' database. Both messages start with pSystemName and end with the provider
                ' message.
                If ex.ErrorCode = INVALID_PASSWD_ERROR Then
                    'パスワードを間違ってたってこと！
                    Throw (New System.Exception(pSystemName & "のデータベースが正しくありません。" & ex.Message))
                Else
                    'この時、ファイルの破損の可能性が出てくる
                    Throw (New System.Exception(pSystemName & "のデータベースに異常が発見されました。" & ex.Message))
                End If
            Catch ex2 As Exception
                ' Any exception that is not an OleDbException is reported as a generic login
                ' failure.
                Throw (New System.Exception("データベースへのログインに失敗しました。" & ex2.Message))
            End Try

            ' Schema updates run only after the open succeeded, against the newly opened
            ' connection. A failure here closes the connection and is rethrown with the original
            ' message appended.
            Try
                ' pDbModifies may be Nothing, as when ForceConnectToLocalDB calls this, and is
                ' passed on as it is.
                dbItems.dbModifies.dbModifyLaunch.Execute(pConn, pDbModifies)
            Catch ex2 As Exception
                ' Only the new connection is disposed here. The caller's old connection was
                ' already disposed above, so on this path the caller holds no usable connection.
                pConn.Dispose()
                Throw New Exception("データベースの更新に失敗しました。" & ex2.Message)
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
        Public Overloads Shared Function setDbParameter(pCmd As OleDbCommand, pName As String, pValue As Object) As OleDbCommand
            ' Appends to the command's own collection and returns the same command, so calls can
            ' be chained.
            pCmd.Parameters.Add(New OleDbParameter(pName, pValue))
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
            ' A Nothing list is replaced by a new one, so callers start from Nothing and keep
            ' reassigning the return value. For example, params = setDbParameter(params, "a", 1)
            ' yields a one-item list.
            If pItems Is Nothing Then
                pItems = New ArrayList
            End If
            pItems.Add(New OleDbParameter(pName, pValue))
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
        Public Overloads Shared Function setDbParameter(pItems As System.Collections.Generic.List(Of OleDbParameter), pName As String, pValue As Object) As System.Collections.Generic.List(Of OleDbParameter)
            ' Same as the ArrayList overload, but typed for OleDbParameter lists.
            If pItems Is Nothing Then
                pItems = New System.Collections.Generic.List(Of OleDbParameter)
            End If
            pItems.Add(New OleDbParameter(pName, pValue))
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
        Public Overloads Shared Function getDataReader(pConn As OleDbConnection, pSQL As String, Optional pParameters As ArrayList = Nothing, Optional pTr As OleDbTransaction = Nothing) As OleDbDataReader
            ' Delegates to the base reader with -1 as the last argument and has no retry or
            ' reconnect of its own, so failures propagate to the caller.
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
        Public Shared Function getAllData(pDBitem As oleDbItem, pTableItem As oleTableItem, pSQL As String, Optional pParameters As ArrayList = Nothing) As ArrayList
            ' Reads every row in order, calling pTableItem.getItem once per row. The base
            ' oleTableItem returns Nothing, so without an override the list holds one Nothing per
            ' row. An empty result gives an empty list, never Nothing.
            Dim ret As ArrayList = New ArrayList

            Using dr As OleDbDataReader = getDataReader(pDBitem.Conn, pSQL, pParameters)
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
        Public Shared Function getData(pDBitem As oleDbItem, pTableItem As oleTableItem, pSQL As String, Optional pParameters As ArrayList = Nothing) As Object
            ' Only the first row is mapped; further rows are ignored. The reader is disposed by
            ' Using on both return paths. No rows gives Nothing, which callers cannot tell apart
            ' from getItem returning Nothing.
            Using dr As OleDbDataReader = getDataReader(pDBitem.Conn, pSQL, pParameters)
                If dr.Read() Then
                    Return pTableItem.getItem(pDBitem, dr)
                Else
                    Return Nothing
                End If
            End Using
        End Function


        ''' <summary>
        ''' トランザクションをロールバックする
        ''' </summary>
        ''' <param name="pTr"></param>
        ''' <remarks></remarks>
        Public Shared Sub rollbackTransaction(pTr As OleDbTransaction)
            ' Errors from Rollback are swallowed, so calling this inside a Catch block does not
            ' replace the exception being handled. A Nothing transaction is ignored.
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
        Public Overloads Shared Function ForceConnectToLocalDB(pConn As OleDbConnection, pCore As core) As Common.DbConnection
            ' The check is a string equality test of DataSource against the local path. If they
            ' match, the same connection is returned. Otherwise a second connection to the local
            ' file is opened with no schema modifications, and the original stays open.
            If pConn.DataSource = pCore.UtilItem.getMdbPath() Then
                Return pConn
            End If

            Return Connect(New OleDbConnection, pCore.UtilItem.getMdbPath(), pCore.UtilItem.MdbPassword, pCore.SystemInfo.SystemName, Nothing)
        End Function

        ''' <summary>
        ''' 強制接続したDBを切断する
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pCore"></param>
        ''' <remarks></remarks>
        Public Overloads Shared Sub DisconnectTemporaryConnection(pConn As OleDbConnection, pCore As core)
            ' Disconnects only when the connection's DataSource differs from the local path. A
            ' connection already pointing at the local file is left open.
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
        Public Shared Function getFieldNames(pConn As System.Data.OleDb.OleDbConnection, pTableName As String) As System.Collections.Generic.List(Of String)
            Dim tbl As DataTable = Nothing
            Dim i As Integer = 0
            Dim ret As System.Collections.Generic.List(Of String) = Nothing

            ' The list is built even when the table has no schema rows, giving an empty list
            ' rather than Nothing.
            ret = New System.Collections.Generic.List(Of String)

            '構造を取得
            tbl = pConn.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, pTableName, Nothing})

            ' The schema query above restricts by catalog, schema, table and column in that order.
            For i = 0 To tbl.Rows.Count - 1
                ' Names come in the order the provider returns schema rows; the code does not sort
                ' them.
                ret.Add(tbl.Rows(i).Item("COLUMN_NAME").ToString)
            Next

            Return ret
        End Function

        ''' <summary>
        ''' 指定したカラムが存在するかをチェックする
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pTableName"></param>
        ''' <param name="pColumnName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function isExistsColumn(pConn As OleDbConnection, pTableName As String, pColumnName As String) As Boolean
            Dim tbl As DataTable = Nothing
            Dim i As Integer = 0

            Try
                '構造を取得
                tbl = pConn.GetOleDbSchemaTable(Data.OleDb.OleDbSchemaGuid.Columns, _
                                                New Object() {Nothing, Nothing, pTableName, Nothing})

                For i = 0 To tbl.Rows.Count - 1
                    ' The name is compared with the = operator against each schema row's
                    ' COLUMN_NAME, and the loop stops at the first match. No match, including for
                    ' an unknown table, gives False.
                    If tbl.Rows(i).Item("COLUMN_NAME").ToString = pColumnName Then
                        Return True
                    End If
                Next

                Return False

            Catch ex As Exception
                Throw ex
            Finally
                tbl = Nothing
            End Try

        End Function

        ''' <summary>
        ''' インスタンス名を追加した接続文字列を取得する
        ''' </summary>
        ''' <param name="pConnectionString"></param>
        ''' <param name="pInstanceName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function getAppendInstanceName(pConnectionString As String, pInstanceName As String) As String
            ' The instance name is ignored and the string is returned unchanged, keeping the same
            ' call shape as the SQL Server version.
            Return pConnectionString
        End Function

    End Class

    ''' <summary>
    ''' テーブルアイテム（Ole Db 用）
    ''' </summary>
    ''' <remarks></remarks>
    Public Class oleTableItem
        Inherits tableItem

        ''' <summary>
        ''' 単一アイテムを取得する
        ''' </summary>
        ''' <param name="pDBitem"></param>
        ''' <param name="pDr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getItem(pDBitem As oleDbItem, pDr As OleDbDataReader) As Object

            ' The base mapping returns Nothing. Subclasses override this to turn the current
            ' reader row into the object collected by getAllData and getData.
            Return Nothing

        End Function

    End Class

    ''' <summary>
    ''' Copies the eight theme values into the base class fields. The base constructor called is the
    ''' parameterless one.
    ''' </summary>
    Public Class themeItem
        Inherits dbItems.themeItem

        Public Sub New(pAppCode As Integer, _
                pName As String, _
                pBack As Integer, _
                pForeLabel As Integer, _
                pForeButton As Integer, _
                pBorderButton As Integer, _
                pGridSize As Integer, _
                pIsShowGrid As Boolean)

            vAppCode = pAppCode
            vName = pName
            vBack = pBack
            vForeLabel = pForeLabel
            vForeButton = pForeButton
            vBorderButton = pBorderButton
            vGridSize = pGridSize
            vIsShowGrid = pIsShowGrid

        End Sub

    End Class

End Namespace
