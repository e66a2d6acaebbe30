''' <summary>
''' 全選択・全解除コントロール
''' </summary>
''' <remarks></remarks>
Public Class lsSelectAllButton
    Inherits lsFlatButton

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' ListView への参照
    ''' </summary>
    ''' <value>ListView への参照</value>
    ''' <returns>ListView への参照</returns>
    ''' <remarks></remarks>
    Private vListView As ListView
    ''' <summary>
    ''' Target list; while it is Nothing, a click does nothing.
    ''' </summary>
    Public Property ListView As ListView
        Get
            Return vListView
        End Get
        Set(value As ListView)
            vListView = value
        End Set
    End Property

    ''' <summary>
    ''' クリック時に実行する動作モード
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CLICK_MODE As Integer
        AllSelect = 0
        AllClear = 1
    End Enum

    ''' <summary>
    ''' クリック時に実行する動作（全選択or全解除）の設定
    ''' </summary>
    ''' <value>CLICK_MODE</value>
    ''' <returns>CLICK_MODE</returns>
    ''' <remarks></remarks>
    Private vClickMode As CLICK_MODE
    ''' <summary>
    ''' The field starts at 0, so a new button selects all until ClickMode is changed.
    ''' </summary>
    Public Property ClickMode As CLICK_MODE
        Get
            Return vClickMode
        End Get
        Set(value As CLICK_MODE)
            vClickMode = value
        End Set
    End Property

    ''' <summary>
    ''' クリックイベントをキャッチしてListViewをAll選択・Allクリアする
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub lsSelectAllButton_Click(sender As System.Object, e As System.EventArgs) Handles Me.Click

        ' Declared outside the Try so that the Finally block can restore the cursor on the same
        ' form.
        Dim wForm As Form = Nothing

        Try

            'ListView設定が空なら終了
            If vListView Is Nothing Then Exit Sub

            'カレントListViewコントロールがlsListViewならsetAllCheck処理へ
            If TypeOf vListView Is lsListView Then

                ' An lsListView handles the whole operation through setAllCheck, passing True for
                ' AllSelect and False for AllClear; the wait cursor and BeginUpdate are skipped on
                ' this path.
                CType(vListView, lsListView).setAllCheck(vClickMode = CLICK_MODE.AllSelect)

            Else

                'ListView設定がある場合　マウスカーソルを 砂時計 にする ※処理が重い場合の事を考慮
                wForm = Me.getParentForm(Me)
                ' Finally later sets the cursor to Default, whatever it was before the click.
                If wForm IsNot Nothing Then wForm.Cursor = Cursors.WaitCursor

                ' Without check boxes no item changes, but the wait cursor is still set and then
                ' reset.
                If vListView.CheckBoxes Then

                    ' Errors while checking items are swallowed, and Finally always pairs the
                    ' BeginUpdate with EndUpdate so the list resumes drawing.
                    Try

                        '画面表示を維持
                        vListView.BeginUpdate()

                        'For Eachでチェックをループ
                        For Each wk As ListViewItem In vListView.Items
                            ' Each assignment can raise the list's ItemCheck and ItemChecked
                            ' events once per item.
                            wk.Checked = (vClickMode = CLICK_MODE.AllSelect)
                        Next

                    Catch ex As Exception
                        ' 処理しない

                    Finally

                        '画面表示を開始
                        vListView.EndUpdate()

                    End Try

                End If

            End If

        Catch ex As Exception

            ' Any exception, including one thrown by setAllCheck, ends the click silently.
            Exit Sub

        Finally

            'ListView設定がある場合　マウスカーソルを元に戻す
            If vListView IsNot Nothing Then
                If wForm IsNot Nothing Then wForm.Cursor = Cursors.Default
            End If

        End Try

    End Sub

    ''' <summary>
    ''' フォームオブジェクト取得
    ''' </summary>
    ''' <returns>フォームオブジェクト　Nothing以外ならば</returns>
    ''' <remarks></remarks>
    Private Function getParentForm(ByVal pControl As Windows.Forms.Control) As Windows.Forms.Form
        Try
            ' TopLevelControl is Nothing for a button that is not yet on any parent; TypeOf is
            ' then False and Nothing is returned.
            If TypeOf pControl.TopLevelControl Is Form Then
                Return CType(pControl.TopLevelControl, Windows.Forms.Form)
            End If
            Return Nothing
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
