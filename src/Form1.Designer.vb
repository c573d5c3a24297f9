<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Button_Write = New System.Windows.Forms.Button
        Me.Button_Read = New System.Windows.Forms.Button
        Me.cmbPortName = New System.Windows.Forms.ComboBox
        Me.txtMessage = New System.Windows.Forms.RichTextBox
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.Label1 = New System.Windows.Forms.Label
        Me.TextBox_add = New System.Windows.Forms.TextBox
        Me.Label_add = New System.Windows.Forms.Label
        Me.Button_cedia = New System.Windows.Forms.Button
        Me.Button_compatible = New System.Windows.Forms.Button
        Me.Button_WriteDefault = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Button_Write
        '
        Me.Button_Write.Enabled = False
        Me.Button_Write.Location = New System.Drawing.Point(163, 105)
        Me.Button_Write.Name = "Button_Write"
        Me.Button_Write.Size = New System.Drawing.Size(90, 23)
        Me.Button_Write.TabIndex = 147
        Me.Button_Write.Text = "Write"
        Me.Button_Write.UseVisualStyleBackColor = True
        '
        'Button_Read
        '
        Me.Button_Read.Enabled = False
        Me.Button_Read.Location = New System.Drawing.Point(163, 69)
        Me.Button_Read.Name = "Button_Read"
        Me.Button_Read.Size = New System.Drawing.Size(90, 23)
        Me.Button_Read.TabIndex = 149
        Me.Button_Read.Text = "Read"
        Me.Button_Read.UseVisualStyleBackColor = True
        '
        'cmbPortName
        '
        Me.cmbPortName.FormattingEnabled = True
        Me.cmbPortName.Location = New System.Drawing.Point(199, 6)
        Me.cmbPortName.Name = "cmbPortName"
        Me.cmbPortName.Size = New System.Drawing.Size(79, 20)
        Me.cmbPortName.TabIndex = 297
        '
        'txtMessage
        '
        Me.txtMessage.Location = New System.Drawing.Point(12, 169)
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.Size = New System.Drawing.Size(257, 171)
        Me.txtMessage.TabIndex = 298
        Me.txtMessage.Text = ""
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 140)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(249, 23)
        Me.ProgressBar1.TabIndex = 299
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(167, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(26, 12)
        Me.Label1.TabIndex = 300
        Me.Label1.Text = "Port"
        '
        'TextBox_add
        '
        Me.TextBox_add.Enabled = False
        Me.TextBox_add.Location = New System.Drawing.Point(236, 39)
        Me.TextBox_add.Name = "TextBox_add"
        Me.TextBox_add.Size = New System.Drawing.Size(42, 19)
        Me.TextBox_add.TabIndex = 301
        Me.TextBox_add.Text = "0000"
        '
        'Label_add
        '
        Me.Label_add.AutoSize = True
        Me.Label_add.Location = New System.Drawing.Point(154, 42)
        Me.Label_add.Name = "Label_add"
        Me.Label_add.Size = New System.Drawing.Size(76, 12)
        Me.Label_add.TabIndex = 302
        Me.Label_add.Text = "Start Address"
        '
        'Button_cedia
        '
        Me.Button_cedia.Enabled = False
        Me.Button_cedia.Location = New System.Drawing.Point(12, 5)
        Me.Button_cedia.Name = "Button_cedia"
        Me.Button_cedia.Size = New System.Drawing.Size(47, 23)
        Me.Button_cedia.TabIndex = 303
        Me.Button_cedia.Text = "Cedia"
        Me.Button_cedia.UseVisualStyleBackColor = True
        '
        'Button_compatible
        '
        Me.Button_compatible.Enabled = False
        Me.Button_compatible.Location = New System.Drawing.Point(74, 5)
        Me.Button_compatible.Name = "Button_compatible"
        Me.Button_compatible.Size = New System.Drawing.Size(75, 23)
        Me.Button_compatible.TabIndex = 304
        Me.Button_compatible.Text = "Compatible"
        Me.Button_compatible.UseVisualStyleBackColor = True
        '
        'Button_WriteDefault
        '
        Me.Button_WriteDefault.Location = New System.Drawing.Point(29, 105)
        Me.Button_WriteDefault.Name = "Button_WriteDefault"
        Me.Button_WriteDefault.Size = New System.Drawing.Size(94, 23)
        Me.Button_WriteDefault.TabIndex = 305
        Me.Button_WriteDefault.Text = "Write Default"
        Me.Button_WriteDefault.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(290, 352)
        Me.Controls.Add(Me.Button_WriteDefault)
        Me.Controls.Add(Me.Button_compatible)
        Me.Controls.Add(Me.Button_cedia)
        Me.Controls.Add(Me.Label_add)
        Me.Controls.Add(Me.TextBox_add)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.Button_Read)
        Me.Controls.Add(Me.Button_Write)
        Me.Controls.Add(Me.txtMessage)
        Me.Controls.Add(Me.cmbPortName)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "SFCommander_S V0.06"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button_Write As System.Windows.Forms.Button
    Friend WithEvents Button_Read As System.Windows.Forms.Button
    Friend WithEvents cmbPortName As System.Windows.Forms.ComboBox
    Friend WithEvents txtMessage As System.Windows.Forms.RichTextBox
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox_add As System.Windows.Forms.TextBox
    Friend WithEvents Label_add As System.Windows.Forms.Label
    Friend WithEvents Button_cedia As System.Windows.Forms.Button
    Friend WithEvents Button_compatible As System.Windows.Forms.Button
    Friend WithEvents Button_WriteDefault As System.Windows.Forms.Button

End Class
