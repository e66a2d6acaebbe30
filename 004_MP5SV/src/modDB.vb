Option Explicit On
Option Strict On

Imports System.Data.Common

Imports drabeTia
Imports drabeTia.util
Imports drabeTia.dbItems
Imports System.Reflection

''' <summary>
''' Connection helper driven by the shared oUtil settings.
''' </summary>
Module modDB

#Region "メンバー定数"


    ' パスワード間違い(-2147217843)
    Private Const INVALID_PASSWD_ERROR As Integer = -2147217843

#End Region

#Region " 各種操作処理 "


    ''' <summary>
    ''' oUtil.DBtype selects SQL Server or Jet 4.0 OLE DB. User and schema apply only to SQL; any
    ''' other type raises E387.
    ''' </summary>
    Public Function getDBConnection(ByVal pConn As DbConnection, ByVal pPath As String, ByVal pPassword As String, ByVal pSystemName As String, Optional ByVal pUserName As String = "", Optional ByVal pSchemeName As String = "") As DbConnection

        Select Case oUtil.DBtype

            Case dbItem.DB_TYPE.SQL
                '  接続をオープンします。
                Return dbItems.sql.sqlDbItem.Connect(pConn, pPath, pUserName, pPassword, pSchemeName, pSystemName, Nothing, -1)

            Case dbItem.DB_TYPE.MDB
                Return dbItems.ole.oleDbItem.Connect(pConn, pPath, pPassword, pSystemName, Nothing, dbItem.OLEDB_TYPE.JET, dbItem.OLEDB_VER.V40)

            Case Else
                Throw New appException("E387", MessageBoxIcon.Error, MessageBoxButtons.OK, oMsgInfo, Nothing, "", Nothing, Nothing, "")

        End Select

    End Function

#End Region


End Module
