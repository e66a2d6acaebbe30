Option Explicit On
Option Strict On

Imports System.Data.Common

Imports drabeTia
Imports drabeTia.util
Imports drabeTia.dbItems
Imports System.Reflection

''' <summary>
''' Database constants of the tool.
''' </summary>
Module modDB

#Region "メンバー定数"


    ' パスワード間違い(-2147217843)
    Private Const INVALID_PASSWD_ERROR As Integer = -2147217843

#End Region

    ' getDBConnection is etr10lib.config.modCommon.getDBConnection.


End Module
