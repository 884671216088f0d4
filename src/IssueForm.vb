''' <summary>
''' The search dialog: the fields of a FileSearch.SearchFilter (name pattern, file or folder kind,
''' deleted state, root folder, least and most size) and three commands. Filter is Nothing when the
''' dialog was closed without a command.
''' </summary>
Friend Class IssueForm
	Inherits Form

	''' <summary>
	''' The command the dialog was closed with; RunCommand records it, and each button's Tag holds
	''' one value so that one click handler can serve all three buttons.
	''' </summary>
	Friend Enum NavigationCommand
		AddFilter
		FindNext
		FindPrevious
	End Enum

	Friend WithEvents PatternBox As New TextBox()
	Friend WithEvents KindBox As New ComboBox()
	Friend WithEvents StateBox As New ComboBox()
	''' <summary>Checked: search only under the folder selected in the main window (its name is the text).</summary>
	Friend WithEvents FolderBox As New CheckBox()
	Friend WithEvents MinSizeBox As New TextBox()
	Friend WithEvents MaxSizeBox As New TextBox()
	Friend WithEvents AddFilterButton As New Button()
	Friend WithEvents FindNextButton As New Button()
	Friend WithEvents FindPreviousButton As New Button()

	Private _filter As FileSearch.SearchFilter = Nothing
	''' <summary>
	''' This is not reset when the dialog is shown again, so after a close without a command it
	''' still holds the previous command, while Filter is Nothing.
	''' </summary>
	Private _command As NavigationCommand = NavigationCommand.AddFilter
	Private _folder As FoundFolders.ExplorerItem = Nothing

	Friend ReadOnly Property Filter() As FileSearch.SearchFilter
		Get
			Return _filter
		End Get
	End Property

	Friend ReadOnly Property Command() As NavigationCommand
		Get
			Return _command
		End Get
	End Property

	Public Sub New()
		MyBase.New()
		Text = StringTable.GetString(-1732829365)
		FormBorderStyle = FormBorderStyle.FixedDialog
		MaximizeBox = False
		MinimizeBox = False
		ShowInTaskbar = False
		StartPosition = FormStartPosition.CenterParent
		AutoSize = True
		AutoSizeMode = AutoSizeMode.GrowAndShrink

		KindBox.DropDownStyle = ComboBoxStyle.DropDownList
		' The list holds every SearchKind value in declaration order, and index 0 preselects the
		' first. DropDownList allows only listed values, so SelectedItem always casts in
		' RunCommand.
		For Each kind As SearchKind In [Enum].GetValues(GetType(SearchKind))
			KindBox.Items.Add(kind)
		Next
		KindBox.SelectedIndex = 0
		StateBox.DropDownStyle = ComboBoxStyle.DropDownList
		For Each state As DeletedFilter In [Enum].GetValues(GetType(DeletedFilter))
			StateBox.Items.Add(state)
		Next
		StateBox.SelectedIndex = 0
		FolderBox.AutoSize = True
		KindBox.Width = 170
		StateBox.Width = 170
		MinSizeBox.Width = 170
		MaxSizeBox.Width = 170
		AddFilterButton.Text = StringTable.GetString(-1732829365)
		FindNextButton.Text = StringTable.GetString(-1732829233)
		FindPreviousButton.Text = StringTable.GetString(-1732829435)
		' CommandButton_Click reads these tags to choose the command.
		AddFilterButton.Tag = NavigationCommand.AddFilter
		FindNextButton.Tag = NavigationCommand.FindNext
		FindPreviousButton.Tag = NavigationCommand.FindPrevious
		AcceptButton = AddFilterButton

		' The table has three columns: labels go in column 0 and the inputs in columns 1 and 2,
		' and row 4 holds the three buttons in the same order.
		Dim table As New TableLayoutPanel()
		table.AutoSize = True
		table.ColumnCount = 3
		table.Padding = New Padding(8)
		table.Controls.Add(New Label() With {.Text = StringTable.GetString(-1732815436), .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 0)
		table.Controls.Add(PatternBox, 1, 0)
		table.SetColumnSpan(PatternBox, 2)
		PatternBox.Dock = DockStyle.Fill
		table.Controls.Add(KindBox, 1, 1)
		table.Controls.Add(StateBox, 2, 1)
		table.Controls.Add(FolderBox, 1, 2)
		table.SetColumnSpan(FolderBox, 2)
		table.Controls.Add(New Label() With {.Text = StringTable.GetString(-1732830135), .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, 3)
		table.Controls.Add(MinSizeBox, 1, 3)
		table.Controls.Add(MaxSizeBox, 2, 3)
		table.Controls.Add(AddFilterButton, 0, 4)
		table.Controls.Add(FindNextButton, 1, 4)
		table.Controls.Add(FindPreviousButton, 2, 4)
		Controls.Add(table)
	End Sub

	''' <summary>Each showing starts without a filter and offers the folder selected in the main window.</summary>
	Private Sub IssueForm_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
		' Work is done only on showing, because hiding must keep _filter for the caller to read
		' after the dialog closes.
		If Not Visible Then Return
		_filter = Nothing
		_folder = Nothing
		' When several MainForm2 windows are open, the last one with a selected node wins. A node
		' whose Tag is not an ExplorerItem sets _folder back to Nothing.
		For Each main As MainForm2 In Application.OpenForms.OfType(Of MainForm2)()
			If main.FolderTree.SelectedNode IsNot Nothing Then _folder = TryCast(main.FolderTree.SelectedNode.Tag, FoundFolders.ExplorerItem)
		Next
		' With no folder the box is also unchecked, so RunCommand cannot pass a root from an
		' earlier showing.
		FolderBox.Enabled = _folder IsNot Nothing
		If _folder Is Nothing Then
			FolderBox.Checked = False
			FolderBox.Text = String.Empty
		Else
			FolderBox.Text = _folder.GetDisplayName()
		End If
		PatternBox.Focus()
	End Sub

	''' <summary>A blank or unreadable size means no bound.</summary>
	Private Shared Function ReadSize(ByVal box As TextBox) As Long
		Dim value As Long
		' Leading and trailing spaces are allowed. For example, " 4096 " gives 4096, while "",
		' "abc", "-5" and a value beyond Long.MaxValue all give -1.
		If Long.TryParse(box.Text.Trim(), value) AndAlso value >= 0 Then Return value
		Return -1
	End Function

	Friend Sub RunCommand(ByVal command As NavigationCommand)
		Dim root As FoundFolders.ExplorerItem = Nothing
		If FolderBox.Checked Then root = _folder
		_command = command
		' A size of -1 on either side means no bound. Nothing here checks that the least size is
		' at most the most size.
		_filter = New FileSearch.SearchFilter(PatternBox.Text, CType(KindBox.SelectedItem, SearchKind), root, CType(StateBox.SelectedItem, DeletedFilter), ReadSize(MinSizeBox), ReadSize(MaxSizeBox))
		' DialogResult is set before Close so that the caller of ShowDialog sees OK.
		DialogResult = DialogResult.OK
		Close()
	End Sub

	Private Sub CommandButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddFilterButton.Click, FindNextButton.Click, FindPreviousButton.Click
		RunCommand(CType(DirectCast(sender, Button).Tag, NavigationCommand))
	End Sub

End Class
