' Keeps an application's naming, version and resource settings, supplied through the constructor
' and adjustable through properties. It uses them to build a window title and to reach per-user
' registry settings. getUserRegistory builds a path under HKEY_CURRENT_USER from ProductionName
' and SystemName and opens or creates that key. getRegistryData and setRegistryData go through it,
' storing integers as registry strings and reading them back with CInt. getSPinfo is a Shared
' helper whose result has the form getAplTitle appends as SpInfo.
Imports Microsoft.Win32
Imports System.Text

''' <summary>
''' バージョン情報管理クラス
''' </summary>
''' <remarks></remarks>
Public Class systemInfoItem

    ''' <summary>
    ''' Root below HKEY_CURRENT_USER for every key this class opens.
    ''' </summary>
    Private Const REG_KEY As String = "Software"

    Private vSystemName As String = String.Empty
    Private vAplTitle As String = String.Empty
    Private vProductionName As String = String.Empty
    Private vProductVersion As String = String.Empty
    Private vSpInfo As String = String.Empty
    Private vDebugTitle As String = String.Empty
    ''' <summary>
    ''' This default of 5 matches the constructor's optional parameter.
    ''' </summary>
    Private vBackupRotationTimes As Integer = 5
    Private vMsgRm As System.Resources.ResourceManager = Nothing
    Private vCommonIconName As String = String.Empty

    Public Property SystemName As String
        Get
            Return vSystemName
        End Get
        Set(ByVal value As String)
            vSystemName = value
        End Set
    End Property

    Public Property AplTitle As String
        Get
            Return vAplTitle
        End Get
        Set(ByVal value As String)
            vAplTitle = value
        End Set
    End Property

    Public Property ProductionName As String
        Get
            Return vProductionName
        End Get
        Set(ByVal value As String)
            vProductionName = value
        End Set
    End Property

    Public Property ProductVersion As String
        Get
            Return vProductVersion
        End Get
        Set(ByVal value As String)
            vProductVersion = value
        End Set
    End Property

    Public Property SpInfo As String
        Get
            Return vSpInfo
        End Get
        Set(ByVal value As String)
            vSpInfo = value
        End Set
    End Property

    Public Property DebugTitle As String
        Get
            Return vDebugTitle
        End Get
        Set(ByVal value As String)
            vDebugTitle = value
        End Set
    End Property

    Public Property BackupRotationTimes As Integer
        Get
            Return vBackupRotationTimes
        End Get
        Set(ByVal value As Integer)
            vBackupRotationTimes = value
        End Set
    End Property

    Public Property MsgRm As System.Resources.ResourceManager
        Get
            Return vMsgRm
        End Get
        Set(ByVal value As System.Resources.ResourceManager)
            vMsgRm = value
        End Set
    End Property

    Public Property CommonIconName As String
        Get
            Return vCommonIconName
        End Get
        Set(ByVal value As String)
            vCommonIconName = value
        End Set
    End Property

    Public Sub New(ByVal pSystemName As String, ByVal pApltitle As String, _
                   ByVal pProductionName As String, ByVal pProductVersion As String, _
                   ByVal pSpInfo As String, ByVal pDebugTitle As String, _
                   ByVal pMsgRm As System.Resources.ResourceManager, _
                   ByVal pCommonIconName As String, _
                   Optional ByVal pBackupRotationTimes As Integer = 5)
        Try
            vSystemName = pSystemName
            vAplTitle = pApltitle
            vProductionName = pProductionName
            vProductVersion = pProductVersion
            vSpInfo = pSpInfo
            vDebugTitle = pDebugTitle
            vBackupRotationTimes = pBackupRotationTimes
            vMsgRm = pMsgRm
            vCommonIconName = pCommonIconName
        Catch ex As Exception

        End Try
    End Sub

    Public Function getAplTitle() As String

        Dim strBlder As StringBuilder = Nothing

        Try
            strBlder = New StringBuilder

            strBlder.Append(vAplTitle)
            strBlder.Append(" ")
            ' A Nothing version throws here, and the exception is rethrown to the caller.
            strBlder.Append(vProductVersion.ToString)
            ' No separator goes before SpInfo: title "T", version "1.0" and SpInfo "R SP2" give "T
            ' 1.0R SP2", while SpInfo " SP2" gives "T 1.0 SP2". A Nothing SpInfo equals
            ' String.Empty in Visual Basic comparison and is skipped.
            If vSpInfo <> String.Empty Then strBlder.Append(vSpInfo)

            Return strBlder.ToString

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' SP文字列取得
    ''' </summary>
    ''' <param name="pSpNum"></param>
    ''' <param name="pSymbol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getSPinfo(ByVal pSpNum As Integer, ByVal pSymbol As String) As String
        Try
            ' Puts " SP" between the symbol and the number: getSPinfo(2, "R") gives "R SP2", and
            ' an empty symbol gives " SP2" with a leading space.
            Return pSymbol & " SP" & pSpNum.ToString
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' ユーザーレジストリ オブジェクト事前準備
    ''' </summary>
    ''' <param name="subkey">レジストリ サブキー値</param>
    ''' <returns>レジストリ オブジェクト</returns>
    ''' <remarks></remarks>
    Public Function getUserRegistory(ByVal subkey As String, Optional pSystemName As String = "") As Microsoft.Win32.RegistryKey

        Dim keyValue As String = String.Empty

        Try

            ' Example: ProductionName "P", SystemName "S" and subkey "Grid" give
            ' Software\P\S\Grid; passing pSystemName "Q" gives Software\P\Q\Grid instead.
            keyValue = REG_KEY & "\" & vProductionName & "\"

            ' Nothing also counts as empty here, because Visual Basic string comparison treats
            ' Nothing and String.Empty as equal.
            If (pSystemName = String.Empty) Then
                keyValue = keyValue & vSystemName
            Else
                keyValue = keyValue & pSystemName
            End If

            ' A Nothing subkey stops the path at the system-name level.
            If subkey IsNot Nothing Then
                keyValue = keyValue & "\" & subkey
            End If

            ' CreateSubKey opens the key with write access and creates any missing levels; the
            ' caller owns the returned key and must dispose it.
            Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey(keyValue)
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' レジストリから指定Keyの付随するValueを取得する
    ''' </summary>
    ''' <param name="pRegPath">キー値サブフォルダを含むパス</param>
    ''' <param name="pKeyName">キー値</param>
    ''' <param name="pDefaultValue">デフォルト値</param>
    ''' <returns>取得value 数値</returns>
    ''' <remarks></remarks>
    Public Function getRegistryData(ByVal pRegPath As String, ByVal pKeyName As String, pDefaultValue As Integer) As Integer

        Try
            ' Each read opens and disposes its own key, and because it goes through CreateSubKey,
            ' a missing key path is created even by a read.
            Using regkey As Microsoft.Win32.RegistryKey = getUserRegistory(pRegPath)
                ' The default is returned when the value name is absent. Values written by
                ' setRegistryData are strings, which CInt converts, so "3" becomes 3; a
                ' non-numeric string throws.
                Return CInt(regkey.GetValue(pKeyName, pDefaultValue))
            End Using
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' レジストリから指定Keyの付随するValueを更新する
    ''' </summary>
    ''' <param name="pRegPath">キー値サブフォルダを含むパス</param>
    ''' <param name="pKeyName">キー値</param>
    ''' <param name="pValue">段数値</param>
    ''' <remarks></remarks>
    Public Sub setRegistryData(ByVal pRegPath As String, ByVal pKeyName As String, pValue As Integer)

        Try
            Using regkey As Microsoft.Win32.RegistryKey = getUserRegistory(pRegPath)
                ' Written as REG_SZ text, not DWORD, so 7 is stored as "7"; getRegistryData
                ' reverses this with CInt.
                regkey.SetValue(pKeyName, pValue.ToString, RegistryValueKind.String)
            End Using
        Catch ex As Exception
            Throw ex
        End Try

    End Sub


End Class
