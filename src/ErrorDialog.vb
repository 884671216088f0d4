' Shows an error message built by ErrorDetails and, for silent errors, offers a checkbox and
' optionally a free-text box for user feedback. Load sizes the form according to which controls
' are shown. The first focus on the text box clears its preset text. On closing, the checkbox
' decides the dialog result and whether any typed feedback is sent.
Partial Friend NotInheritable Class ErrorDialog


    Private mTextBoxCleared As Boolean

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
    Private Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click

        Close()
    End Sub

    Private Sub ErrorDialog_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' A checked box yields OK and an unchecked box yields No, whatever button closed the form.
        ' Feedback is sent only when the text is non-empty and differs from the preset prompt, so
        ' an untouched box sends nothing.
        If DetailsCheckBox.Checked Then
            DialogResult = Windows.Forms.DialogResult.OK
            If DetailsTextBox.Text <> String.Empty And DetailsTextBox.Text <> "This message was not clear" Then
                ErrorDetails.SendFeedback(DetailsTextBox.Text)
            End If
        Else
            DialogResult = Windows.Forms.DialogResult.No
        End If
    End Sub

    Private Sub ErrorDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        IconBox.Image = Drawing.SystemIcons.Error.ToBitmap()
        MessageBox.Text = ErrorDetails.GetMessage()
        Text = ErrorDetails.GetTitle()
        ' Base height is 140, plus 30 when the checkbox is shown and 70 more when the text box is
        ' shown. The OK button sits 70 above the bottom, for example at 170 in a 240-high form.
        Height = 140
        If ErrorDetails.IsSilent() Then
            DetailsCheckBox.Text = ErrorDetails.GetAlwaysFeedback()
            DetailsCheckBox.Visible = True
            Height = Height + 30
            If ErrorDetails.AlwaysFeedback() Then
                Height = Height + 70
                DetailsLabel.Text = ErrorDetails.GetFeedBackMessage()
                DetailsLabel.Visible = True
                DetailsTextBox.Visible = True
            End If
        End If
        OkButton.Top = Height - 70
    End Sub

    Private Sub DetailsTextBox_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DetailsTextBox.GotFocus

        ' The flag makes the clearing happen once, so text typed earlier survives later focus
        ' changes.
        If Not mTextBoxCleared Then
            DetailsTextBox.Text = String.Empty
            mTextBoxCleared = True
        End If
    End Sub

    Private Sub DetailsCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DetailsCheckBox.CheckedChanged

        ' Keeps the feedback label and text box usable only while the checkbox is ticked.
        If Not DetailsCheckBox.Checked Then
            DetailsTextBox.Enabled = False
            DetailsLabel.Enabled = False
        Else
            DetailsTextBox.Enabled = True
            DetailsLabel.Enabled = True
        End If

    End Sub
End Class
