Option Explicit On
Option Strict On

Imports System.Data.Common

Imports drabeTia
Imports drabeTia.dbItems

Namespace config

    ''' <summary>
    ''' Shared state of the running program (set by the program during load and initialisation), read by
    ''' contracts.Contract and by the programs that use etr10lib.
    ''' </summary>
    Public Module modCommon

#Region " 共通変数 "

        Public oCore As core = Nothing

        Public oSystemInfo As systemInfoItem = Nothing

        Public oUtil As util = Nothing

        Public oDbItem As dbItem = Nothing

        Public oMsgInfo As appException = Nothing

        ''' <summary>読み込み済みの契約情報</summary>
        Public oSys As contracts.Contract = Nothing

#End Region

#Region " 各種操作処理 "

        ''' <summary>
        ''' oUtil.DBtype selects SQL Server or Jet 4.0 OLE DB. User, schema and timeout apply only to SQL;
        ''' any other type raises E387.
        ''' </summary>
        Public Function getDBConnection(ByVal pConn As DbConnection, ByVal pPath As String, ByVal pPassword As String, ByVal pSystemName As String, Optional ByVal pUserName As String = "", Optional ByVal pSchemeName As String = "", Optional ByVal pTimeOut As Integer = -1) As DbConnection

            Select Case oUtil.DBtype

                Case dbItem.DB_TYPE.SQLSV
                    '  接続をオープンします。
                    Return dbItems.sql.sqlDbItem.Connect(pConn, pPath, pUserName, pPassword, pSchemeName, pSystemName, Nothing, pTimeOut)

                Case dbItem.DB_TYPE.ACCESS
                    Return dbItems.ole.oleDbItem.Connect(pConn, pPath, pPassword, pSystemName, Nothing, dbItem.OLEDB_TYPE.Jet, dbItem.OLEDB_VER.Ver4)

                Case Else
                    Throw New appException("E387", MessageBoxIcon.Error, MessageBoxButtons.OK, oMsgInfo, Nothing, "", Nothing, Nothing, "")

            End Select

        End Function

#End Region

    End Module

End Namespace
