' Checks whether a table and a column exist in the database and runs the matching lists of SQL
' statements only for whatever is missing. Each instance holds a target kind, a table name, a
' column name and two script lists, all set through the constructor or the properties, and Execute
' reads them. The existence checks pick a helper by the runtime type of the connection: one for
' SQL Server and another for SQL Server Compact. isExecutable reports from the target kind alone
' whether a change is still needed.
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace dbItems.dbModifies
    ''' <summary>
    ''' ﾃｰﾌﾞﾙ変更用ｸﾗｽ
    ''' </summary>
    Public Class dbModifyBase
        Implements IDisposable


        ''' <summary>
        ''' Kind of check an item stands for; isExecutable only acts on TableExists and
        ''' ColumnExists, and Execute only forwards the value to the table check.
        ''' </summary>
        Public Enum TARGET_OBJECT
            ''' <summary>カスタム処理</summary>
            Custom = 0
            ''' <summary>ﾃｰﾌﾞﾙ存在</summary>
            TableExists = 1
            ''' <summary>ｶﾗﾑ存在</summary>
            ColumnExists = 2
            ''' <summary>ﾋﾞｭー存在</summary>
            ViewExists = 3
        End Enum

        ''' <summary>
        ''' Stays Custom unless the constructor or the property sets it, so isExecutable returns
        ''' False for such an item.
        ''' </summary>
        Protected vTargetObject As TARGET_OBJECT = TARGET_OBJECT.Custom
        ''' <summary>
        ''' An empty table name makes Execute skip both the table step and the column step.
        ''' </summary>
        Protected vTableName As String = String.Empty
        ''' <summary>
        ''' An empty column name skips only the column step.
        ''' </summary>
        Protected vColumnName As String = String.Empty
        ''' <summary>テーブル作成SQL文</summary>
        Protected vCreateTableScript As List(Of String) = Nothing
        ''' <summary>カラム作成SQL文</summary>
        Protected vCreateColumnScript As List(Of String) = Nothing


        Public Property TargetObject() As TARGET_OBJECT
            Get
                Return vTargetObject
            End Get
            Set(ByVal value As TARGET_OBJECT)
                vTargetObject = value
            End Set
        End Property

        Public Property TableName() As String
            Get
                Return vTableName
            End Get
            Set(ByVal value As String)
                vTableName = value
            End Set
        End Property

        Public Property ColumnName() As String
            Get
                Return vColumnName
            End Get
            Set(ByVal value As String)
                vColumnName = value
            End Set
        End Property

        Public Property CreateTableScript() As List(Of String)
            Get
                Return vCreateTableScript
            End Get
            Set(ByVal value As List(Of String))
                vCreateTableScript = value
            End Set
        End Property

        Public Property CreateColumnScript() As List(Of String)
            Get
                Return vCreateColumnScript
            End Get
            Set(ByVal value As List(Of String))
                vCreateColumnScript = value
            End Set
        End Property


        ''' <summary>
        ''' Either script list may be Nothing, and then the matching step in Execute runs no
        ''' statements even when the object is missing.
        ''' </summary>
        Public Sub New(ByVal pTarget As TARGET_OBJECT, ByVal pTableName As String, ByVal pColumnName As String, ByVal pCreateTableScript As List(Of String), ByVal pCreateColumnScript As List(Of String))
            vTargetObject = pTarget
            vTableName = pTableName
            vColumnName = pColumnName
            vCreateTableScript = pCreateTableScript
            vCreateColumnScript = pCreateColumnScript
        End Sub


        ''' <summary>
        ''' The table step runs before the column step, so a column created by the table scripts is
        ''' found and its column scripts are skipped. For example, with table T missing and its
        ''' create script already defining column C, only the table scripts run.
        ''' </summary>
        Public Overridable Sub Execute(ByVal pConn As DbConnection)
            Try
                '-----------------------------------------------------------------
                'ﾃｰﾌﾞﾙ存在ﾁｪｯｸ
                '-----------------------------------------------------------------
                If vTableName <> String.Empty Then
                    ' On a SQL Server Compact connection, the target kind passed here does not
                    ' change the result.
                    If isExistsTable(pConn, vTableName, vTargetObject) = False AndAlso vCreateTableScript IsNot Nothing Then
                        For Each vSQL As String In vCreateTableScript
                            ' Statements run one at a time in list order; if one throws, the rest
                            ' of the list and the column step do not run.
                            dbItem.executeSQL(pConn, vSQL, Nothing, Nothing, -1)
                        Next
                    End If
                End If

                '-----------------------------------------------------------------
                ' ｶﾗﾑ存在ﾁｪｯｸ
                '-----------------------------------------------------------------
                If vTableName <> String.Empty AndAlso vColumnName <> String.Empty Then
                    ' The column check runs again after any table scripts, so it sees the table's
                    ' state as those scripts left it.
                    If isExistsColumn(pConn, vTableName, vColumnName) = False AndAlso vCreateColumnScript IsNot Nothing Then
                        For Each vSQL As String In vCreateColumnScript
                            dbItem.executeSQL(pConn, vSQL, Nothing, Nothing, -1)
                        Next
                    End If
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' ﾃｰﾌﾞﾙ存在ﾁｪｯｸ
        ''' </summary>
        Public Shared Function isExistsTable(ByVal pConn As DbConnection, ByVal pTableName As String, ByVal pTarget As TARGET_OBJECT) As Boolean
            ' For a connection that is neither a SqlConnection nor a SqlCeConnection the function
            ' falls through and returns False, so Execute treats the table as missing and runs its scripts.
            If TypeOf pConn Is SqlConnection Then
                Return sql.dbModifyItem.isExistsTable(pConn, pTableName, pTarget)
            ElseIf TypeOf pConn Is SqlServerCe.SqlCeConnection Then
                ' Counts the rows in INFORMATION_SCHEMA.TABLES whose TABLE_NAME equals the name.
                ' The name is bound as the @p_name parameter rather than joined into the text, and
                ' one or more rows means the table exists.
                Return (dbItem.getRecordCount(pConn, "INFORMATION_SCHEMA.TABLES", "TABLE_NAME = @p_name", "", sqlce.sqlCeItem.setDbParameter(New ArrayList, "@p_name", pTableName)) > 0)
            End If
        End Function

        ''' <summary>
        ''' ｶﾗﾑ存在ﾁｪｯｸ
        ''' </summary>
        Public Shared Function isExistsColumn(ByVal pConn As DbConnection, ByVal pTableName As String, ByVal pColumnName As String) As Boolean
            ' Any connection other than a SqlConnection or a SqlCeConnection returns False here,
            ' which means Execute runs the column scripts.
            If TypeOf pConn Is SqlConnection Then
                Return sql.dbModifyItem.isExistsColumn(pConn, pTableName, pColumnName)
            ElseIf TypeOf pConn Is SqlServerCe.SqlCeConnection Then
                Return sqlce.sqlCeItem.isExistsColumn(pConn, pTableName, pColumnName)
            End If
        End Function


        ''' <summary>
        ''' ﾃｰﾌﾞﾙ/ｶﾗﾑ存在ﾁｪｯｸ
        ''' </summary>
        Public Shared Function isExecutable(ByVal pConn As DbConnection, ByVal pItem As dbModifyBase) As Boolean
            ' A Shared member of the same class can read the item's protected fields directly.
            Select Case pItem.vTargetObject
                Case TARGET_OBJECT.TableExists
                    If TypeOf pConn Is SqlConnection Then
                        ' True means the table is missing, so the change still needs to run.
                        Return sql.dbModifyItem.isExistsTable(pConn, pItem.vTableName, pItem.vTargetObject) = False
                    End If
                Case TARGET_OBJECT.ColumnExists
                    If TypeOf pConn Is SqlConnection Then
                        Return sql.dbModifyItem.isExistsColumn(pConn, pItem.vTableName, pItem.vColumnName) = False
                    End If
            End Select
            ' Custom, ViewExists and every connection that is not a SqlConnection, including SQL
            ' Server Compact, end up here as False.
            Return False
        End Function


#Region " Dispose関連 "
        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Finalize()
        End Sub
#End Region
    End Class
End Namespace
