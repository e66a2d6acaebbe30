''' <summary>
''' A flat image button that shows the mouse-over image when the pointer enters or the control gets
''' focus. It shows the leaved image when the pointer or focus leaves. The constructor clears the
''' hover and press colours and the border, and control creation forces the flat style and shows the
''' leaved image first.
''' </summary>
<System.Drawing.ToolboxBitmap("E:\documents\90-tools\icons\VistaICO_Toolbar_Icons\ICO\Connected.ico")> _
Public Class lsImageButton
    Inherits lsFlatButton

#Region "プロパティ"

    Private vLeavedImage As Drawing.Image = Nothing
    Private vMouseOverImage As Drawing.Image = Nothing

    Public Property lsLeavedImage() As Drawing.Image
        Get
            Return vLeavedImage
        End Get
        Set(ByVal value As Drawing.Image)
            vLeavedImage = value
        End Set
    End Property

    Public Property lsMouseOverImage() As Drawing.Image
        Get
            Return vMouseOverImage
        End Get
        Set(ByVal value As Drawing.Image)
            vMouseOverImage = value
        End Set
    End Property

    '他に画像タブがあるので基底のタブ関連の表示は抑止する
    Protected Overrides ReadOnly Property ShowFocusCues() As Boolean
        Get
            ' Focus rectangles are never drawn, whatever the base would choose.
            Return False
        End Get
    End Property

    '他に画像タブがあるので基底のタブ関連の表示を抑止するために表示テキストを決して持たせない
    Public Overrides Property Text() As String
        Get
            ' Reading Text always gives an empty string, while the setter still stores the value
            ' in the base.
            Return String.Empty
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' A Nothing image simply leaves the button blank. Any exception from assigning Image is
    ''' swallowed.
    ''' </summary>
    Private Sub setImage(ByVal isMouseOver As Boolean)
        Try
            If isMouseOver Then
                Me.Image = vMouseOverImage
            Else
                Me.Image = vLeavedImage
            End If

        Catch ex As Exception
            '画像のダブり
        End Try
    End Sub

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' Clearing Opaque lets the base paint the background behind the image.
        Me.SetStyle(System.Windows.Forms.ControlStyles.Opaque, False)
        Me.FlatAppearance.MouseDownBackColor = Nothing
        Me.FlatAppearance.MouseOverBackColor = Nothing
        Me.FlatAppearance.BorderSize = 0
    End Sub

    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()

        ' Flat style is applied here as well as in the constructor's settings, so FlatAppearance
        ' takes effect once the control exists.
        Me.FlatStyle = System.Windows.Forms.FlatStyle.Flat

        Me.setImage(False)

    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        MyBase.OnMouseEnter(e)
        setImage(True)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)
        setImage(False)
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)
        setImage(True)
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        setImage(False)
    End Sub

End Class
