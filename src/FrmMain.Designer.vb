<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
    Me.Label1 = New System.Windows.Forms.Label()
    Me.CmdClose = New System.Windows.Forms.Button()
    Me.DGKekka = New System.Windows.Forms.DataGridView()
    Me.CmdStart = New System.Windows.Forms.Button()
    Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
    Me.VersionLbl = New System.Windows.Forms.ToolStripStatusLabel()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.Label4 = New System.Windows.Forms.Label()
    Me.Label5 = New System.Windows.Forms.Label()
    Me.Label11 = New System.Windows.Forms.Label()
    Me.LvKeika = New System.Windows.Forms.ListView()
    Me.Label12 = New System.Windows.Forms.Label()
    Me.CmdReset = New System.Windows.Forms.Button()
    Me.tbNendo = New System.Windows.Forms.TextBox()
    Me.rb1 = New System.Windows.Forms.RadioButton()
    Me.rb2 = New System.Windows.Forms.RadioButton()
    Me.rb3 = New System.Windows.Forms.RadioButton()
    Me.GroupBox1 = New System.Windows.Forms.GroupBox()
    Me.LvTaisyo = New System.Windows.Forms.ListView()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.Label6 = New System.Windows.Forms.Label()
    Me.CkbBackup = New System.Windows.Forms.CheckBox()
    Me.Label7 = New System.Windows.Forms.Label()
    Me.CkbDBShrink = New System.Windows.Forms.CheckBox()
    Me.LblMessage = New System.Windows.Forms.Label()
    CType(Me.DGKekka, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.StatusStrip1.SuspendLayout()
    Me.GroupBox1.SuspendLayout()
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(13, 335)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(53, 12)
    Me.Label1.TabIndex = 7
    Me.Label1.Text = "処理結果"
    '
    'CmdClose
    '
    Me.CmdClose.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.CmdClose.Location = New System.Drawing.Point(443, 578)
    Me.CmdClose.Name = "CmdClose"
    Me.CmdClose.Size = New System.Drawing.Size(176, 40)
    Me.CmdClose.TabIndex = 4
    Me.CmdClose.Text = "閉じる"
    Me.CmdClose.UseVisualStyleBackColor = True
    '
    'DGKekka
    '
    Me.DGKekka.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
    Me.DGKekka.Location = New System.Drawing.Point(13, 350)
    Me.DGKekka.Name = "DGKekka"
    Me.DGKekka.Size = New System.Drawing.Size(605, 207)
    Me.DGKekka.TabIndex = 5
    '
    'CmdStart
    '
    Me.CmdStart.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.CmdStart.Location = New System.Drawing.Point(335, 119)
    Me.CmdStart.Name = "CmdStart"
    Me.CmdStart.Size = New System.Drawing.Size(240, 40)
    Me.CmdStart.TabIndex = 2
    Me.CmdStart.Text = "卒業生データ削除開始"
    Me.CmdStart.UseVisualStyleBackColor = True
    '
    'StatusStrip1
    '
    Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.VersionLbl})
    Me.StatusStrip1.Location = New System.Drawing.Point(0, 626)
    Me.StatusStrip1.Name = "StatusStrip1"
    Me.StatusStrip1.Size = New System.Drawing.Size(1114, 23)
    Me.StatusStrip1.TabIndex = 8
    Me.StatusStrip1.Text = "StatusStrip1"
    '
    'VersionLbl
    '
    Me.VersionLbl.Name = "VersionLbl"
    Me.VersionLbl.Size = New System.Drawing.Size(29, 18)
    Me.VersionLbl.Text = "Ver."
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.Label2.Location = New System.Drawing.Point(14, 22)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(515, 16)
    Me.Label2.TabIndex = 9
    Me.Label2.Text = "処理年度と学校区分を元に卒業生の貸出履歴・名簿データを削除します。"
    '
    'Label4
    '
    Me.Label4.BackColor = System.Drawing.Color.Blue
    Me.Label4.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.Label4.ForeColor = System.Drawing.Color.White
    Me.Label4.Location = New System.Drawing.Point(14, 44)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(83, 23)
    Me.Label4.TabIndex = 11
    Me.Label4.Text = "処理年度"
    Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'Label5
    '
    Me.Label5.BackColor = System.Drawing.Color.Blue
    Me.Label5.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.Label5.ForeColor = System.Drawing.Color.White
    Me.Label5.Location = New System.Drawing.Point(113, 44)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(167, 23)
    Me.Label5.TabIndex = 12
    Me.Label5.Text = "学校区分"
    Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'Label11
    '
    Me.Label11.AutoSize = True
    Me.Label11.BackColor = System.Drawing.Color.White
    Me.Label11.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.Label11.Location = New System.Drawing.Point(254, 73)
    Me.Label11.Name = "Label11"
    Me.Label11.Size = New System.Drawing.Size(0, 13)
    Me.Label11.TabIndex = 22
    Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'LvKeika
    '
    Me.LvKeika.HideSelection = False
    Me.LvKeika.Location = New System.Drawing.Point(13, 209)
    Me.LvKeika.Name = "LvKeika"
    Me.LvKeika.Size = New System.Drawing.Size(605, 100)
    Me.LvKeika.TabIndex = 25
    Me.LvKeika.UseCompatibleStateImageBehavior = False
    Me.LvKeika.View = System.Windows.Forms.View.Details
    '
    'Label12
    '
    Me.Label12.AutoSize = True
    Me.Label12.Location = New System.Drawing.Point(18, 194)
    Me.Label12.Name = "Label12"
    Me.Label12.Size = New System.Drawing.Size(53, 12)
    Me.Label12.TabIndex = 26
    Me.Label12.Text = "処理経過"
    '
    'CmdReset
    '
    Me.CmdReset.Font = New System.Drawing.Font("MS UI Gothic", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.CmdReset.Location = New System.Drawing.Point(13, 578)
    Me.CmdReset.Name = "CmdReset"
    Me.CmdReset.Size = New System.Drawing.Size(176, 40)
    Me.CmdReset.TabIndex = 3
    Me.CmdReset.Text = "画面リセット"
    Me.CmdReset.UseVisualStyleBackColor = True
    '
    'tbNendo
    '
    Me.tbNendo.BackColor = System.Drawing.Color.LightYellow
    Me.tbNendo.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.tbNendo.Location = New System.Drawing.Point(13, 73)
    Me.tbNendo.MaxLength = 4
    Me.tbNendo.Name = "tbNendo"
    Me.tbNendo.Size = New System.Drawing.Size(84, 20)
    Me.tbNendo.TabIndex = 30
    Me.tbNendo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    Me.tbNendo.WordWrap = False
    '
    'rb1
    '
    Me.rb1.AutoSize = True
    Me.rb1.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.rb1.Location = New System.Drawing.Point(22, 18)
    Me.rb1.Name = "rb1"
    Me.rb1.Size = New System.Drawing.Size(70, 19)
    Me.rb1.TabIndex = 1
    Me.rb1.TabStop = True
    Me.rb1.Text = "小学校"
    Me.rb1.UseVisualStyleBackColor = True
    '
    'rb2
    '
    Me.rb2.AutoSize = True
    Me.rb2.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.rb2.Location = New System.Drawing.Point(22, 43)
    Me.rb2.Name = "rb2"
    Me.rb2.Size = New System.Drawing.Size(70, 19)
    Me.rb2.TabIndex = 33
    Me.rb2.TabStop = True
    Me.rb2.Text = "中学校"
    Me.rb2.UseVisualStyleBackColor = True
    '
    'rb3
    '
    Me.rb3.AutoSize = True
    Me.rb3.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.rb3.Location = New System.Drawing.Point(22, 68)
    Me.rb3.Name = "rb3"
    Me.rb3.Size = New System.Drawing.Size(100, 19)
    Me.rb3.TabIndex = 34
    Me.rb3.TabStop = True
    Me.rb3.Text = "小中一貫校"
    Me.rb3.UseVisualStyleBackColor = True
    '
    'GroupBox1
    '
    Me.GroupBox1.Controls.Add(Me.rb3)
    Me.GroupBox1.Controls.Add(Me.rb2)
    Me.GroupBox1.Controls.Add(Me.rb1)
    Me.GroupBox1.Location = New System.Drawing.Point(113, 70)
    Me.GroupBox1.Name = "GroupBox1"
    Me.GroupBox1.Size = New System.Drawing.Size(167, 104)
    Me.GroupBox1.TabIndex = 31
    Me.GroupBox1.TabStop = False
    '
    'LvTaisyo
    '
    Me.LvTaisyo.HideSelection = False
    Me.LvTaisyo.Location = New System.Drawing.Point(634, 73)
    Me.LvTaisyo.Name = "LvTaisyo"
    Me.LvTaisyo.Size = New System.Drawing.Size(468, 274)
    Me.LvTaisyo.TabIndex = 32
    Me.LvTaisyo.UseCompatibleStateImageBehavior = False
    Me.LvTaisyo.View = System.Windows.Forms.View.Details
    '
    'Label3
    '
    Me.Label3.BackColor = System.Drawing.Color.Blue
    Me.Label3.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.Label3.ForeColor = System.Drawing.Color.White
    Me.Label3.Location = New System.Drawing.Point(634, 44)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(240, 23)
    Me.Label3.TabIndex = 33
    Me.Label3.Text = "削除対象データ"
    Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'Label6
    '
    Me.Label6.BackColor = System.Drawing.Color.LightBlue
    Me.Label6.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.Label6.Location = New System.Drawing.Point(296, 46)
    Me.Label6.Name = "Label6"
    Me.Label6.Size = New System.Drawing.Size(322, 65)
    Me.Label6.TabIndex = 34
    Me.Label6.Text = "学校区分を選択後、削除開始ボタンを押して下さい。"
    '
    'CkbBackup
    '
    Me.CkbBackup.AutoSize = True
    Me.CkbBackup.Location = New System.Drawing.Point(390, 167)
    Me.CkbBackup.Name = "CkbBackup"
    Me.CkbBackup.Size = New System.Drawing.Size(126, 16)
    Me.CkbBackup.TabIndex = 35
    Me.CkbBackup.Text = "事前バックアップを行う"
    Me.CkbBackup.UseVisualStyleBackColor = True
    '
    'Label7
    '
    Me.Label7.AutoSize = True
    Me.Label7.Location = New System.Drawing.Point(390, 191)
    Me.Label7.Name = "Label7"
    Me.Label7.Size = New System.Drawing.Size(208, 12)
    Me.Label7.TabIndex = 36
    Me.Label7.Text = "バックアップ先 ： C:\DORNENIA\SPVer6\Backup"
    '
    'CkbDBShrink
    '
    Me.CkbDBShrink.AutoSize = True
    Me.CkbDBShrink.BackColor = System.Drawing.Color.LightYellow
    Me.CkbDBShrink.Location = New System.Drawing.Point(225, 594)
    Me.CkbDBShrink.Name = "CkbDBShrink"
    Me.CkbDBShrink.Size = New System.Drawing.Size(212, 16)
    Me.CkbDBShrink.TabIndex = 52
    Me.CkbDBShrink.Text = "画面を閉じる時にDB最適化を実行する"
    Me.CkbDBShrink.UseVisualStyleBackColor = False
    '
    'LblMessage
    '
    Me.LblMessage.BackColor = System.Drawing.Color.MistyRose
    Me.LblMessage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.LblMessage.Font = New System.Drawing.Font("MS UI Gothic", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
    Me.LblMessage.Location = New System.Drawing.Point(323, 256)
    Me.LblMessage.Name = "LblMessage"
    Me.LblMessage.Size = New System.Drawing.Size(430, 136)
    Me.LblMessage.TabIndex = 53
    Me.LblMessage.Text = "DB最適化中"
    Me.LblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    Me.LblMessage.Visible = False
    '
    'FrmMain
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(1114, 649)
    Me.Controls.Add(Me.LblMessage)
    Me.Controls.Add(Me.CkbDBShrink)
    Me.Controls.Add(Me.Label7)
    Me.Controls.Add(Me.CkbBackup)
    Me.Controls.Add(Me.Label6)
    Me.Controls.Add(Me.Label3)
    Me.Controls.Add(Me.LvTaisyo)
    Me.Controls.Add(Me.GroupBox1)
    Me.Controls.Add(Me.tbNendo)
    Me.Controls.Add(Me.CmdReset)
    Me.Controls.Add(Me.Label12)
    Me.Controls.Add(Me.LvKeika)
    Me.Controls.Add(Me.Label11)
    Me.Controls.Add(Me.Label5)
    Me.Controls.Add(Me.Label4)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me.StatusStrip1)
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.CmdClose)
    Me.Controls.Add(Me.DGKekka)
    Me.Controls.Add(Me.CmdStart)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "FrmMain"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Ver6 卒業生履歴削除"
    CType(Me.DGKekka, System.ComponentModel.ISupportInitialize).EndInit()
    Me.StatusStrip1.ResumeLayout(False)
    Me.StatusStrip1.PerformLayout()
    Me.GroupBox1.ResumeLayout(False)
    Me.GroupBox1.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents CmdClose As System.Windows.Forms.Button
  Friend WithEvents DGKekka As System.Windows.Forms.DataGridView
  Friend WithEvents CmdStart As System.Windows.Forms.Button
  Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
  Friend WithEvents VersionLbl As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents Label4 As System.Windows.Forms.Label
  Friend WithEvents Label5 As System.Windows.Forms.Label
  Friend WithEvents Label11 As System.Windows.Forms.Label
  Friend WithEvents LvKeika As System.Windows.Forms.ListView
  Friend WithEvents Label12 As System.Windows.Forms.Label
  Friend WithEvents CmdReset As System.Windows.Forms.Button
  Friend WithEvents tbNendo As TextBox
  Friend WithEvents rb1 As RadioButton
  Friend WithEvents rb2 As RadioButton
  Friend WithEvents rb3 As RadioButton
  Friend WithEvents GroupBox1 As GroupBox
  Friend WithEvents LvTaisyo As ListView
  Friend WithEvents Label3 As Label
  Friend WithEvents Label6 As Label
  Friend WithEvents CkbBackup As CheckBox
  Friend WithEvents Label7 As Label
  Friend WithEvents CkbDBShrink As CheckBox
  Friend WithEvents LblMessage As Label
End Class
