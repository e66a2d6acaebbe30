' Supplies SQL Server versions of the shared theme, schema-modification and form-helper types.
' dbModifyItem adds existence checks that count matching rows in the sys catalog views through
' dbItem.getRecordCount and treat any count above zero as present. themeItem and frmUtil only
' forward their values to the base types.
Imports System.Data.SqlClient

Namespace dbItems.sql
    ''' <summary>
    ''' Copies the eight theme values into base class fields, the same as the OLE DB theme item.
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

    ''' <summary>
    ''' Forwards the target kind, the names and the creation scripts to dbModifyBase unchanged.
    ''' </summary>
    Public Class dbModifyItem
        Inherits dbItems.dbModifies.dbModifyBase

        Public Sub New(pTarget As dbModifies.dbModifyBase.TARGET_OBJECT, _
                       pTableName As String, _
                       pColumnName As String, _
                       pCreateTableScript As List(Of String), _
                       pCreateColumnScript As List(Of String))

            MyBase.New(pTarget, pTableName, pColumnName, pCreateTableScript, pCreateColumnScript)

        End Sub

        Public Shared Function isExistsTable(pConn As System.Data.Common.DbConnection, pTableName As String, pTarget As dbModifies.dbModifyBase.TARGET_OBJECT) As Boolean
            Dim params As ArrayList = Nothing
            Dim catalogView As String = String.Empty

            params = sqlDbItem.setDbParameter(params, "p_name", pTableName)

            ' TableExists and ColumnExists both look in Sys.Tables, so for a column target only
            ' the table's presence is checked here. ViewExists uses Sys.Views. Any other target
            ' leaves catalogView empty.
            Select Case pTarget
                Case dbModifies.dbModifyBase.TARGET_OBJECT.TableExists, dbModifies.dbModifyBase.TARGET_OBJECT.ColumnExists
                    catalogView = "Sys.Tables"
                Case dbModifies.dbModifyBase.TARGET_OBJECT.ViewExists
                    catalogView = "Sys.Views"
            End Select

            ' The name goes in as @p_name, so "Orders" counts rows in Sys.Tables or Sys.Views
            ' whose name is Orders; more than zero means the object exists.
            Return (dbItem.getRecordCount(pConn, catalogView, "name = @p_name", "", params, Nothing, -1) > 0)
        End Function

        ''' <summary>
        ''' テーブルにカラムが存在するかをチェックする
        ''' </summary>
        ''' <param name="pConn"></param>
        ''' <param name="pTableName"></param>
        ''' <param name="pColumnName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function isExistsColumn(pConn As System.Data.Common.DbConnection, pTableName As String, pColumnName As String) As Boolean
            Dim params As ArrayList = Nothing

            params = sqlDbItem.setDbParameter(params, "p_table_name", pTableName)
            params = sqlDbItem.setDbParameter(params, "p_column_name", pColumnName)

            ' object_id(@p_table_name) resolves the table name, schema-qualified or not, to its
            ' id, and the column is then matched by name in Sys.Columns. An unknown table gives a
            ' NULL id and a count of 0.
            Return ((dbItem.getRecordCount(pConn, _
                          "Sys.Columns", _
                          "object_id = object_id(@p_table_name) AND name = @p_column_name", _
                          "", _
                          params, _
                          Nothing, _
                          -1)) > 0)
        End Function

        ''' <summary>
        ''' The empty body returns False, the Boolean default, unless a subclass overrides it.
        ''' </summary>
        Public Overridable Function isExistsCustom(pConn As System.Data.Common.DbConnection) As Boolean
        End Function

    End Class

    ''' <summary>
    ''' Forwards all arguments to the base form helper, taking a SqlConnection.
    ''' </summary>
    Public Class frmUtil
        Inherits dbItems.frmUtil

        Public Sub New(pGeneralRegistoryPath As String, _
           pformRegistoryPath As String, _
            pConn As SqlConnection, _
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

End Namespace
