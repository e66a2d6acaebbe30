<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.lbl = New System.Windows.Forms.Label
        Me.pBarAll = New System.Windows.Forms.ProgressBar
        Me.pBarSection = New System.Windows.Forms.ProgressBar
        Me.ss = New System.Windows.Forms.StatusStrip
        Me.tsl = New System.Windows.Forms.ToolStripStatusLabel
        Me.tsl2 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ss.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbl
        '
        Me.lbl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbl.Location = New System.Drawing.Point(0, 0)
        Me.lbl.Name = "lbl"
        Me.lbl.Size = New System.Drawing.Size(448, 66)
        Me.lbl.TabIndex = 2
        Me.lbl.Text = "データベースの設定中です。お待ちください..."
        Me.lbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pBarAll
        '
        Me.pBarAll.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pBarAll.Location = New System.Drawing.Point(0, 66)
        Me.pBarAll.Name = "pBarAll"
        Me.pBarAll.Size = New System.Drawing.Size(448, 8)
        Me.pBarAll.Step = 1
        Me.pBarAll.TabIndex = 3
        '
        'pBarSection
        '
        Me.pBarSection.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pBarSection.Location = New System.Drawing.Point(0, 74)
        Me.pBarSection.Name = "pBarSection"
        Me.pBarSection.Size = New System.Drawing.Size(448, 8)
        Me.pBarSection.TabIndex = 4
        '
        'ss
        '
        Me.ss.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsl, Me.tsl2})
        Me.ss.Location = New System.Drawing.Point(0, 82)
        Me.ss.Name = "ss"
        Me.ss.Size = New System.Drawing.Size(448, 22)
        Me.ss.TabIndex = 5
        Me.ss.Text = "StatusStrip1"
        '
        'tsl
        '
        Me.tsl.Name = "tsl"
        Me.tsl.Size = New System.Drawing.Size(0, 17)
        '
        'tsl2
        '
        Me.tsl2.Name = "tsl2"
        Me.tsl2.Size = New System.Drawing.Size(433, 17)
        Me.tsl2.Spring = True
        Me.tsl2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(448, 104)
        Me.ControlBox = False
        Me.Controls.Add(Me.lbl)
        Me.Controls.Add(Me.pBarAll)
        Me.Controls.Add(Me.pBarSection)
        Me.Controls.Add(Me.ss)
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Me.Font = New System.Drawing.Font("Meiryo UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MinimumSize = New System.Drawing.Size(458, 120)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ｅトレ・ｅジャッジ データ設定"
        Me.ss.ResumeLayout(False)
        Me.ss.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbl As System.Windows.Forms.Label
    Friend WithEvents pBarAll As System.Windows.Forms.ProgressBar
    Friend WithEvents pBarSection As System.Windows.Forms.ProgressBar
    Friend WithEvents ss As System.Windows.Forms.StatusStrip
    Friend WithEvents tsl As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsl2 As System.Windows.Forms.ToolStripStatusLabel
End Class
