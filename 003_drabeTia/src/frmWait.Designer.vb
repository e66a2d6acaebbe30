<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWait
   Inherits System.Windows.Forms.Form

   'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

   'Windows フォーム デザイナで必要です。
   Private components As System.ComponentModel.IContainer

   'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
   'Windows フォーム デザイナを使用して変更できます。  
   'コード エディタを使って変更しないでください。
   <System.Diagnostics.DebuggerStepThrough()> _
   Private Sub InitializeComponent()
      Me.btnQuit = New System.Windows.Forms.Button
      Me.pBar = New System.Windows.Forms.ProgressBar
      Me.Label1 = New System.Windows.Forms.Label
      Me.SuspendLayout()
      '
      'btnQuit
      '
      Me.btnQuit.FlatStyle = System.Windows.Forms.FlatStyle.Popup
      Me.btnQuit.Location = New System.Drawing.Point(196, 70)
      Me.btnQuit.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
      Me.btnQuit.Name = "btnQuit"
      Me.btnQuit.Size = New System.Drawing.Size(87, 29)
      Me.btnQuit.TabIndex = 2
      Me.btnQuit.Text = "閉じる(&C)"
      Me.btnQuit.UseVisualStyleBackColor = True
      '
      'pBar
      '
      Me.pBar.Dock = System.Windows.Forms.DockStyle.Top
      Me.pBar.Location = New System.Drawing.Point(0, 52)
      Me.pBar.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
      Me.pBar.Name = "pBar"
      Me.pBar.Size = New System.Drawing.Size(295, 10)
      Me.pBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
      Me.pBar.TabIndex = 1
      '
      'Label1
      '
      Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
      Me.Label1.Font = New System.Drawing.Font("Meiryo UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
      Me.Label1.Location = New System.Drawing.Point(0, 0)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(295, 52)
      Me.Label1.TabIndex = 0
      Me.Label1.Text = "データ処理中です。しばらくお待ちください・・・"
      Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
      '
      'frmWait
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(295, 107)
      Me.ControlBox = False
      Me.Controls.Add(Me.btnQuit)
      Me.Controls.Add(Me.pBar)
      Me.Controls.Add(Me.Label1)
      Me.Font = New System.Drawing.Font("Meiryo UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
      Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
      Me.Name = "frmWait"
      Me.Opacity = 0.8
      Me.ShowInTaskbar = False
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
      Me.ResumeLayout(False)

   End Sub
   Friend WithEvents btnQuit As System.Windows.Forms.Button
   Friend WithEvents pBar As System.Windows.Forms.ProgressBar
   Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
