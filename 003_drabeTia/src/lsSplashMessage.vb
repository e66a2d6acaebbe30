Public Class lsSplashMessage

    Private Const START_TRANSPARENT As Integer = 50

    Private vMessage As String = String.Empty
    Public Property Message() As String
        Get
            Return vMessage
        End Get
        Set(ByVal value As String)
            vMessage = value
        End Set
    End Property

    Private vIsRunning As Boolean = False
    Private vCount As Integer = 0

    ''' <summary>
    ''' -------------------------------------------------------------------------------
    ''' 機能　：表示時処理
    ''' 返り値：なし
    ''' 機能説明：表示時の処理
    ''' 備　考：
    ''' 引　数：
    '''         sender  × I :送信元
    '''         e       × I :イベント
    ''' -------------------------------------------------------------------------------
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lsSplashMessage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Message is copied to the label only here, so it must be set before the form loads.
        Try
            'フォームロード時の処理
            lblMessage.Text = vMessage

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' -------------------------------------------------------------------------------
    ''' 機能　：アイドル時の処理
    ''' 返り値：なし
    ''' 機能説明：アイドル時の処理
    ''' 備　考：
    ''' 引　数：
    '''         sender  × I :送信元
    '''         e       × I :イベント
    ''' -------------------------------------------------------------------------------
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub onIdle(sender As Object, e As EventArgs)
        ' vIsRunning keeps repeated idle calls from restarting the timer.
        If vIsRunning = False Then
            tim.Start()
            vIsRunning = True
        End If
    End Sub

    ''' <summary>
    ''' -------------------------------------------------------------------------------
    ''' 機能　：タイマー実行時処理
    ''' 返り値：なし
    ''' 機能説明：タイマー実行時の処理
    ''' 備　考：
    ''' 引　数：
    '''         sender  × I :送信元
    '''         e       × I :イベント
    ''' -------------------------------------------------------------------------------
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tim_Tick(sender As Object, e As EventArgs) Handles tim.Tick
        Try
            ' Fading starts only after 36 ticks. At the 10 ms interval that is at least about 360
            ' ms of full display.
            If vCount > 35 Then

                If Me.Opacity <= 0.1 Then
                    Me.Close()

                Else
                    ' Each tick lowers opacity by 0.1, so from 1.0 the form closes after about ten
                    ' more ticks.
                    Me.Opacity = Me.Opacity - 0.1

                End If
            End If

            vCount += 1
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' -------------------------------------------------------------------------------
    ''' 機能　：クリック処理
    ''' 返り値：なし
    ''' 機能説明：クリックされた時の処理
    ''' 備　考：
    ''' 引　数：
    '''         sender  × I :送信元
    '''         e       × I :イベント
    ''' -------------------------------------------------------------------------------
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lblMessage_Click(sender As Object, e As EventArgs) Handles lblMessage.Click
        ' Clicks close the form only once the timer has started.
        If vIsRunning Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' -------------------------------------------------------------------------------
    ''' 機能　：表示完了時処理
    ''' 返り値：なし
    ''' 機能説明：表示完了時の処理・終了時間をタイマーで設定する
    ''' 備　考：
    ''' 引　数：
    '''         sender  × I :送信元
    '''         e       × I :イベント
    ''' -------------------------------------------------------------------------------
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub lsSplashMessage_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' The timer starts once the form is first shown, so the display time counts from when it
        ' becomes visible.
        tim.Start()
        vIsRunning = True
    End Sub
End Class
