<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ErrorDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OkButton = New System.Windows.Forms.Button
        Me.MessageBox = New System.Windows.Forms.RichTextBox
        Me.IconBox = New System.Windows.Forms.PictureBox
        Me.DetailsCheckBox = New System.Windows.Forms.CheckBox
        Me.DetailsLabel = New System.Windows.Forms.Label
        Me.DetailsTextBox = New System.Windows.Forms.TextBox
        CType(Me.IconBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'OkButton
        '
        Me.OkButton.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OkButton.Location = New System.Drawing.Point(344, 162)
        Me.OkButton.Name = "Button1"
        Me.OkButton.Size = New System.Drawing.Size(75, 24)
        Me.OkButton.TabIndex = 0
        Me.OkButton.Text = "OK"
        '
        'MessageBox
        '
        Me.MessageBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MessageBox.BackColor = System.Drawing.SystemColors.Control
        Me.MessageBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.MessageBox.CausesValidation = False
        Me.MessageBox.Location = New System.Drawing.Point(71, 12)
        Me.MessageBox.Name = "RichTextBox1"
        Me.MessageBox.ReadOnly = True
        Me.MessageBox.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.MessageBox.Size = New System.Drawing.Size(348, 66)
        Me.MessageBox.TabIndex = 4
        Me.MessageBox.Text = "Some message"
        '
        'IconBox
        '
        Me.IconBox.Location = New System.Drawing.Point(12, 12)
        Me.IconBox.Name = "PictureBox1"
        Me.IconBox.Size = New System.Drawing.Size(50, 46)
        Me.IconBox.TabIndex = 2
        Me.IconBox.TabStop = False
        '
        'DetailsCheckBox
        '
        Me.DetailsCheckBox.AutoSize = True
        Me.DetailsCheckBox.Checked = True
        Me.DetailsCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.DetailsCheckBox.Location = New System.Drawing.Point(12, 84)
        Me.DetailsCheckBox.Name = "CheckBox1"
        Me.DetailsCheckBox.Size = New System.Drawing.Size(283, 17)
        Me.DetailsCheckBox.TabIndex = 5
        Me.DetailsCheckBox.Text = "Prevent this error window from being shown in future"
        Me.DetailsCheckBox.UseVisualStyleBackColor = True
        Me.DetailsCheckBox.Visible = False
        '
        'DetailsLabel
        '
        Me.DetailsLabel.AutoSize = True
        Me.DetailsLabel.Location = New System.Drawing.Point(37, 114)
        Me.DetailsLabel.Name = "Label1"
        Me.DetailsLabel.Size = New System.Drawing.Size(93, 13)
        Me.DetailsLabel.TabIndex = 6
        Me.DetailsLabel.Text = "Give us feedback"
        Me.DetailsLabel.Visible = False
        '
        'DetailsTextBox
        '
        Me.DetailsTextBox.Location = New System.Drawing.Point(40, 144)
        Me.DetailsTextBox.Name = "TextBox1"
        Me.DetailsTextBox.Size = New System.Drawing.Size(159, 20)
        Me.DetailsTextBox.TabIndex = 7
        Me.DetailsTextBox.Text = "This message was not clear"
        Me.DetailsTextBox.Visible = False
        '
        'ErrorDialog
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(434, 198)
        Me.Controls.Add(Me.DetailsTextBox)
        Me.Controls.Add(Me.DetailsLabel)
        Me.Controls.Add(Me.DetailsCheckBox)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.MessageBox)
        Me.Controls.Add(Me.IconBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ErrorDialog"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ClamWin Free Antivirus"
        CType(Me.IconBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents MessageBox As System.Windows.Forms.RichTextBox
    Friend WithEvents IconBox As System.Windows.Forms.PictureBox
    Friend WithEvents DetailsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents DetailsLabel As System.Windows.Forms.Label
    Friend WithEvents DetailsTextBox As System.Windows.Forms.TextBox
End Class
