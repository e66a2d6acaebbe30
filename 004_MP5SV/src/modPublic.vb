Option Explicit On
Option Strict On

Imports System.Data.Common

Imports drabeTia
Imports drabeTia.core
Imports drabeTia.util
Imports drabeTia.validate
Imports drabeTia.dbItems

Imports etr10lib.config

''' <summary>
''' Shared state for the tool, filled by frmMain during load and initialisation.
''' </summary>
Module modPublic

#Region " 共通変数 "

    ' oCore, oSystemInfo, oUtil, oDbItem and oMsgInfo are shared with etr10lib: etr10lib.config.modCommon.

    Public oRm As System.Resources.ResourceManager = Nothing


    Public SpNo As Integer = 0

    Public LimitDate As Date = Nothing '最終有効期限

    Public AlertDate As Date = Nothing  '前回アラート表示日

    '契約情報システムから送られてくる値

    '交換暗号化されているので、復号したものを格納
    Public decoded_RegistInitialURI As String = String.Empty '利用開始時刻
    Public decoded_UsablePeriodURI As String = String.Empty 'ライセンス利用期間
    ''' <summary>
    ''' Each decoded_ value is set only when its setting is present.
    ''' </summary>
    Public decoded_InitContractURI As String = String.Empty 'installID取得用契約コード

    'Adl入力用
    Public decoded_BasicAuthID As String = String.Empty 'BasicAuth用ID
    Public decoded_BasicAuthPW As String = String.Empty 'BasicAuth用PW

    ''' <summary>
    ''' Created in frmMain_Load. done() writes SQLSVip into it, so loading must succeed first.
    ''' </summary>
    Public envItem As environItem = Nothing

    ' エラー無視フラグ
    Public ignoreError As Boolean = False

#End Region

End Module
