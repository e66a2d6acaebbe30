''' <summary>
''' サブフォーム表示ボタンコントロール
''' </summary>
''' <remarks></remarks>
<System.Drawing.ToolboxBitmap("E:\documents\90-tools\icons\VistaICO_Toolbar_Icons\ICO\Connected.ico")> _
Public Class lsReferButton
    Inherits lsFlatButton

    ''' <summary>
    ''' Default caption; the Text getter returns this field, not the base control's text.
    ''' </summary>
    Private vText As String = "参照"
    Private vTextBox As TextBox = Nothing
    Private vDialog As CommonDialog = Nothing

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Chains to the parameterless constructor so InitializeComponent runs before the button is
        ' added to the designer container.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' テキストプロパティ
    ''' </summary>
    ''' <value>文字列</value>
    ''' <returns>文字列</returns>
    ''' <remarks></remarks>
    Public Overrides Property Text As String
        Get
            Return vText
        End Get
        Set(value As String)
            ' Both the field and the base are updated, so the drawn caption and the getter report
            ' the same string.
            vText = value
            MyBase.Text = value
        End Set
    End Property

    ''' <summary>
    ''' テキストボックスコントロール
    ''' </summary>
    ''' <value>テキストボックスコントロール</value>
    ''' <returns>テキストボックスコントロール</returns>
    ''' <remarks></remarks>
    Public Property TextBox As TextBox
        Get
            Return vTextBox
        End Get
        Set(value As TextBox)
            vTextBox = value
        End Set
    End Property

    ''' <summary>
    ''' ダイアログオブジェクト
    ''' </summary>
    ''' <value>ダイアログオブジェクト</value>
    ''' <returns>ダイアログオブジェクト</returns>
    ''' <remarks></remarks>
    Public Property Dialog As CommonDialog
        Get
            Return vDialog
        End Get
        Set(value As CommonDialog)
            vDialog = value
        End Set
    End Property

    ''' <summary>
    ''' Raises the normal Click first; then, only when both TextBox and Dialog are set, it shows the
    ''' dialog and on OK writes the chosen path into TextBox.
    ''' </summary>
    Protected Overrides Sub OnClick(e As System.EventArgs)

        ' Base Click handlers run before the dialog opens, so a handler can still assign TextBox
        ' or Dialog for this same click.
        MyBase.OnClick(e)

        Try
            'テキストボックスコントロールの設定が空なら終了
            If vTextBox Is Nothing Then Exit Sub
            'ダイアログインスタンスが空なら終了
            If vDialog Is Nothing Then Exit Sub

            ' ダイアログボックスを表示して、OK ボタンがクリックされた場合
            If vDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

                ' Only these three dialog types are read. Any other CommonDialog is still shown,
                ' but its result leaves the text box unchanged.
                If TypeOf vDialog Is OpenFileDialog Then

                    'ファイル名を取得してテキストボックスに反映
                    vTextBox.Text = CType(vDialog, OpenFileDialog).FileName

                ElseIf TypeOf vDialog Is SaveFileDialog Then

                    'ファイル名を取得してテキストボックスに反映
                    vTextBox.Text = CType(vDialog, SaveFileDialog).FileName

                ElseIf TypeOf vDialog Is FolderBrowserDialog Then

                    'フォルダパスを取得してテキストボックスに反映
                    vTextBox.Text = CType(vDialog, FolderBrowserDialog).SelectedPath

                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Class
