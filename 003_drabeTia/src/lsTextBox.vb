''' <summary>
''' On Enter the whole text is selected while IsFocusAndSelection is True (the default), so typing
''' replaces the old entry. With IsFocusNextByEnter, Return moves to the next tab stop and
''' Shift+Return to the previous one. A Parent is required.
''' </summary>
Public Class lsTextBox
    Inherits System.Windows.Forms.TextBox

    Private vIsFocusNextByEnter As Boolean = False
    Private vIsInputRequired As Boolean = False
    Private vRequiredBackColor As Color = System.Drawing.Color.MistyRose
    ''' <summary>
    ''' Kept as a KnownColor so the non-required shade follows the system Window colour.
    ''' </summary>
    Private vNotRequiredBackColor As System.Drawing.KnownColor = System.Drawing.KnownColor.Window

    Private vIsFocusAndSelection As Boolean = True

    ''' <summary>
    ''' リターンキー押下時次の項目へフォーカスするかどうかを取得または設定します。
    ''' </summary>
    ''' <value>リターンキー押下時次の項目へフォーカスする場合　True　設定する。</value>
    ''' <returns>リターンキー押下時次の項目へフォーカスする場合　True</returns>
    ''' <remarks></remarks>
    Public Property IsFocusNextByEnter As Boolean
        Get
            Return vIsFocusNextByEnter
        End Get
        Set(ByVal value As Boolean)
            vIsFocusNextByEnter = value
        End Set
    End Property

    ''' <summary>
    ''' 入力が必須かどうかを取得または設定します。
    ''' </summary>
    ''' <value>入力必須なら　True</value>
    ''' <returns>入力必須なら　True</returns>
    ''' <remarks></remarks>
    Public Property IsInputRequired As Boolean
        Get
            Return vIsInputRequired
        End Get
        Set(ByVal value As Boolean)
            vIsInputRequired = value
            ' BackColor changes only here. Later changes to either colour property show only after
            ' this property is set again.
            If vIsInputRequired Then
                Me.BackColor = vRequiredBackColor
            Else
                Me.BackColor = Color.FromKnownColor(vNotRequiredBackColor)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read only when IsInputRequired is next set to True.
    ''' </summary>
    Public Property RequiredBackColor As Color
        Get
            Return vRequiredBackColor
        End Get
        Set(ByVal value As Color)
            vRequiredBackColor = value
        End Set
    End Property

    Public Property NotRequiredBackColor As KnownColor
        Get
            Return vNotRequiredBackColor
        End Get
        Set(ByVal value As KnownColor)
            vNotRequiredBackColor = value
        End Set
    End Property

    Public Property IsFocusAndSelection As Boolean
        Get
            Return vIsFocusAndSelection
        End Get
        Set(ByVal value As Boolean)
            vIsFocusAndSelection = value
        End Set
    End Property

    '--------------------------------------------------------------------------------
    '　機能：イベント[Enter]
    '　引数：sender　       IN:イベント発生オブジェクト
    '　　　：e              IN:イベント引数
    '　戻値：なし
    '--------------------------------------------------------------------------------
    Private Sub lsTextBox_Enter(sender As Object, e As System.EventArgs) Handles Me.Enter
        ' コントロール内のテキストを全選択する
        If vIsFocusAndSelection Then Me.SelectAll()
    End Sub

    '--------------------------------------------------------------------------------
    '　機能：イベント[KeyDown]
    '　引数：sender　       IN:イベント発生オブジェクト
    '　　　：e              IN:イベント引数
    '　戻値：なし
    '--------------------------------------------------------------------------------
    Private Sub lsTextBox_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        'リターンキーならば
        If e.KeyCode = Keys.Return Then
            ' 改行プロパティがTrueの時
            If vIsFocusNextByEnter = True Then
                '次のコントロールへフォーカスを移動
                Me.Parent.SelectNextControl(Me, Not e.Shift, True, True, True)
            End If
        End If

    End Sub

End Class
