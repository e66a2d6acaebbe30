''' <summary>
''' A button drawn flat whose one-pixel border color follows keyboard focus. The constructor makes
''' it Flat with a White border. OnEnter then paints the border with the active color and OnLeave
''' restores the initial color. Both colors live in two fields that the properties expose and the
''' focus overrides read.
''' </summary>
<System.Drawing.ToolboxBitmap("E:\documents\90-tools\icons\VistaICO_Toolbar_Icons\ICO\Connected.ico")> _
Public Class lsFlatButton
    Inherits System.Windows.Forms.Button

#Region "プロパティ"
    ''' <summary>
    ''' Defaults to DarkOrange and is read only in OnEnter, so a new value shows at the next focus
    ''' entry.
    ''' </summary>
    Private vActiveFlatBorderColor As Drawing.Color = Drawing.Color.DarkOrange
    ''' <summary>
    ''' The default White matches the border the constructor sets, so with default colors the first
    ''' Leave changes nothing visible.
    ''' </summary>
    Private vInitialFlatBorderColor As Drawing.Color = Drawing.Color.White


    Public Property ActiveFlatBorderColor() As Drawing.Color
        Get
            Return vActiveFlatBorderColor
        End Get
        Set(ByVal value As Drawing.Color)
            ' Only stores the color, so a button that already has focus keeps its old border until
            ' focus re-enters.
            vActiveFlatBorderColor = value
        End Set
    End Property

    Public Property InitialFlatBorderColor() As Drawing.Color
        Get
            Return vInitialFlatBorderColor
        End Get
        Set(ByVal value As Drawing.Color)
            vInitialFlatBorderColor = value
        End Set
    End Property

#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' The border starts White, not InitialFlatBorderColor. That value is first applied on Leave.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        '既に設定されていたであろう値
        Me.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Text = "lsFlatButton"

        Me.AutoSize = False
        ' Replaces the Popup set above, so the button is always Flat after construction.
        Me.FlatStyle = Windows.Forms.FlatStyle.Flat
        Me.FlatAppearance.BorderSize = 1
        Me.FlatAppearance.BorderColor = Drawing.Color.White
        Me.Cursor = Windows.Forms.Cursors.Hand
        Me.TextAlign = Drawing.ContentAlignment.MiddleCenter

    End Sub

#End Region

#Region "イベントオーバーライド"

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)
        Try
            ' Border colors change only while FlatStyle is Flat, and only when the color differs.
            If Me.FlatStyle = Windows.Forms.FlatStyle.Flat AndAlso Me.FlatAppearance.BorderColor <> Me.vActiveFlatBorderColor Then
                Me.FlatAppearance.BorderColor = Me.vActiveFlatBorderColor
            End If

        Catch ex As Exception
            'ダイアログのEnterでこの句が実行されるとExceptionになる

        End Try
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        ' If FlatStyle is later changed to Popup, for example, this test fails and the border
        ' keeps whatever color it last had.
        If Me.FlatStyle = Windows.Forms.FlatStyle.Flat AndAlso Me.FlatAppearance.BorderColor <> Me.vInitialFlatBorderColor Then
            Me.FlatAppearance.BorderColor = Me.vInitialFlatBorderColor
        End If
    End Sub
#End Region

End Class
