<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class lsListView
    Inherits System.Windows.Forms.ListView

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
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

    '注意: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.View = System.Windows.Forms.View.Details
        Me.FullRowSelect = True
        Me.HideSelection = False
        Me.GridLines = True
        vLastWidth = Me.Width
    End Sub

End Class
