<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMail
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.txtR5 = New System.Windows.Forms.TextBox
        Me.txtR4 = New System.Windows.Forms.TextBox
        Me.txtR3 = New System.Windows.Forms.TextBox
        Me.txtR2 = New System.Windows.Forms.TextBox
        Me.txtR1 = New System.Windows.Forms.TextBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.rbN = New System.Windows.Forms.RadioButton
        Me.rbY = New System.Windows.Forms.RadioButton
        Me.txtSMTP = New System.Windows.Forms.TextBox
        Me.txtSenderAddr = New System.Windows.Forms.TextBox
        Me.txtSenderName = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(33, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(81, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "SMTPサーバー："
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(43, 57)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(71, 12)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "送信アドレス："
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(55, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(59, 12)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "送信者名："
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtR5)
        Me.GroupBox1.Controls.Add(Me.txtR4)
        Me.GroupBox1.Controls.Add(Me.txtR3)
        Me.GroupBox1.Controls.Add(Me.txtR2)
        Me.GroupBox1.Controls.Add(Me.txtR1)
        Me.GroupBox1.Location = New System.Drawing.Point(24, 103)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(329, 151)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "受信アドレス"
        '
        'txtR5
        '
        Me.txtR5.Location = New System.Drawing.Point(11, 119)
        Me.txtR5.Name = "txtR5"
        Me.txtR5.Size = New System.Drawing.Size(305, 19)
        Me.txtR5.TabIndex = 4
        '
        'txtR4
        '
        Me.txtR4.Location = New System.Drawing.Point(11, 94)
        Me.txtR4.Name = "txtR4"
        Me.txtR4.Size = New System.Drawing.Size(305, 19)
        Me.txtR4.TabIndex = 3
        '
        'txtR3
        '
        Me.txtR3.Location = New System.Drawing.Point(11, 69)
        Me.txtR3.Name = "txtR3"
        Me.txtR3.Size = New System.Drawing.Size(305, 19)
        Me.txtR3.TabIndex = 2
        '
        'txtR2
        '
        Me.txtR2.Location = New System.Drawing.Point(11, 44)
        Me.txtR2.Name = "txtR2"
        Me.txtR2.Size = New System.Drawing.Size(305, 19)
        Me.txtR2.TabIndex = 1
        '
        'txtR1
        '
        Me.txtR1.Location = New System.Drawing.Point(11, 19)
        Me.txtR1.Name = "txtR1"
        Me.txtR1.Size = New System.Drawing.Size(305, 19)
        Me.txtR1.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rbN)
        Me.GroupBox2.Controls.Add(Me.rbY)
        Me.GroupBox2.Location = New System.Drawing.Point(24, 260)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(329, 47)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "送信指定"
        '
        'rbN
        '
        Me.rbN.AutoSize = True
        Me.rbN.Location = New System.Drawing.Point(162, 19)
        Me.rbN.Name = "rbN"
        Me.rbN.Size = New System.Drawing.Size(76, 16)
        Me.rbN.TabIndex = 1
        Me.rbN.Text = "送信しない"
        Me.rbN.UseVisualStyleBackColor = True
        '
        'rbY
        '
        Me.rbY.AutoSize = True
        Me.rbY.Checked = True
        Me.rbY.Location = New System.Drawing.Point(21, 19)
        Me.rbY.Name = "rbY"
        Me.rbY.Size = New System.Drawing.Size(66, 16)
        Me.rbY.TabIndex = 0
        Me.rbY.TabStop = True
        Me.rbY.Text = "送信する"
        Me.rbY.UseVisualStyleBackColor = True
        '
        'txtSMTP
        '
        Me.txtSMTP.Location = New System.Drawing.Point(120, 29)
        Me.txtSMTP.Name = "txtSMTP"
        Me.txtSMTP.Size = New System.Drawing.Size(230, 19)
        Me.txtSMTP.TabIndex = 0
        '
        'txtSenderAddr
        '
        Me.txtSenderAddr.Location = New System.Drawing.Point(120, 54)
        Me.txtSenderAddr.Name = "txtSenderAddr"
        Me.txtSenderAddr.Size = New System.Drawing.Size(230, 19)
        Me.txtSenderAddr.TabIndex = 1
        '
        'txtSenderName
        '
        Me.txtSenderName.Location = New System.Drawing.Point(120, 79)
        Me.txtSenderName.Name = "txtSenderName"
        Me.txtSenderName.Size = New System.Drawing.Size(230, 19)
        Me.txtSenderName.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(57, 319)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(101, 22)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(202, 319)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(101, 22)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "キャンセル"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmMail
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(371, 353)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtSenderName)
        Me.Controls.Add(Me.txtSenderAddr)
        Me.Controls.Add(Me.txtSMTP)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMail"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "メール送信指定"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents txtR5 As System.Windows.Forms.TextBox
    Friend WithEvents txtR4 As System.Windows.Forms.TextBox
    Friend WithEvents txtR3 As System.Windows.Forms.TextBox
    Friend WithEvents txtR2 As System.Windows.Forms.TextBox
    Friend WithEvents txtR1 As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents rbN As System.Windows.Forms.RadioButton
    Friend WithEvents rbY As System.Windows.Forms.RadioButton
    Friend WithEvents txtSMTP As System.Windows.Forms.TextBox
    Friend WithEvents txtSenderAddr As System.Windows.Forms.TextBox
    Friend WithEvents txtSenderName As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
