<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmProgress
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
    Me.ProgressBar = New System.Windows.Forms.ProgressBar()
    Me.LblMsg = New System.Windows.Forms.Label()
    Me.SuspendLayout()
    '
    'ProgressBar
    '
    Me.ProgressBar.Location = New System.Drawing.Point(12, 40)
    Me.ProgressBar.Name = "ProgressBar"
    Me.ProgressBar.Size = New System.Drawing.Size(360, 23)
    Me.ProgressBar.TabIndex = 0
    '
    'LblMsg
    '
    Me.LblMsg.AutoSize = True
    Me.LblMsg.Location = New System.Drawing.Point(12, 15)
    Me.LblMsg.Name = "LblMsg"
    Me.LblMsg.Size = New System.Drawing.Size(0, 12)
    Me.LblMsg.TabIndex = 1
    '
    'FrmProgress
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(384, 81)
    Me.ControlBox = False
    Me.Controls.Add(Me.LblMsg)
    Me.Controls.Add(Me.ProgressBar)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Name = "FrmProgress"
    Me.ShowInTaskbar = False
    Me.Text = "進行状況"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
  Friend WithEvents LblMsg As System.Windows.Forms.Label
End Class
