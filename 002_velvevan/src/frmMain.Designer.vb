<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.ss = New System.Windows.Forms.StatusStrip()
        Me.pBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.tsl = New System.Windows.Forms.ToolStripStatusLabel()
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.ss.SuspendLayout()
        Me.pnlStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(522, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "ｅトレ・ｅジャッジをセットアップしています。しばらくお待ちください..."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblInfo
        '
        Me.lblInfo.BackColor = System.Drawing.Color.White
        Me.lblInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblInfo.Location = New System.Drawing.Point(10, 10)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(502, 151)
        Me.lblInfo.TabIndex = 0
        '
        'ss
        '
        Me.ss.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.pBar, Me.tsl})
        Me.ss.Location = New System.Drawing.Point(0, 194)
        Me.ss.Name = "ss"
        Me.ss.Size = New System.Drawing.Size(522, 22)
        Me.ss.TabIndex = 1
        Me.ss.Text = "StatusStrip1"
        '
        'pBar
        '
        Me.pBar.ForeColor = System.Drawing.Color.RoyalBlue
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(100, 16)
        '
        'tsl
        '
        Me.tsl.Name = "tsl"
        Me.tsl.Size = New System.Drawing.Size(0, 17)
        '
        'pnlStatus
        '
        Me.pnlStatus.Controls.Add(Me.lblInfo)
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlStatus.Location = New System.Drawing.Point(0, 23)
        Me.pnlStatus.Name = "pnlStatus"
        Me.pnlStatus.Padding = New System.Windows.Forms.Padding(10)
        Me.pnlStatus.Size = New System.Drawing.Size(522, 171)
        Me.pnlStatus.TabIndex = 2
        '
        'frmMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(522, 216)
        Me.Controls.Add(Me.pnlStatus)
        Me.Controls.Add(Me.ss)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Meiryo UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ｅトレ・ｅジャッジ セットアップ"
        Me.ss.ResumeLayout(False)
        Me.ss.PerformLayout()
        Me.pnlStatus.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents ss As System.Windows.Forms.StatusStrip
    Friend WithEvents pBar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents tsl As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel

End Class
