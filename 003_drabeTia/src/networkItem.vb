' Wraps a WebClient so that a caller on the UI thread can download a file as if it were a blocking
' call. download starts DownloadFileAsync and pumps the message queue until
' onDownloadFileCompleted or DownloadQuit moves the shared status away from Progress. The progress
' handler forwards a percentage text to dbItems.frmUtil.showStatusMessage. A download that ends in
' any state other than Completed has its target file deleted. The two Shared functions stand
' apart: one reads the domain or workgroup name through WMI, the other resolves a host name to
' address text.
Imports System.Management
Imports System.Net
Imports System.ComponentModel

''' <summary>
''' ネットワーク関連のメソッドを集めたクラス
''' </summary>
''' <remarks></remarks>
Public Class networkItem

    ''' <summary>
    ''' download waits while the status is Progress; any other value ends the wait.
    ''' </summary>
    Public Enum DOWNLOAD_STATUS As Integer
        NotWork = 0
        Progress = 1
        Canceled = 2
        Completed = 3
        NotFoundError = 11
        GeneralError = 99
    End Enum

    Private vDownloadStatus As DOWNLOAD_STATUS = DOWNLOAD_STATUS.NotWork
    Private vDownloadMessage As String = String.Empty
    Private vLabel As Object = Nothing
    Private vIsQuit As Boolean = False
    Private wc As WebClient = Nothing
    ''' <summary>
    ''' Set only when a download fails with an error; a new download does not clear it.
    ''' </summary>
    Private vDownloadException As Exception = Nothing

    ''' <summary>
    ''' ダウンロード状態
    ''' </summary>
    Public ReadOnly Property DownloadStatus As DOWNLOAD_STATUS
        Get
            Return vDownloadStatus
        End Get
    End Property

    ''' <summary>
    ''' 進捗表示メッセージ
    ''' </summary>
    Public Property DownloadMessage As String
        Get
            Return vDownloadMessage
        End Get
        Set(ByVal value As String)
            vDownloadMessage = value
        End Set
    End Property

    ''' <summary>
    ''' ダウンロード時に発生した例外
    ''' </summary>
    Public ReadOnly Property DownloadException As Exception
        Get
            Return vDownloadException
        End Get
    End Property

    ''' <summary>
    ''' ワークグループ取得メソッド
    ''' </summary>
    ''' <returns>現在のワークグループ</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMyWorkGroup() As String

        Dim strQuery As String
        Dim searcher As ManagementObjectSearcher
        strQuery = "SELECT PartOfDomain, Domain FROM Win32_ComputerSystem"

        searcher = New ManagementObjectSearcher(strQuery)

        ' Returns on the first row with its Domain value, whichever value PartOfDomain holds; only
        ' an empty result gives the fixed text.
        For Each o As ManagementBaseObject In searcher.Get()
            If CType(o("PartOfDomain"), Boolean) = True Then
                Return o("Domain").ToString()
            Else
                Return o("Domain").ToString()
            End If
        Next

        Return "Workgroup"

    End Function

    ''' <summary>
    ''' ホスト名からIPアドレスを取得するメソッド (IPアドレスがXX.XX.XX.XXの形の場合のみ取得する)
    ''' </summary>
    ''' <param name="pHostname"></param>
    ''' <returns>Hostnameに対応するIPアドレス (X.X.X.Xの形の場合) </returns>
    ''' <remarks></remarks>
    Public Shared Function getIPaddressByHostname(ByVal pHostname As String) As String

        Dim ipList As IPAddress()
        Dim resultIP As String = String.Empty
        Dim idx As Integer = 0

        Try
            ipList = Dns.GetHostAddresses(pHostname)

            ' Each match overwrites the last, so the last address whose text has a dot after its
            ' first character wins. If none matches, or resolution throws, the empty string is
            ' returned.
            For idx = 0 To ipList.Length - 1
                If ipList(idx).ToString.IndexOf(".") > 0 Then
                    resultIP = ipList(idx).ToString
                End If
            Next

            Return resultIP
        Catch ex As Exception
            Return resultIP
        End Try

    End Function

    ''' <summary>
    ''' download メソッド
    ''' </summary>
    ''' <param name="pNetPath">ダウンロード元URL</param>
    ''' <param name="pLocalPath">ダウンロード先パス</param>
    ''' <param name="pLabel">進捗表示 Label コントロール</param>
    ''' <param name="pMessage">進捗 Label の表示メッセージ</param>
    ''' <remarks></remarks>
    Public Sub download(ByVal pNetPath As String, ByVal pLocalPath As String, Optional ByVal pLabel As Object = Nothing, Optional ByVal pMessage As String = "")

        ' The handlers share wc, vLabel and vDownloadMessage; because DoEvents lets other UI code
        ' run during the wait, a second call on the same instance would replace them.
        wc = New WebClient()

        AddHandler wc.DownloadFileCompleted, AddressOf onDownloadFileCompleted
        AddHandler wc.DownloadProgressChanged, AddressOf onDownloadProgressChanged

        vLabel = pLabel
        vDownloadMessage = pMessage

        vDownloadStatus = DOWNLOAD_STATUS.Progress

        wc.DownloadFileAsync(New Uri(pNetPath), pLocalPath)

        ' WebClient raises its events through the caller's synchronization context, so on a UI
        ' thread the completion arrives only while this loop keeps processing messages.
        Do While vDownloadStatus = DOWNLOAD_STATUS.Progress
            'ｺｺをﾀｯﾌﾟらせないことが重要！！！
            Application.DoEvents()
        Loop
        wc.Dispose()

        ' ダウンロード未完了なら、ファイルが作成されていればファイルを削除しておく。
        If Not (vDownloadStatus = DOWNLOAD_STATUS.Completed) Then
            If System.IO.File.Exists(pLocalPath) Then
                Try
                    System.IO.File.Delete(pLocalPath)
                Catch ex As Exception

                End Try

            End If
        End If

    End Sub

    Private Sub onDownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)

        ' A cancelled download may also carry an error; it counts as cancelled.
        If e.Error Is Nothing OrElse e.Cancelled Then
            If e.Cancelled Then
                vDownloadStatus = DOWNLOAD_STATUS.Canceled
            Else
                vDownloadStatus = DOWNLOAD_STATUS.Completed
            End If
        Else
            vDownloadException = e.Error
            ' IndexOf must be above 0, so a message that starts with 404 gives GeneralError, while
            ' one with 404 later in the text gives NotFoundError.
            If e.Error.Message.IndexOf("404") > 0 Then
                ' 404 エラー指定の場合は、見つからない前提として後続の処理を止め、他の処理を実施できるようダウンロード状態に反映させる。
                vDownloadStatus = DOWNLOAD_STATUS.NotFoundError
            Else
                vDownloadStatus = DOWNLOAD_STATUS.GeneralError
            End If
        End If
    End Sub

    Private Sub onDownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

        ' Display errors are swallowed so they cannot interrupt the transfer.
        Try

            '進捗状況を表示
            If vLabel IsNot Nothing Then
                ' The text is the message followed by the percent: a message of "Loading " at 42
                ' gives "Loading 42%".
                dbItems.frmUtil.showStatusMessage(vDownloadMessage + e.ProgressPercentage.ToString + "%", vLabel)
            End If

            Application.DoEvents()

        Catch ex As Exception

        End Try

    End Sub

    Public Sub DownloadQuit()
        Try
            vIsQuit = True
            wc.CancelAsync()
            wc.Dispose()
            ' Setting Canceled here ends the wait loop in download at once. If no download was
            ' started, wc is Nothing, and the error is swallowed before the status changes.
            vDownloadStatus = DOWNLOAD_STATUS.Canceled
        Catch ex As Exception

        End Try
    End Sub

End Class
