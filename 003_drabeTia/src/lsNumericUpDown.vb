''' <summary>
''' A NumericUpDown that selects its whole text when it gains focus, using Select(0, Text.Length),
''' so typing replaces the old value. When IsFocusNextByEnter is on, Return moves focus to the next
''' tab stop and Shift+Return to the previous one, through Parent.SelectNextControl, so the control
''' needs a Parent. IsInputRequired paints the back color from RequiredBackColor or
''' NotRequiredBackColor only at the moment it is set, so both colors must be set before it to take
''' effect.
''' </summary>
<System.Drawing.ToolboxBitmap("E:\documents\90-tools\icons\VistaICO_Toolbar_Icons\ICO\Connected.ico")> _
Public Class lsNumericUpDown
    Inherits System.Windows.Forms.NumericUpDown

    ''' <summary>
    ''' Off by default, so Return does nothing special until it is turned on.
    ''' </summary>
    Private vIsFocusNextByEnter As Boolean = False
    Private vIsInputRequired As Boolean = False
    ''' <summary>
    ''' Back color for required input; only the IsInputRequired setter reads it.
    ''' </summary>
    Private vRequiredBackColor As Color = System.Drawing.Color.MistyRose
    ''' <summary>
    ''' Kept as a KnownColor and turned into a Color with Color.FromKnownColor when applied, so the
    ''' default resolves to the system window color.
    ''' </summary>
    Private vNotRequiredBackColor As System.Drawing.KnownColor = System.Drawing.KnownColor.Window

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
            ' Both branches overwrite any BackColor assigned earlier in the designer or in code.
            If vIsInputRequired Then
                Me.BackColor = vRequiredBackColor
            Else
                Me.BackColor = Color.FromKnownColor(vNotRequiredBackColor)
            End If
        End Set
    End Property

    Public Property RequiredBackColor As Color
        Get
            Return vRequiredBackColor
        End Get
        Set(ByVal value As Color)
            ' Changing this does not repaint the control; the new color appears only when
            ' IsInputRequired is next set to True.
            vRequiredBackColor = value
        End Set
    End Property

    Public Property NotRequiredBackColor As KnownColor
        Get
            Return vNotRequiredBackColor
        End Get
        Set(ByVal value As KnownColor)
            ' Takes effect only when IsInputRequired is next set to False.
            vNotRequiredBackColor = value
        End Set
    End Property

    '--------------------------------------------------------------------------------
    '　機能：イベント[Enter]
    '　引数：sender　       IN:イベント発生オブジェクト
    '　　　：e              IN:イベント引数
    '　戻値：なし
    '--------------------------------------------------------------------------------
    Private Sub lsNumericUpDown_Enter(sender As Object, e As System.EventArgs) Handles Me.Enter
        ' コントロール内のテキストを全選択する
        'NumericUpDownの動作がおかしい為独自実装にて対応
        Me.Select(0, Me.Text.Length)
    End Sub

    '--------------------------------------------------------------------------------
    '　機能：イベント[KeyDown]
    '　引数：sender　       IN:イベント発生オブジェクト
    '　　　：e              IN:イベント引数
    '　戻値：なし
    '--------------------------------------------------------------------------------
    Private Sub lsNumericUpDown_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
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
