Namespace LpInst
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTargetPath
#Region "Windows フォーム デザイナで必要です。"
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Friend Sub New()
        MyBase.New()
        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    Public WithEvents TextDir As System.Windows.Forms.TextBox
    Public WithEvents ButtonDir As System.Windows.Forms.Button
    Public WithEvents fraPath As System.Windows.Forms.GroupBox
    Public WithEvents ButtonCancel As System.Windows.Forms.Button
    Public WithEvents ButtonOK As System.Windows.Forms.Button
    Public WithEvents lblComment2 As System.Windows.Forms.Label
    Public WithEvents lblComment As System.Windows.Forms.Label
    '注意: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormTargetPath))
        Me.fraPath = New System.Windows.Forms.GroupBox()
        Me.TextDir = New System.Windows.Forms.TextBox()
        Me.ButtonDir = New System.Windows.Forms.Button()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonOK = New System.Windows.Forms.Button()
        Me.lblComment2 = New System.Windows.Forms.Label()
        Me.lblComment = New System.Windows.Forms.Label()
        Me.fraPath.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraPath
        '
        Me.fraPath.BackColor = System.Drawing.SystemColors.Control
        Me.fraPath.Controls.Add(Me.TextDir)
        Me.fraPath.Controls.Add(Me.ButtonDir)
        Me.fraPath.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraPath.Location = New System.Drawing.Point(12, 60)
        Me.fraPath.Name = "fraPath"
        Me.fraPath.Padding = New System.Windows.Forms.Padding(0)
        Me.fraPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraPath.Size = New System.Drawing.Size(437, 61)
        Me.fraPath.TabIndex = 3
        Me.fraPath.TabStop = False
        Me.fraPath.Text = "$"
        '
        'TextDir
        '
        Me.TextDir.AcceptsReturn = True
        Me.TextDir.BackColor = System.Drawing.SystemColors.Window
        Me.TextDir.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextDir.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextDir.Location = New System.Drawing.Point(12, 24)
        Me.TextDir.MaxLength = 0
        Me.TextDir.Name = "TextDir"
        Me.TextDir.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextDir.Size = New System.Drawing.Size(329, 19)
        Me.TextDir.TabIndex = 5
        '
        'ButtonDir
        '
        Me.ButtonDir.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonDir.Cursor = System.Windows.Forms.Cursors.Default
        Me.ButtonDir.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonDir.Location = New System.Drawing.Point(344, 24)
        Me.ButtonDir.Name = "ButtonDir"
        Me.ButtonDir.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ButtonDir.Size = New System.Drawing.Size(81, 21)
        Me.ButtonDir.TabIndex = 4
        Me.ButtonDir.Text = "参照(&B)..."
        Me.ButtonDir.UseVisualStyleBackColor = False
        '
        'ButtonCancel
        '
        Me.ButtonCancel.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonCancel.Location = New System.Drawing.Point(364, 136)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ButtonCancel.Size = New System.Drawing.Size(81, 21)
        Me.ButtonCancel.TabIndex = 1
        Me.ButtonCancel.Text = "キャンセル"
        Me.ButtonCancel.UseVisualStyleBackColor = False
        '
        'ButtonOK
        '
        Me.ButtonOK.BackColor = System.Drawing.SystemColors.Control
        Me.ButtonOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.ButtonOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ButtonOK.Location = New System.Drawing.Point(272, 136)
        Me.ButtonOK.Name = "ButtonOK"
        Me.ButtonOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ButtonOK.Size = New System.Drawing.Size(81, 21)
        Me.ButtonOK.TabIndex = 0
        Me.ButtonOK.Text = "実行"
        Me.ButtonOK.UseVisualStyleBackColor = False
        '
        'lblComment2
        '
        Me.lblComment2.AutoSize = True
        Me.lblComment2.BackColor = System.Drawing.Color.Transparent
        Me.lblComment2.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblComment2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblComment2.Location = New System.Drawing.Point(12, 32)
        Me.lblComment2.Name = "lblComment2"
        Me.lblComment2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblComment2.Size = New System.Drawing.Size(11, 12)
        Me.lblComment2.TabIndex = 6
        Me.lblComment2.Text = "$"
        '
        'lblComment
        '
        Me.lblComment.BackColor = System.Drawing.Color.Transparent
        Me.lblComment.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblComment.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblComment.Location = New System.Drawing.Point(12, 12)
        Me.lblComment.Name = "lblComment"
        Me.lblComment.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblComment.Size = New System.Drawing.Size(433, 37)
        Me.lblComment.TabIndex = 2
        Me.lblComment.Text = "$"
        '
        'FormTargetPath
        '
        Me.AcceptButton = Me.ButtonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.ButtonCancel
        Me.ClientSize = New System.Drawing.Size(462, 170)
        Me.ControlBox = False
        Me.Controls.Add(Me.fraPath)
        Me.Controls.Add(Me.ButtonCancel)
        Me.Controls.Add(Me.ButtonOK)
        Me.Controls.Add(Me.lblComment2)
        Me.Controls.Add(Me.lblComment)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(2, 32)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormTargetPath"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "$"
        Me.fraPath.ResumeLayout(False)
        Me.fraPath.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
End Namespace
