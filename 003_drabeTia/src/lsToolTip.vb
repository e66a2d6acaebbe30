Imports System.ComponentModel

''' <summary>
''' ツールチップコントロール拡張クラス
''' </summary>
''' <remarks></remarks>
Public Class lsToolTip
    Inherits System.Windows.Forms.ToolTip

    ''' <summary>
    ''' When set, this label mirrors each tooltip's text as it pops up.
    ''' </summary>
    Private vStatusLabel As ToolStripStatusLabel = Nothing

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Property StatusLabel As ToolStripStatusLabel
        Get
            Return vStatusLabel
        End Get
        Set(value As ToolStripStatusLabel)
            vStatusLabel = value
        End Set
    End Property

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Runs this class's parameterless constructor, so InitializeComponent precedes
        ' container.Add.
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

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' Runs on every Popup. GetToolTip gives an empty string for a control with no tip, which
    ''' clears the label. Any failure while updating the label is ignored.
    ''' </summary>
    Private Sub lsToolTip_Popup(sender As Object, e As System.Windows.Forms.PopupEventArgs) Handles Me.Popup

        Try

            'ステータスラベルの設定があればツールチップのメッセージを設定
            If vStatusLabel IsNot Nothing Then vStatusLabel.Text = MyBase.GetToolTip(e.AssociatedControl)

        Catch ex As Exception
            Exit Sub
        End Try

    End Sub

End Class
