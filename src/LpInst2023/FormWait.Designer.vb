Namespace LpInst2023
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class FormWait
#Region "Windows フォーム デザイナで生成されたコード "
	<System.Diagnostics.DebuggerNonUserCode()> Friend Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Private WithEvents ButtonOK As System.Windows.Forms.Button
	Private WithEvents LabelMessage2 As System.Windows.Forms.Label
	Private WithEvents LabelMessage1 As System.Windows.Forms.Label
    'メモ:  以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormWait))
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.LabelMessage2 = New System.Windows.Forms.Label()
        Me.LabelMessage1 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ButtonOK
        '
        Me.ButtonOK.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonOK.Enabled = False
        Me.ButtonOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonOK.Location = New System.Drawing.Point(368, 132)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ButtonOK.Size = New System.Drawing.Size(77, 25)
        Me.ButtonOK.TabIndex = 0
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'LabelMessage2
        '
        Me.LabelMessage2.BackColor = System.Drawing.Color.Transparent
        Me.LabelMessage2.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelMessage2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabelMessage2.Location = New System.Drawing.Point(16, 56)
        Me.LabelMessage2.Name = "LabelMessage2"
        Me.LabelMessage2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelMessage2.Size = New System.Drawing.Size(429, 65)
        Me.LabelMessage2.TabIndex = 2
        Me.LabelMessage2.Text = "$"
        '
        'LabelMessage1
        '
        Me.LabelMessage1.BackColor = System.Drawing.Color.Transparent
        Me.LabelMessage1.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelMessage1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabelMessage1.Location = New System.Drawing.Point(16, 16)
        Me.LabelMessage1.Name = "LabelMessage1"
        Me.LabelMessage1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelMessage1.Size = New System.Drawing.Size(429, 33)
        Me.LabelMessage1.TabIndex = 1
        Me.LabelMessage1.Text = "しばらくお待ちください..."
        '
        'FormWait
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.ButtonOK
        Me.ClientSize = New System.Drawing.Size(462, 170)
        Me.ControlBox = False
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.LabelMessage2)
        Me.Controls.Add(Me.LabelMessage1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(2, 28)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormWait"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "$"
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
End Namespace
