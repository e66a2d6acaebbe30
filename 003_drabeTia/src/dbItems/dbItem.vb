' Provides one shared data-access layer over three ADO.NET providers: SQL Server Compact, SQL
' Server and OLE DB (Access). Most shared methods work out the provider from a DB_TYPE value or
' from the runtime type of the connection or command. They then either forward to the provider
' helpers sqlCeItem, sqlDbItem and oleDbItem, or use the DbConnection, DbCommand and DbDataReader
' base classes directly. Query helpers build a command, attach an ArrayList of parameters, run it
' and detach the parameters again. The ForReTry variants catch a failure, call reConnectDB and
' call themselves again. Reconnection reads the shared credential fields, so those fields must be
' filled before any retry can succeed.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.Common
Imports System.String
Imports System.Text
Imports drabeTia.dbItems.sqlce
Imports drabeTia.dbItems.sql
Imports drabeTia.dbItems.ole


Namespace dbItems

    ''' <summary>
    ''' Instances only hold per-screen context (schema change items, form utility, theme,
    ''' connection); nearly all behaviour lives in Shared members that take the connection, command
    ''' or reader explicitly.
    ''' </summary>
    Public Class dbItem

        '-----------------------
        ' 定数定義
        '-----------------------
        'データベースの種類。※添字には使えないので注意
        Public Enum DB_TYPE
            ''' <summary>
            ''' Returned by getDBtype for any connection that is not one of the three known provider
            ''' types, and makes every Select Case dispatcher fall into its Case Else branch.
            ''' </summary>
            UnDefined = - 1

            SQLCE = 0

            SQLSV = 1

            ACCESS = 2

        End Enum
        'OLEDBタイプ
        Public Enum OLEDB_TYPE
            Jet = 0
            Ace = 1
        End Enum
        'OLEDBバージョン
        Public Enum OLEDB_VER
            ''' <summary>
            ''' The numeric values are the provider version numbers themselves, not list positions,
            ''' so they can be written straight into a provider name.
            ''' </summary>
            Ver4 = 4
            Ver12 = 12
        End Enum

        'あいまい検索のワイルドカード
        Public Const QUERY_WILD_CARD As String = "%"

        'mdb接続文字列用語句
        Public Const MDB_REPLACE_PATH As String = "***DB_PATH***"
        ''' <summary>
        ''' getMDBconnectionPhrase replaces these placeholder tokens; the password token is replaced
        ''' before the path token.
        ''' </summary>
        Public Const MDB_REPLACE_PASS As String = "***DB_PASS***"
        Public Const MDB_REPLACE_ID As String = "***DB_ID***"
        ''' <summary>
        ''' Placeholder token of the same form as the MDB tokens above, for a database name.
        ''' </summary>
        Public Const DB_NAME As String = "***DB_NAME***"
        '拡張子（バックアップ時に使用）
        Public Const BACKUP_EXT As String = ""
        'mdb読込時接続文字列削除用
        Public Const MDB_CONNECT_PREFIX As String = ""
        ''' <summary>
        ''' OLEDB_TYPE_TAG and OLEDB_VER_TAG are placeholder tags of a different bracket style from
        ''' the MDB tokens; OLEDB_TYPE_JET and OLEDB_TYPE_ACE are the OLE DB provider name prefixes
        ''' that go with the OLEDB_TYPE enum.
        ''' </summary>
        Public Const OLEDB_TYPE_TAG As String = "<*OLEDB_TYPE*>"
        Public Const OLEDB_TYPE_JET = "Microsoft.Jet.OLEDB"
        Public Const OLEDB_TYPE_ACE = "Microsoft.ACE.OLEDB"
        Public Const OLEDB_VER_TAG As String = "<*OLEDB_VER*>"
        '上記は暫定処置

        'エラー種別（上記以外の可能性は一旦無視する）
        Protected Const INVALID_PASSWD_ERROR As Integer = 0

        'Sqlserver用最小日付（2014/9/15）
        Protected Const SQLSV_MIN_DATE As String = "1753/01/01"

        '----------------------
        ' メンバー変数定義
        '----------------------
        Protected vDBModifyItems As List(Of dbModifies.dbModifyBase) 'DB構成変更情報
        ''' <summary>
        ''' vFrmUtil and vTheme are set only by the constructor and exposed through read-only
        ''' properties.
        ''' </summary>
        Protected vFrmUtil As frmUtil
        Protected vTheme As themeItem
        ''' <summary>
        ''' Unlike the other instance fields, the connection can be replaced later through the Conn
        ''' property.
        ''' </summary>
        Protected vConn As DbConnection '使用データベースコネクション

        '再接続用接続情報
        Public Shared vPassword As String
        ''' <summary>
        ''' vPassword, vUserName, vDBname and vDataSource are read by reConnectDB for every
        ''' reconnection attempt. vDataSource is also rewritten there from the connection being
        ''' repaired.
        ''' </summary>
        Public Shared vUserName As String
        Public Shared vDBname As String
        Public Shared vDataSource As String

        '再接続・タイムアウト設定
        Private Shared CONNECT_RETRY_COUNT As Integer = 5
        ''' <summary>
        ''' SLEEP_TIME is the Thread.Sleep delay in milliseconds before each reconnect attempt;
        ''' CONNECT_RETRY_COUNT caps the attempts. Both are used only when a caller passes -1.
        ''' </summary>
        Private Shared SLEEP_TIME As Integer = 200
        ''' <summary>
        ''' Connect timeout handed to sqlDbItem.Connect by reConnectDB when the caller passes -1.
        ''' </summary>
        Private Shared CONNECTION_TIME_OUT As Integer = 2
        ''' <summary>
        ''' Seconds applied as CommandTimeout by executeSQLForReTry and getDataReaderForReTry when
        ''' they receive -1. The plain query methods leave the provider default in place for -1.
        ''' </summary>
        Public Shared COMMAND_TIME_OUT As Integer = 5

        '----------------------
        ' プロパティ定義
        '----------------------
        'ローカル変数を参照
        Public ReadOnly Property DBModifyItems() As List(Of dbModifies.dbModifyBase)
            Get
                Return vDBModifyItems
            End Get
        End Property

        Public ReadOnly Property FrmUtil() As frmUtil
            Get
                Return vFrmUtil
            End Get
        End Property

        Public ReadOnly Property Theme() As themeItem
            Get
                Return vTheme
            End Get
        End Property

        ''' <summary>
        ''' The getter returns by assigning to the property name, which in Visual Basic sets the
        ''' return value.
        ''' </summary>
        Public Property Conn() As DbConnection
            Get
                Conn = vConn
            End Get
            Set(ByVal pConn As DbConnection)
                vConn = pConn
            End Set
        End Property



        '--------------------------------------------------------------------------
        ' 機能      :コンストラクタ
        ' 返り値    :なし
        ' 機能説明  :
        ' 備考      :
        '--------------------------------------------------------------------------
        Public Sub New(ByVal pDBModifyItems As List(Of dbModifies.dbModifyBase), _
                        ByVal pFrmUtil As frmUtil, ByVal pTheme As themeItem)

            ' Stores the three arguments as given without checking for Nothing; a null argument
            ' only surfaces when a caller uses the property.
            vDBModifyItems = pDBModifyItems
            vFrmUtil = pFrmUtil
            vTheme = pTheme

        End Sub



        '------------------------------------------------------------------------------
        ' 　機能   : MDB用接続文字列を取得
        ' 　返り値 :
        ' 　機能説明 :接続文字列のパスワード・パスを置換
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getMDBconnectionPhrase(ByVal pPath As String _
                                            , ByVal pPassword As String) As String

            Dim iStr As String = ""

            ' The password token is replaced first and the path second. A path containing the
            ' password token is therefore left untouched, while a password containing the path
            ' token would itself be replaced by the path.
            getMDBconnectionPhrase = _
            iStr.Replace(MDB_REPLACE_PASS, pPassword). _
                    Replace(MDB_REPLACE_PATH, pPath)

        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : 接続処理 ※モード判別をここで行う
        ' 　返り値 :
        ' 　機能説明 :
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function Connect(ByVal pConn As DbConnection _
                                     , ByVal pPath As String _
                                     , ByVal pPass As String _
                                     , ByVal pSystemName As String _
                                     , Optional ByVal pDbModifies As ArrayList = Nothing _
                                     , Optional ByVal pOleDbType As OLEDB_TYPE = OLEDB_TYPE.Jet _
                                     , Optional ByVal pOleDbVer As OLEDB_VER = OLEDB_VER.Ver4 _
                                     ) As DbConnection


            ' The only check made here is that the file at pPath exists; a missing file raises an
            ' exception carrying the path.
            If File.Exists(pPath) = False Then _
                Throw New Exception(String.Format("データベースファイル[{0}]がありません。", pPath))

            ' The connection object passed in is handed back as received.
            Return pConn

        End Function
        ''' <summary>
        ''' Closes and disposes a connection. Because Exit Sub inside Try still runs Finally, a
        ''' connection that is already Closed skips Close but is still disposed in the Finally
        ''' block.
        ''' </summary>
        Public Shared Sub Disconnect(ByVal pConn As DbConnection)
            Try
                ' With no connection, Finally finds pConn Nothing as well, so nothing happens.
                If pConn Is Nothing Then Exit Sub
                If pConn.State = ConnectionState.Closed Then Exit Sub

                ' On success pConn is set to Nothing locally, so the Finally block does nothing
                ' further. If Close or Dispose throws, pConn is still set and Finally closes it if
                ' needed and disposes it before the exception leaves.
                pConn.Close()
                pConn.Dispose()
                pConn = Nothing

            Catch ex As Exception
                Throw ex
            Finally
                If pConn Is Nothing = False Then
                    If pConn.State <> ConnectionState.Closed Then pConn.Close()
                    pConn.Dispose()
                    pConn = Nothing
                End If
            End Try
        End Sub

        '------------------------------------------------------------------------------
        ' 　機能   : パラメータ生成
        ' 　返り値 :
        ' 　機能説明 : パラメータをコンバートして返す
        '  ACCESSについては公開を中止し、最上位の定義を見るようにする
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function setDbParameter(ByVal pDBType As DB_TYPE _
                                                , ByVal pItems As ArrayList _
                                                , ByVal pName As String _
                                                , ByVal pValue As Object _
                                                , Optional ByVal pIsInitializeParameter As Boolean = False _
                                                ) As ArrayList

            ' With the initialise flag the caller's ArrayList is not cleared. A new list replaces
            ' it only inside this call, so the caller must use the returned list.
            If pIsInitializeParameter = True Then pItems = Nothing
            If pItems Is Nothing Then pItems = New ArrayList

            ' Each helper receives the list and returns the list to use. For UnDefined the list
            ' comes back without the parameter, either unchanged or as a new empty list.
            Select Case pDBType
                Case dbItem.DB_TYPE.SQLCE
                    Return sqlCeItem.setDbParameter(pItems, pName, pValue)
                Case dbItem.DB_TYPE.SQLSV
                    Return sqlDbItem.setDbParameter(pItems, pName, pValue)
                Case dbItem.DB_TYPE.ACCESS
                    Return oleDbItem.setDbParameter(pItems, pName, pValue)
                Case Else
                    Return pItems
            End Select

        End Function
        ''' <summary>
        ''' Same behaviour as the DB_TYPE overload, but the provider is taken from the runtime type
        ''' of pConn through getDBtype, so a Nothing connection gives UnDefined and no parameter is
        ''' added.
        ''' </summary>
        Public Shared Function setDbParameter(ByVal pConn As DbConnection _
                                                , ByVal pItems As ArrayList _
                                                , ByVal pName As String _
                                                , ByVal pValue As Object _
                                                , Optional ByVal pIsInitializeParameter As Boolean = False _
                                                ) As ArrayList
            Dim iDBType As DB_TYPE = getDBtype(pConn)

            If pIsInitializeParameter = True Then pItems = Nothing
            If pItems Is Nothing Then pItems = New ArrayList

            Select Case iDBType
                Case dbItem.DB_TYPE.SQLCE
                    Return sqlCeItem.setDbParameter(pItems, pName, pValue)
                Case dbItem.DB_TYPE.SQLSV
                    Return sqlDbItem.setDbParameter(pItems, pName, pValue)
                Case dbItem.DB_TYPE.ACCESS
                    Return oleDbItem.setDbParameter(pItems, pName, pValue)
                Case Else
                    Return pItems
            End Select

        End Function
        ''' <summary>
        ''' Typed-list overloads for SQL Server, SQL CE and OLE DB. Unlike the ArrayList overloads,
        ''' the initialise flag clears the caller's own list in place, so any other reference to
        ''' that list also sees it emptied.
        ''' </summary>
        Public Shared Function setDbParameter( _
                                    ByVal pItems As List(Of SqlClient.SqlParameter) _
                                    , ByVal pName As String _
                                    , ByVal pValue As Object _
                                    , Optional ByVal pIsInitializeParameter As Boolean = False _
                                    ) As List(Of SqlClient.SqlParameter)
            ' A Nothing list is replaced by a new one, and the initialise flag then has no effect
            ' because the new list is already empty.
            If pItems Is Nothing Then
                pItems = New List(Of SqlClient.SqlParameter)
            ElseIf pIsInitializeParameter = True Then
                pItems.Clear()
            End If
            Return sqlDbItem.setDbParameter(pItems, pName, pValue)
        End Function
        Public Shared Function setDbParameter( _
                                    ByVal pItems As List(Of SqlServerCe.SqlCeParameter) _
                                    , ByVal pName As String _
                                    , ByVal pValue As Object _
                                    , Optional ByVal pIsInitializeParameter As Boolean = False _
                                    ) As List(Of SqlServerCe.SqlCeParameter)
            If pItems Is Nothing Then
                pItems = New List(Of SqlServerCe.SqlCeParameter)
            ElseIf pIsInitializeParameter = True Then
                pItems.Clear()
            End If
            Return sqlCeItem.setDbParameter(pItems, pName, pValue)
        End Function
        Public Shared Function setDbParameter( _
                                    ByVal pItems As List(Of OleDb.OleDbParameter) _
                                    , ByVal pName As String _
                                    , ByVal pValue As Object _
                                    , Optional ByVal pIsInitializeParameter As Boolean = False _
                                    ) As List(Of OleDb.OleDbParameter)
            If pItems Is Nothing Then
                pItems = New List(Of OleDb.OleDbParameter)
            ElseIf pIsInitializeParameter = True Then
                pItems.Clear()
            End If
            Return oleDbItem.setDbParameter(pItems, pName, pValue)
        End Function
        ''' <summary>
        ''' Adds a parameter of the command's own provider type directly to pCmd.Parameters. A
        ''' command of any other type is returned without a parameter added.
        ''' </summary>
        Public Shared Function setDbParameter(ByVal pCmd As DbCommand, ByVal pName As String, ByVal pValue As Object) As DbCommand

            If TypeOf pCmd Is OleDb.OleDbCommand Then
                pCmd.Parameters.Add(New OleDb.OleDbParameter(pName, pValue))
            ElseIf TypeOf pCmd Is SqlClient.SqlCommand Then
                pCmd.Parameters.Add(New SqlClient.SqlParameter(pName, pValue))
            ElseIf TypeOf pCmd Is SqlServerCe.SqlCeCommand Then
                pCmd.Parameters.Add(New SqlServerCe.SqlCeParameter(pName, pValue))
            End If

            Return pCmd

        End Function


        ''' <summary>
        ''' Builds a provider-matched parameter but does not add it to pCmd; the caller must attach
        ''' it. Returns Nothing for an unrecognised command type, so the result must be checked
        ''' before it is added.
        ''' </summary>
        Public Shared Function addDbParameter(ByVal pCmd As DbCommand, ByVal pName As String, ByVal pValue As Object) As DbParameter
            If TypeOf pCmd Is OleDb.OleDbCommand Then
                Return New OleDb.OleDbParameter(pName, pValue)
            ElseIf TypeOf pCmd Is SqlClient.SqlCommand Then
                Return New SqlClient.SqlParameter(pName, pValue)
            ElseIf TypeOf pCmd Is SqlServerCe.SqlCeCommand Then
                Return New SqlServerCe.SqlCeParameter(pName, pValue)
            Else
                Return Nothing
            End If
        End Function

        '------------------------------------------------------------------------------
        ' 　機能   : フィールド情報の取得
        ' 　返り値 :
        ' 　機能説明 : getStringField
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getStringField(ByVal pDr As DbDataReader _
                                            , ByVal pName As String _
                                            , ByVal pIsIgnoreNull As Boolean _
                                            , Optional ByVal pDefaultValue As String = "" _
                                            ) As String

            ' All field readers share one pattern. The column is looked up by name, and DBNull
            ' gives pDefaultValue only when pIsIgnoreNull is True. Any failure, including the
            ' disallowed-null error raised here, a missing column or a type mismatch, is rethrown
            ' as a new Exception whose message is the method name plus the original message.
            Try
                If IsDBNull(pDr(pName)) = True Then
                    If pIsIgnoreNull = True Then Return pDefaultValue
                    Throw New Exception(String.Format( _
                        "フィールド[{0}]に許容できないNull項目がありました。", pName))
                Else
                    ' GetString needs the column to hold a string already; a numeric column fails
                    ' here and is reported through the wrapper exception.
                    Return pDr.GetString(pDr.GetOrdinal(pName))
                End If
            Catch ex As Exception
                Throw New Exception("getStringFieldにてエラーが発生しました。" & ex.Message)
            End Try

        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : フィールド情報の取得
        ' 　返り値 :
        ' 　機能説明 : getIntField
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getIntField(ByVal pDr As DbDataReader _
                                            , ByVal pName As String _
                                            , ByVal pIsIgnoreNull As Boolean _
                                            , Optional ByVal pDefaultValue As Integer = 0 _
                                            ) As Integer

            Try
                If IsDBNull(pDr(pName)) = True Then
                    If pIsIgnoreNull = True Then Return pDefaultValue
                    Throw New Exception(String.Format( _
                        "フィールド[{0}]に許容できないNull項目がありました。", pName))
                Else
                    ' GetInt32 expects a 32-bit integer column; other numeric types are not
                    ' converted here and surface through the wrapper exception instead.
                    Return pDr.GetInt32(pDr.GetOrdinal(pName))
                End If
            Catch ex As Exception
                Throw New Exception("getIntFieldにてエラーが発生しました。" & ex.Message)
            End Try

        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : フィールド情報の取得
        ' 　返り値 :
        ' 　機能説明 : getLongField
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getLongField(ByVal pDr As DbDataReader _
                                            , ByVal pName As String _
                                            , ByVal pIsIgnoreNull As Boolean _
                                            , Optional ByVal pDefaultValue As Long = 0 _
                                            ) As Long

            Try
                If IsDBNull(pDr(pName)) = True Then
                    If pIsIgnoreNull = True Then Return pDefaultValue
                    Throw New Exception(String.Format( _
                        "フィールド[{0}]に許容できないNull項目がありました。", pName))
                Else
                    ' Unlike getIntField, this reads the raw value and converts it with CType. An
                    ' Integer column value of 42 therefore comes back as the Long 42 instead of
                    ' failing.
                    Return CType(pDr.GetValue(pDr.GetOrdinal(pName)), Long)
                End If
            Catch ex As Exception
                Throw New Exception("getLongFieldにてエラーが発生しました。" & ex.Message)
            End Try

        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : フィールド情報の取得
        ' 　返り値 :
        ' 　機能説明 : getBoolField
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getBoolField(ByVal pDr As DbDataReader _
                                            , ByVal pName As String _
                                            , ByVal pIsIgnoreNull As Boolean _
                                            , Optional ByVal pDefaultValue As Boolean = False _
                                            ) As Boolean
            Try
                If IsDBNull(pDr(pName)) = True Then
                    If pIsIgnoreNull = True Then Return pDefaultValue
                    Throw New Exception(String.Format( _
                        "フィールド[{0}]に許容できないNull項目がありました。", pName))
                Else
                    ' GetBoolean reads the column as a Boolean with no CType conversion, unlike
                    ' the Long, date and floating-point readers.
                    Return pDr.GetBoolean(pDr.GetOrdinal(pName))
                End If
            Catch ex As Exception
                Throw New Exception("getBoolFieldにてエラーが発生しました。" & ex.Message)
            End Try
        End Function

        '------------------------------------------------------------------------------
        ' 　機能   : フィールド情報の取得
        ' 　返り値 :
        ' 　機能説明 : getDateTimeField
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getDateTimeField(ByVal pDr As DbDataReader _
                                               , ByVal pName As String _
                                               , ByVal pIsIgnoreNull As Boolean _
                                               , Optional ByVal pDefaultValue As DateTime = Nothing _
                                               ) As DateTime
            Try
                If IsDBNull(pDr(pName)) = True Then
                    If pIsIgnoreNull = True Then Return pDefaultValue
                    Throw New Exception(String.Format( _
                        "フィールド[{0}]に許容できないNull項目がありました。", pName))
                Else
                    ' The default parameter Nothing for a DateTime is DateTime.MinValue
                    ' (0001-01-01 00:00). A null read with pIsIgnoreNull set and no default
                    ' therefore returns that value.
                    Return CType(pDr.GetValue(pDr.GetOrdinal(pName)), DateTime)
                End If
            Catch ex As Exception
                Throw New Exception("getDateTimeFieldにてエラーが発生しました。" & ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Same behaviour as getDateTimeField, including keeping the time part; nothing here
        ''' truncates the value to a date.
        ''' </summary>
        Public Shared Function getDateField(ByVal pDr As DbDataReader _
                                               , ByVal pName As String _
                                               , ByVal pIsIgnoreNull As Boolean _
                                               , Optional ByVal pDefaultValue As DateTime = Nothing _
                                               ) As DateTime
            Try
                If IsDBNull(pDr(pName)) = True Then
                    If pIsIgnoreNull = True Then Return pDefaultValue
                    Throw New Exception(String.Format( _
                        "フィールド[{0}]に許容できないNull項目がありました。", pName))
                Else
                    Return CType(pDr.GetValue(pDr.GetOrdinal(pName)), DateTime)
                End If
            Catch ex As Exception
                Throw New Exception("getDateFieldにてエラーが発生しました。" & ex.Message)
            End Try
        End Function

        '------------------------------------------------------------------------------
        ' 　機能   : フィールド情報の取得
        ' 　返り値 :
        ' 　機能説明 : getSingleField
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getSingleField(ByVal pDr As DbDataReader _
                                               , ByVal pName As String _
                                               , ByVal pIsIgnoreNull As Boolean _
                                               , Optional ByVal pDefaultValue As Single = 0 _
                                               ) As Single
            Try
                If IsDBNull(pDr(pName)) = True Then
                    If pIsIgnoreNull = True Then Return pDefaultValue
                    Throw New Exception(String.Format( _
                        "フィールド[{0}]に許容できないNull項目がありました。", pName))
                Else
                    ' CType converts whatever numeric type the provider returns, so a Double
                    ' column value is narrowed to Single precision.
                    Return CType(pDr.GetValue(pDr.GetOrdinal(pName)), Single)
                End If
            Catch ex As Exception
                Throw New Exception("getSingleFieldにてエラーが発生しました。" & ex.Message)
            End Try
        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : フィールド情報の取得
        ' 　返り値 :
        ' 　機能説明 : getDoubleField
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getDoubleField(ByVal pDr As DbDataReader _
                                               , ByVal pName As String _
                                               , ByVal pIsIgnoreNull As Boolean _
                                               , Optional ByVal pDefaultValue As Double = 0 _
                                               ) As Double
            Try
                If IsDBNull(pDr(pName)) = True Then
                    If pIsIgnoreNull = True Then Return pDefaultValue
                    Throw New Exception(String.Format( _
                        "フィールド[{0}]に許容できないNull項目がありました。", pName))
                Else
                    ' CType widens Single, Integer or Decimal column values to Double.
                    Return CType(pDr.GetValue(pDr.GetOrdinal(pName)), Double)
                End If
            Catch ex As Exception
                Throw New Exception("getDoubleFieldにてエラーが発生しました。" & ex.Message)
            End Try
        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : フィールド情報の取得
        ' 　返り値 :
        ' 　機能説明 : getObjectField
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getObjectField(ByVal pDr As DbDataReader _
                                               , ByVal pName As String _
                                               , ByVal pIsIgnoreNull As Boolean _
                                               , Optional ByVal pDefaultValue As Object = Nothing _
                                               ) As Object

            Try
                If IsDBNull(pDr(pName)) = True Then
                    If pIsIgnoreNull = True Then Return pDefaultValue
                    Throw New Exception(String.Format( _
                        "フィールド[{0}]に許容できないNull項目がありました。", pName))
                Else
                    ' Returns the provider's boxed value unconverted, so the caller must know the
                    ' runtime type to expect.
                    Return pDr.GetValue(pDr.GetOrdinal(pName))
                End If
            Catch ex As Exception
                Throw New Exception("getObjectFieldにてエラーが発生しました。" & ex.Message)
            End Try
        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : DB関連オブジェクトの後処理
        ' 　返り値 :
        ' 　機能説明 : トランザクション・リーダー・コマンドを破棄する
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Sub DestroyDB(Optional ByVal pDr As DbDataReader = Nothing _
                                , Optional ByVal pCmd As DbCommand = Nothing _
                                , Optional ByVal pTr As DbTransaction = Nothing _
                                )
            ' Cleanup order is transaction, then reader, then command. Every exception is
            ' swallowed, so a failure on one object also skips the remaining objects.
            Try
                ' The transaction is only disposed, not committed or rolled back here, so a caller
                ' who wants the work kept must commit before calling.
                If pTr Is Nothing = False Then
                    pTr.Dispose()
                    pTr = Nothing
                End If

                ' An open reader is closed but not disposed; a reader that is already closed is
                ' left alone.
                If pDr Is Nothing = False Then
                    If pDr.IsClosed = False Then
                        pDr.Close()
                    End If
                    pDr = Nothing
                End If

                If pCmd Is Nothing = False Then

                    pCmd.Dispose()
                    pCmd = Nothing

                End If

            Catch ex As Exception
                '処理なし
            End Try
        End Sub
        ''' <summary>
        ''' Shortcut for code that used a command and possibly a transaction but no reader.
        ''' </summary>
        Public Shared Sub DestroyDB(ByVal pCmd As DbCommand _
                                    , Optional ByVal pTr As DbTransaction = Nothing _
                                    )
            Try
                DestroyDB(Nothing, pCmd, pTr)
            Catch ex As Exception
                '処理なし
            End Try
        End Sub
        ''' <summary>
        ''' Disposes only the transaction and ignores any error from Dispose.
        ''' </summary>
        Public Shared Sub DestroyTransaction(ByVal pTr As DbTransaction)
            Try
                If pTr Is Nothing = False Then
                    pTr.Dispose()
                    pTr = Nothing
                End If

            Catch ex As Exception
                '処理なし
            End Try
        End Sub
        '------------------------------------------------------------------------------
        ' 　機能   : レコード数の取得
        ' 　返り値 :
        ' 　機能説明 :
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getRecordCount(ByVal pConn As DbConnection _
                                            , ByVal pFrom As String _
                                            , Optional ByVal pWhere As String = "" _
                                            , Optional ByVal pExtend As String = "" _
                                            , Optional ByVal pParameters As ArrayList = Nothing _
                                            , Optional ByVal pTr As DbTransaction = Nothing _
                                            , Optional ByVal pCommandTimeOut As Integer = -1 _
                                            ) As Integer


            Dim iStrBuf As StringBuilder = Nothing

            ' The Using block disposes the command on every exit path, including the early Return
            ' from inside the reader loop.
            Using iCmd = pConn.CreateCommand
                Try
                    ' The transaction must be attached whenever the connection has one in
                    ' progress. Providers such as SqlClient refuse to execute a command on a
                    ' connection with a pending transaction unless Transaction is set.
                    If pTr Is Nothing = False Then
                        iCmd.Transaction = pTr
                    End If

                    '文字列生成
                    iStrBuf = New StringBuilder()
                    ' The SQL is built by plain concatenation. For example, pFrom "T", pWhere "a =
                    ' @a" and pExtend "GROUP BY b" give "SELECT COUNT(*) AS cnt FROM T WHERE a =
                    ' @a GROUP BY b". Values therefore belong in pParameters, since pFrom, pWhere
                    ' and pExtend go into the text verbatim.
                    iStrBuf.Append("SELECT COUNT(*) AS cnt FROM ")
                    iStrBuf.Append(pFrom)

                    '条件が指定されている場合
                    If pWhere <> String.Empty Then
                        iStrBuf.Append(" WHERE ")
                        iStrBuf.Append(pWhere)
                    End If
                    '拡張項目追加
                    If pExtend <> String.Empty Then
                        iStrBuf.Append(" ")
                        iStrBuf.Append(pExtend)
                    End If

                    'SQL文をコマンドにセット
                    iCmd.CommandText = iStrBuf.ToString

                    ' Each ArrayList element must be a DbParameter of the connection's provider
                    ' type; the For Each casts each element as it goes.
                    Dim iParam As DbParameter
                    If pParameters Is Nothing = False Then
                        For Each iParam In pParameters
                            iCmd.Parameters.Add(iParam)
                        Next
                    End If
                    ' A negative timeout, the default -1, keeps the provider's own CommandTimeout;
                    ' zero or more is applied as given.
                    If 0 <= pCommandTimeOut Then
                        iCmd.CommandTimeout = pCommandTimeOut
                    End If

                    '情報を取得
                    Using iDr = iCmd.ExecuteReader
                        ' With a grouping pExtend, COUNT(*) can yield several rows, and only the
                        ' first row's count is returned. An empty result gives 0, and a null cnt
                        ' also becomes 0 through getIntField.
                        If iDr.Read Then
                            '一致するレコードが存在した場合、レコード数を取得
                            Return getIntField(iDr, "cnt", True, 0)
                        Else
                            Return 0
                        End If
                    End Using

                Finally
                    ' Detaching the parameters lets the same DbParameter objects be added to
                    ' another command later. A parameter still owned by this command's collection
                    ' can be rejected when added elsewhere.
                    iCmd.Parameters.Clear()
                End Try
            End Using

        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : 存在確認（レコード数の取得）
        ' 　返り値 :
        ' 　機能説明 :
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getIsExists(ByVal pConn As DbConnection _
                                            , ByVal pFrom As String _
                                            , Optional ByVal pWhere As String = "" _
                                            , Optional ByVal pExtend As String = "" _
                                            , Optional ByVal pParameters As ArrayList = Nothing _
                                            , Optional ByVal pTr As DbTransaction = Nothing _
                                            ) As Boolean
            ' Builds its SQL the same way as getRecordCount, but reads at most one row and has no
            ' timeout parameter, so the provider's default CommandTimeout applies.
            Dim iStrBuf As StringBuilder = Nothing

            Using iCmd = pConn.CreateCommand
                If pTr Is Nothing = False Then
                    iCmd.Transaction = pTr
                End If

                '文字列生成
                iStrBuf = New StringBuilder()
                ' TOP 1 is understood by SQL Server, SQL Server Compact and Access. Any row at all
                ' makes the result True, without counting all matches.
                iStrBuf.Append("SELECT TOP 1 * FROM ")
                iStrBuf.Append(pFrom)

                '条件が指定されている場合
                If pWhere <> String.Empty Then
                    iStrBuf.Append(" WHERE ")
                    iStrBuf.Append(pWhere)
                End If
                '拡張項目追加
                If pExtend <> String.Empty Then
                    iStrBuf.Append(" ")
                    iStrBuf.Append(pExtend)
                End If

                'SQL文をコマンドにセット
                iCmd.CommandText = iStrBuf.ToString

                Dim iParam As DbParameter
                If pParameters Is Nothing = False Then
                    For Each iParam In pParameters
                        iCmd.Parameters.Add(iParam)
                    Next
                End If


                '情報を取得
                Try
                    ' Only the first Read matters, so the reader is closed straight after deciding
                    ' the result.
                    Using iDr = iCmd.ExecuteReader
                        If iDr.Read Then
                            '一致するレコードが存在した場合、Trueを返す
                            Return True
                        Else
                            Return False
                        End If
                    End Using
                Finally
                    ' Parameters are detached so the same list can be reused, as in getRecordCount.
                    iCmd.Parameters.Clear()
                End Try

            End Using

        End Function

        '------------------------------------------------------------------------------
        ' 　機能   : SQL実行
        ' 　返り値 :
        ' 　機能説明 :
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Sub executeSQL(ByVal pConn As DbConnection _
                                     , ByVal pSQL As String _
                                     , Optional ByVal pParameters As ArrayList = Nothing _
                                     , Optional ByVal pTr As DbTransaction = Nothing _
                                     , Optional ByVal pCommandTimeOut As Integer = -1 _
                                     )
            ' Runs one non-query statement. The transaction, parameter and timeout handling match
            ' getRecordCount, and any exception from ExecuteNonQuery reaches the caller unchanged
            ' after the parameters are detached.
            Using iCmd = pConn.CreateCommand
                If pTr Is Nothing = False Then
                    iCmd.Transaction = pTr
                End If

                'SQL文をコマンドにセット
                iCmd.CommandText = pSQL

                Dim iParam As DbParameter
                If pParameters Is Nothing = False Then
                    For Each iParam In pParameters
                        iCmd.Parameters.Add(iParam)
                    Next
                End If
                ' -1 keeps the provider default; executeSQLForReTry passes COMMAND_TIME_OUT
                ' instead.
                If 0 <= pCommandTimeOut Then
                    iCmd.CommandTimeout = pCommandTimeOut
                End If

                'SQLの実行
                Try
                    iCmd.ExecuteNonQuery()
                Finally
                    ' Parameters are detached so that a re-run, or the caller, can add them again.
                    iCmd.Parameters.Clear()
                End Try

            End Using

        End Sub
        ''' <summary>
        ''' pConn and pTr are ByRef because a reconnect may hand back a new connection object and a
        ''' new transaction that the caller must continue with. pSleepTime, pTimeOutSecConnect and
        ''' pRetryConnectTimes are passed on to reConnectDB.
        ''' </summary>
        Public Shared Sub executeSQLForReTry(ByRef pConn As DbConnection _
                                            , ByVal pSQL As String _
                                            , Optional ByVal pParameters As ArrayList = Nothing _
                                            , Optional ByRef pTr As DbTransaction = Nothing _
                                            , Optional ByVal pSleepTime As Integer = -1 _
                                            , Optional ByVal pTimeOutSecConnect As Integer = -1 _
                                            , Optional ByVal pRetryConnectTimes As Integer = -1 _
                                            , Optional ByVal pCommandTimeOut As Integer = -1)
            Try
                ' The resolved timeout is also passed into the recursive call, so every retry uses
                ' the same value.
                If pCommandTimeOut = -1 Then pCommandTimeOut = dbItem.COMMAND_TIME_OUT
                executeSQL(pConn, pSQL, pParameters, pTr, pCommandTimeOut)

            Catch ex As Exception
                ' A failure while the connection is still open is treated as a statement error,
                ' not a lost connection, and is rethrown without any reconnect.
                If pConn.State = ConnectionState.Open Then
                    Throw ex
                Else
                    ' reConnectDB itself makes up to pRetryConnectTimes attempts; only when it
                    ' reports success is the statement run again.
                    If reConnectDB(pConn, pSleepTime, pTimeOutSecConnect, pRetryConnectTimes) = True Then
                        'トランザクション中の場合、トランザクションを開始し直す。
                        If pTr Is Nothing = False Then
                            ' The earlier transaction belonged to the dropped connection. The new
                            ' one starts empty, so statements run in the old transaction before
                            ' the drop are not part of it, and the caller receives the new
                            ' transaction through the ByRef argument.
                            pTr = pConn.BeginTransaction
                        End If

                        ' The retry is a recursive call. If the statement fails again with the
                        ' connection closed, another round of reconnection follows.
                        executeSQLForReTry(pConn, pSQL, pParameters, pTr, pSleepTime, pTimeOutSecConnect, pRetryConnectTimes, pCommandTimeOut)
                    Else
                        Throw ex
                    End If
                End If
            End Try
        End Sub

        '------------------------------------------------------------------------------
        ' 　機能   : DataReaderの取得
        ' 　返り値 :
        ' 　機能説明 :
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getDataReader(ByVal pConn As DbConnection _
                                      , ByVal pSQL As String _
                                      , Optional ByVal pParameters As ArrayList = Nothing _
                                      , Optional ByVal pTr As DbTransaction = Nothing _
                                      , Optional ByVal pCommandTimeOut As Integer = -1) As DbDataReader
            ' The command is disposed when the method returns, while the returned reader stays
            ' open. The caller owns the reader and must close it, for example with DestroyDB.
            Using iCmd = pConn.CreateCommand
                Try
                    If pTr Is Nothing = False Then
                        iCmd.Transaction = pTr
                    End If

                    'SQL文をコマンドにセット
                    iCmd.CommandText = pSQL

                    Dim iParam As DbParameter
                    If pParameters Is Nothing = False Then
                        For Each iParam In pParameters
                            iCmd.Parameters.Add(iParam)
                        Next
                    End If

                    If 0 <= pCommandTimeOut Then
                        iCmd.CommandTimeout = pCommandTimeOut
                    End If


                    ' On SqlClient and similar providers the connection stays busy until this
                    ' reader is closed.
                    Return iCmd.ExecuteReader

                Finally
                    ' Runs after ExecuteReader has returned the reader, so parameter values have
                    ' already been sent and the DbParameter objects can be reused.
                    iCmd.Parameters.Clear()
                End Try
            End Using
        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : DBcommandの生成（コネクション直後定義すること）
        ' 　返り値 :
        ' 　機能説明 :
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Function getNewCommand(ByVal pConn As DbConnection) As DbCommand
            ' Precondition: the connection must exist and be Open. Closed, Connecting or Broken
            ' connections are all rejected with an exception here.
            If pConn Is Nothing = True Then
                Throw New Exception("コネクションが存在しない状態でコマンドを発行しようとしました。")
            ElseIf pConn.State <> ConnectionState.Open Then
                Throw New Exception("コネクションが開いていない状態でコマンドを発行しようとしました。")
            Else
                Return pConn.CreateCommand
            End If
        End Function
        '------------------------------------------------------------------------------
        ' 　機能   : トランザクションのロールバック処理
        ' 　返り値 :
        ' 　機能説明 :
        ' 　備　考 :
        '------------------------------------------------------------------------------
        Public Shared Sub rollbackTransaction(ByVal pTr As DbTransaction)
            ' Rollback errors are swallowed, so calling this on a transaction that was already
            ' committed, rolled back or lost with its connection is harmless.
            Try
                If pTr Is Nothing = False Then
                    pTr.Rollback()
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' When pConn is Nothing, a connection object of the requested provider type is created
        ''' before handing off to that provider's helper; the instance name is only used by the SQL
        ''' Server branch. UnDefined returns Nothing without touching pConn.
        ''' </summary>
        Public Shared Function ForceConnectToLocalDB(ByVal pDBType As DB_TYPE _
                                                        , ByVal pConn As DbConnection _
                                                        , ByVal pCore As core _
                                                        , ByVal pInstanceName As String _
                                                        ) As DbConnection
            Select Case pDBType
                Case dbItem.DB_TYPE.SQLCE
                    If pConn Is Nothing = True Then
                        pConn = New SqlServerCe.SqlCeConnection
                    End If
                    Return sqlCeItem.ForceConnectToLocalDB(pConn, _
                                                            pCore)
                Case dbItem.DB_TYPE.SQLSV
                    If pConn Is Nothing = True Then
                        pConn = New SqlClient.SqlConnection
                    End If
                    Return sqlDbItem.ForceConnectToLocalDB(pConn, _
                                                            pCore, _
                                                            pInstanceName)
                Case dbItem.DB_TYPE.ACCESS
                    If pConn Is Nothing = True Then
                        pConn = New OleDb.OleDbConnection
                    End If
                    Return oleDbItem.ForceConnectToLocalDB(pConn, _
                                                            pCore)
                Case Else
                    Return Nothing
            End Select
        End Function
        ''' <summary>
        ''' Dispatches on the runtime type of pConn; a Nothing or unrecognised connection is
        ''' ignored. The SQL CE and OLE DB helpers take their concrete types, so those branches cast
        ''' first.
        ''' </summary>
        Public Shared Sub DisconnectTemporaryConnection(ByVal pConn As DbConnection, ByVal pCore As core)
            If TypeOf pConn Is SqlServerCe.SqlCeConnection Then
                sqlCeItem.DisconnectTemporaryConnection(DirectCast(pConn, SqlServerCe.SqlCeConnection), pCore)
            ElseIf TypeOf pConn Is SqlClient.SqlConnection Then
                sqlDbItem.DisconnectTemporaryConnection(pConn, pCore)
            ElseIf TypeOf pConn Is OleDb.OleDbConnection Then
                oleDbItem.DisconnectTemporaryConnection(DirectCast(pConn, OleDb.OleDbConnection), pCore)
            End If
        End Sub

        ''' <summary>
        ''' Only Access asks its helper for the wildcard; SQL CE, SQL Server and UnDefined all use
        ''' QUERY_WILD_CARD.
        ''' </summary>
        Public Shared Function getQueryWildCard(ByVal pDBType As DB_TYPE) As String
            Select Case pDBType
                Case dbItem.DB_TYPE.ACCESS
                    Return oleDbItem.getQueryWildCard
                Case dbItem.DB_TYPE.SQLCE, dbItem.DB_TYPE.SQLSV
                    Return QUERY_WILD_CARD
                Case Else
                    Return QUERY_WILD_CARD
            End Select
        End Function

        ''' <summary>
        ''' Returns the column names of one table, or Nothing when the connection type is
        ''' unrecognised or no SQL Server table matches pTableName. pConn is ByRef so a reconnect in
        ''' the SQL Server branch can replace the caller's connection.
        ''' </summary>
        Public Shared Function getFieldNames(ByRef pConn As DbConnection _
                                            , ByVal pTableName As String _
                                            , Optional ByVal pSchemeName As String = "" _
                                            , Optional ByVal pTr As DbTransaction = Nothing _
                                            , Optional ByVal pSleepTime As Integer = -1 _
                                            , Optional ByVal pTimeOutSecConnect As Integer = -1 _
                                            , Optional ByVal pRetryConnectTimes As Integer = -1 _
                                            ) As List(Of String)
            Dim iRes As List(Of String) = Nothing
            If TypeOf pConn Is SqlServerCe.SqlCeConnection Then
                iRes = sqlCeItem.getFieldNames(pConn, pTableName)
            ElseIf TypeOf pConn Is SqlClient.SqlConnection Then
                Try

                    ' SQL Server lookups take two steps. The table list maps an Integer key to a
                    ' table name, and the key of the first entry whose name equals pTableName is
                    ' then used to fetch the fields.
                    For Each iSrcItem As KeyValuePair(Of Integer, String) _
                     In sqlDbItem.getTableNames(pConn, pSchemeName, pTr)
                        ' Reads as (iSrcItem.Value = pTableName) = True, that is a plain name
                        ' equality test.
                        If iSrcItem.Value = pTableName = True Then
                            iRes = sqlDbItem.getFieldNames(pConn, iSrcItem.Key, pSchemeName, pTr)
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    ' Reconnection is tried only when the error left the connection not Open;
                    ' otherwise the original exception is rethrown. After a successful reconnect
                    ' the whole lookup runs again recursively.
                    If pConn.State <> ConnectionState.Open AndAlso reConnectDB(pConn, pSleepTime, pTimeOutSecConnect, pRetryConnectTimes) = True Then
                        Return getFieldNames(pConn, pTableName, pSchemeName, pTr, pSleepTime, pTimeOutSecConnect, pRetryConnectTimes)
                    Else
                        Throw ex
                    End If
                End Try
            ElseIf TypeOf pConn Is OleDb.OleDbConnection Then
                iRes = oleDbItem.getFieldNames(pConn, pTableName)
            End If

            ' The SQL CE and OLE DB branches return whatever their helpers give, without the retry
            ' handling used for SQL Server.
            Return iRes
        End Function
        ''' <summary>
        ''' Asks the provider helper that matches the runtime connection type; an unrecognised or
        ''' Nothing connection yields False instead of an error.
        ''' </summary>
        Public Overloads Shared Function isExistsColumn(ByVal pConn As DbConnection _
                                            , ByVal pTableName As String _
                                            , ByVal pColumnName As String _
                                            ) As Boolean

            If TypeOf pConn Is SqlServerCe.SqlCeConnection Then
                Return sqlCeItem.isExistsColumn(pConn, pTableName, pColumnName)
            ElseIf TypeOf pConn Is SqlClient.SqlConnection Then
                Return sqlDbItem.isExistsColumn(pConn, pTableName, pColumnName)
            Else
                If TypeOf pConn Is OleDb.OleDbConnection Then
                    Return oleDbItem.isExistsColumn(DirectCast(pConn, OleDb.OleDbConnection), pTableName, pColumnName)
                End If
            End If
            Return False
        End Function


        ''' <summary>
        ''' Two overloads pick the helper either from a DB_TYPE value or from the runtime type of a
        ''' connection. Both return String.Empty when the provider is not recognised.
        ''' </summary>
        Public Shared Function getAppendInstanceName(ByVal pConnectionString As String, ByVal pInstanceName As String, ByVal pDBtype As DB_TYPE) As String
            Select Case pDBtype
                Case dbItem.DB_TYPE.ACCESS
                    Return oleDbItem.getAppendInstanceName(pConnectionString, pInstanceName)
                Case dbItem.DB_TYPE.SQLCE
                    Return sqlCeItem.getAppendInstanceName(pConnectionString, pInstanceName)
                Case dbItem.DB_TYPE.SQLSV
                    Return sqlDbItem.getAppendInstanceName(pConnectionString, pInstanceName)
                Case Else
                    Return String.Empty
            End Select

        End Function
        Public Shared Function getAppendInstanceName(ByVal pConnectionString As String, ByVal pInstanceName As String, ByVal pConn As DbConnection) As String

            If TypeOf pConn Is SqlServerCe.SqlCeConnection Then
                Return sqlCeItem.getAppendInstanceName(pConnectionString, pInstanceName)
            ElseIf TypeOf pConn Is SqlClient.SqlConnection Then
                Return sqlDbItem.getAppendInstanceName(pConnectionString, pInstanceName)
            ElseIf TypeOf pConn Is OleDb.OleDbConnection Then
                Return oleDbItem.getAppendInstanceName(pConnectionString, pInstanceName)
            Else
                Return String.Empty
            End If

        End Function
        ''' <summary>
        ''' Removes every occurrence of a backslash followed by the instance name. For example,
        ''' "Data Source=PC01\INST;" with "INST" becomes "Data Source=PC01;".
        ''' </summary>
        Public Shared Function getDeleteInstanceName(ByVal pConnectionString As String, ByVal pInstanceName As String) As String
            Return pConnectionString.Replace("\" & pInstanceName, String.Empty)
        End Function

        ''' <summary>
        ''' TypeOf on Nothing is False, so a Nothing connection falls through to UnDefined.
        ''' </summary>
        Public Shared Function getDBtype(ByVal pConn As DbConnection) As DB_TYPE
            If TypeOf pConn Is OleDb.OleDbConnection Then
                Return DB_TYPE.ACCESS
            ElseIf TypeOf pConn Is SqlClient.SqlConnection Then
                Return DB_TYPE.SQLSV
            ElseIf TypeOf pConn Is SqlServerCe.SqlCeConnection Then
                Return DB_TYPE.SQLCE
            Else
                Return DB_TYPE.UnDefined
            End If
        End Function

        ''' <summary>
        ''' Raises dates earlier than SQLSV_MIN_DATE to that date when the utility reports SQL
        ''' Server; other database types get the date back unchanged.
        ''' </summary>
        Public Shared Function resettingDate(ByVal pUtil As util, ByVal pDate As Date) As Date

            If pUtil.DBtype = DB_TYPE.SQLSV Then
                ' SQL Server's datetime type cannot store dates before 1753-01-01. For example,
                ' 1600-05-01, or an uninitialised Date (0001-01-01), is returned as 1753-01-01,
                ' while 2000-01-01 passes through.
                If pDate < CDate(SQLSV_MIN_DATE) Then
                    Return CDate(SQLSV_MIN_DATE)
                Else
                    Return pDate
                End If
            Else
                Return pDate
            End If

        End Function

        ''' <summary>
        ''' Same retry pattern as executeSQLForReTry, except that pTr is ByVal and is never
        ''' restarted. After a reconnect the old transaction is passed again as it stands.
        ''' </summary>
        Public Shared Function getDataReaderForReTry(ByRef pConn As DbConnection _
                                                    , ByVal pSQL As String _
                                                    , Optional ByVal pParameters As ArrayList = Nothing _
                                                    , Optional ByVal pTr As DbTransaction = Nothing _
                                                    , Optional ByVal pSleepTime As Integer = -1 _
                                                    , Optional ByVal pTimeOutSecConnect As Integer = -1 _
                                                    , Optional ByVal pRetryConnectTimes As Integer = -1 _
                                                    , Optional ByVal pCommandTimeOut As Integer = -1 _
                                                    ) As DbDataReader
            Try

                If pCommandTimeOut = -1 Then pCommandTimeOut = dbItem.COMMAND_TIME_OUT
                Return getDataReader(pConn, pSQL, pParameters, pTr, pCommandTimeOut)

            Catch ex As Exception
                ' Only a connection that is no longer Open leads to reconnecting. Throw without an
                ' argument rethrows the original exception with its stack intact.
                If pConn.State <> ConnectionState.Open AndAlso reConnectDB(pConn, pSleepTime, pTimeOutSecConnect, pRetryConnectTimes) = True Then
                    Return getDataReaderForReTry(pConn, pSQL, pParameters, pTr, pSleepTime, pTimeOutSecConnect, pRetryConnectTimes, pCommandTimeOut)
                Else
                    Throw
                End If
            End Try
        End Function
        ''' <summary>
        ''' Retry wrapper for getRecordCount. No command timeout is passed, so getRecordCount
        ''' receives its default -1 and the provider's CommandTimeout applies, not COMMAND_TIME_OUT.
        ''' </summary>
        Public Shared Function getRecordCountForReTry(ByRef pConn As DbConnection _
                                                        , ByVal pFrom As String _
                                                        , Optional ByVal pWhere As String = "" _
                                                        , Optional ByVal pExtend As String = "" _
                                                        , Optional ByVal pParameters As ArrayList = Nothing _
                                                        , Optional ByVal pTr As DbTransaction = Nothing _
                                                        , Optional ByVal pSleepTime As Integer = -1 _
                                                        , Optional ByVal pTimeOutSecConnect As Integer = -1 _
                                                        , Optional ByVal pRetryConnectTimes As Integer = -1 _
                                                        ) As Integer
            Try

                Return getRecordCount(pConn, pFrom, pWhere, pExtend, pParameters, pTr)

            Catch ex As Exception
                ' A failure with the connection still open is rethrown at once. Otherwise the
                ' count is retried recursively after a successful reconnect, with the same
                ' arguments.
                If pConn.State <> ConnectionState.Open AndAlso reConnectDB(pConn, pSleepTime, pTimeOutSecConnect, pRetryConnectTimes) = True Then
                    Return getRecordCountForReTry(pConn, pFrom, pWhere, pExtend, pParameters, pTr, pSleepTime, pTimeOutSecConnect, pRetryConnectTimes)
                Else
                    Throw
                End If
            End Try

        End Function
        ''' <summary>
        ''' Returns True when the connection is Open on entry or becomes Open through
        ''' sqlDbItem.Connect with the shared credentials. pConne is ByRef because Connect may
        ''' return a different connection object.
        ''' </summary>
        Public Shared Function reConnectDB(ByRef pConne As DbConnection _
                                        , Optional ByVal pSleepTime As Integer = -1 _
                                        , Optional ByVal pTimeOutSecConnect As Integer = -1 _
                                        , Optional ByVal pRetryConnectTimes As Integer = -1 _
                                        ) As Boolean
            Dim iRetry As Integer = 0

            ' Each -1 argument takes the class default: 200 ms sleep, 2 for the connect timeout
            ' and 5 attempts.
            If pSleepTime = -1 Then pSleepTime = dbItem.SLEEP_TIME
            If pTimeOutSecConnect = -1 Then pTimeOutSecConnect = dbItem.CONNECTION_TIME_OUT
            If pRetryConnectTimes = -1 Then pRetryConnectTimes = dbItem.CONNECT_RETRY_COUNT


            'Logを出力する際に必要な情報なので、常に格納する。
            If String.IsNullOrEmpty(pConne.DataSource) = False Then
                ' The shared data source is updated from the live connection whenever it reports
                ' one. If it reports none, the last remembered value is kept, so reconnecting
                ' still has a server to target.
                vDataSource = pConne.DataSource
            ElseIf vDataSource Is Nothing = True Then
                ' Nothing is replaced with an empty string so the string operations that follow do
                ' not fail on a null reference.
                vDataSource = String.Empty
            End If

            'コンピュータ名を整理
            Dim iComputerName As String
            If vDataSource.IndexOf("\") > -1 Then
                iComputerName = vDataSource.Substring(0, vDataSource.IndexOf("\"))
            Else
                iComputerName = vDataSource
            End If

            If String.IsNullOrEmpty(iComputerName) = False AndAlso iComputerName.IndexOf(",") > -1 Then
                iComputerName = iComputerName.Substring(0, iComputerName.IndexOf(","))
            End If

            '既に接続済みの場合
            If pConne.State = ConnectionState.Open Then Return True

            '未接続の場合
            If pConne.State = ConnectionState.Closed Then

                ' Only a Closed connection is retried. Any other state, such as Connecting or
                ' Broken, falls through to the final Return False without an attempt, and so does
                ' a retry count of 0.
                Do While iRetry < pRetryConnectTimes

                    ' The wait comes before every attempt, the first included. With the defaults,
                    ' five failed attempts spend at least 5 × 200 ms = 1000 ms sleeping before
                    ' False is returned.
                    Threading.Thread.Sleep(pSleepTime)
                    iRetry = iRetry + 1
                    Try
                        ' Every attempt goes through the SQL Server helper, using vDataSource,
                        ' vUserName, vPassword and vDBname plus the connect timeout.
                        pConne = sqlDbItem.Connect(pConne, vDataSource, vUserName, vPassword, vDBname, Nothing, Nothing, pTimeOutSecConnect)
                        Return True
                    Catch ex As Exception
                        ' The attempt count is checked inside Catch. The failure of attempt number
                        ' pRetryConnectTimes returns False, and earlier failures loop to sleep and
                        ' try again.
                        If iRetry = pRetryConnectTimes Then
                            Return False
                        Else
                            Continue Do
                        End If
                    End Try

                Loop

            End If

            ' Reached when the connection was neither Open nor Closed, or when the loop never ran.
            Return False
        End Function

    End Class

End Namespace
