Namespace Rpg
Partial Class clsfrmMain
	Inherits System.Windows.Forms.Form

	'フォームが dispose をオーバーライドしてコンポーネント一覧をクリーンアップします。
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Windows フォーム デザイナで必要です。
	Private components As System.ComponentModel.IContainer
	Friend WithEvents fraStatus As System.Windows.Forms.GroupBox
	Friend WithEvents fraMain As System.Windows.Forms.Panel
	Friend WithEvents fraCharaBox As System.Windows.Forms.Panel
	Friend WithEvents fraMenu As System.Windows.Forms.Panel
	Friend WithEvents picMain As System.Windows.Forms.PictureBox
	Friend WithEvents fraDisp As System.Windows.Forms.Panel
	Friend WithEvents fraMsg As System.Windows.Forms.Panel
	Friend WithEvents lblMain As System.Windows.Forms.Label
	Friend WithEvents fraMenuS As System.Windows.Forms.Panel

	'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
	'Windows フォーム デザイナを使用して変更できます。  
	'コード エディタを使って変更しないでください。
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(clsfrmMain))
        Me.fraMain = New System.Windows.Forms.Panel
        Me.fraDisp = New System.Windows.Forms.Panel
        Me.fraStatus = New System.Windows.Forms.GroupBox
        Me.fraMenu = New System.Windows.Forms.Panel
        Me.fraMenuS = New System.Windows.Forms.Panel
        Me.picMain = New System.Windows.Forms.PictureBox
        Me.fraMsg = New System.Windows.Forms.Panel
        Me.lblMain = New System.Windows.Forms.Label
        Me.fraCharaBox = New System.Windows.Forms.Panel
        Me.fraMain.SuspendLayout()
        Me.fraDisp.SuspendLayout()
        Me.fraMsg.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraMain
        '
        Me.fraMain.Controls.AddRange(New System.Windows.Forms.Control() {Me.fraDisp, Me.fraMsg, Me.fraCharaBox})
        Me.fraMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fraMain.Name = "fraMain"
        Me.fraMain.Size = New System.Drawing.Size(416, 352)
        Me.fraMain.TabIndex = 0
        '
        'fraDisp
        '
        Me.fraDisp.Controls.AddRange(New System.Windows.Forms.Control() {Me.fraStatus, Me.fraMenu, Me.fraMenuS, Me.picMain})
        Me.fraDisp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fraDisp.Name = "fraDisp"
        Me.fraDisp.Size = New System.Drawing.Size(288, 288)
        Me.fraDisp.TabIndex = 4
        '
        'fraStatus
        '
        Me.fraStatus.BackColor = System.Drawing.Color.FromArgb(CType(255, Byte), CType(255, Byte), CType(192, Byte))
        Me.fraStatus.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.fraStatus.Location = New System.Drawing.Point(8, 8)
        Me.fraStatus.Name = "fraStatus"
        Me.fraStatus.Size = New System.Drawing.Size(272, 272)
        Me.fraStatus.TabIndex = 6
        Me.fraStatus.TabStop = False
        Me.fraStatus.Text = "ステータス"
        Me.fraStatus.Visible = False
        '
        'fraMenu
        '
        Me.fraMenu.BackColor = System.Drawing.Color.FromArgb(CType(255, Byte), CType(255, Byte), CType(192, Byte))
        Me.fraMenu.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.fraMenu.Location = New System.Drawing.Point(0, 208)
        Me.fraMenu.Name = "fraMenu"
        Me.fraMenu.Size = New System.Drawing.Size(96, 80)
        Me.fraMenu.TabIndex = 5
        '
        'fraMenuS
        '
        Me.fraMenuS.BackColor = System.Drawing.Color.FromArgb(CType(255, Byte), CType(255, Byte), CType(192, Byte))
        Me.fraMenuS.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.fraMenuS.Location = New System.Drawing.Point(96, 208)
        Me.fraMenuS.Name = "fraMenuS"
        Me.fraMenuS.Size = New System.Drawing.Size(96, 64)
        Me.fraMenuS.TabIndex = 4
        '
        'picMain
        '
        Me.picMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picMain.Name = "picMain"
        Me.picMain.Size = New System.Drawing.Size(288, 288)
        Me.picMain.TabIndex = 3
        Me.picMain.TabStop = False
        '
        'fraMsg
        '
        Me.fraMsg.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblMain})
        Me.fraMsg.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.fraMsg.Location = New System.Drawing.Point(0, 288)
        Me.fraMsg.Name = "fraMsg"
        Me.fraMsg.Size = New System.Drawing.Size(288, 64)
        Me.fraMsg.TabIndex = 5
        '
        'lblMain
        '
        Me.lblMain.BackColor = System.Drawing.Color.Green
        Me.lblMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMain.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblMain.ForeColor = System.Drawing.Color.White
        Me.lblMain.Name = "lblMain"
        Me.lblMain.Size = New System.Drawing.Size(288, 64)
        Me.lblMain.TabIndex = 0
        Me.lblMain.Text = "ゲームを最初から始めるか途中から始めるか選んで下さい。"
        '
        'fraCharaBox
        '
        Me.fraCharaBox.BackColor = System.Drawing.Color.Green
        Me.fraCharaBox.Dock = System.Windows.Forms.DockStyle.Right
        Me.fraCharaBox.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.fraCharaBox.ForeColor = System.Drawing.Color.White
        Me.fraCharaBox.Location = New System.Drawing.Point(288, 0)
        Me.fraCharaBox.Name = "fraCharaBox"
        Me.fraCharaBox.Size = New System.Drawing.Size(128, 352)
        Me.fraCharaBox.TabIndex = 2
        '
        'clsfrmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(8, 16)
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(416, 352)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.fraMain})
        Me.Font = New System.Drawing.Font("ＭＳ ゴシック", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "clsfrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "セウディRPG"
        Me.fraMain.ResumeLayout(False)
        Me.fraDisp.ResumeLayout(False)
        Me.fraMsg.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
