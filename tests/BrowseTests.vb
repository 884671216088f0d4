Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Browse, preview and search the files of a FAT image scanned through MainForm2
''' (a tile, FirstButton), using the form's own handlers: tree selection, column clicks, row
''' selection and the search buttons with IssueForm.
''' </summary>
Public Class BrowseTests
	Implements IDisposable

	Private ReadOnly hello As Byte() = System.Text.Encoding.ASCII.GetBytes("hello from the text file" & vbLf)
	Private ReadOnly form As New MainForm2()

	Public Sub New()
		' Long lowercase names (VFAT) keep their real dots, so .txt and .png give the preview kind.
		' A file first, so that on FAT16 the folder does not start at cluster 2 (it would be taken for the root).
		Dim disk As New AppInfo.SizedFileEntry(MakeFat(16, 0, FileOf("a long file name.bin", TestImages.Bytes(3000)),
			FileOf("hello world.txt", hello), FileOf("second note.txt", System.Text.Encoding.ASCII.GetBytes("two" & vbLf)),
			Folder("my docs"), FileOf("my docs/small picture.png", Picture()), FileOf("my docs/inner note.txt", hello)))
		form.Show()
		form.IdleTimer.Stop() ' the start page listing is not part of these tests
		form.TileView.Items.Add(New ListViewItem("disk") With {.Tag = disk}).Selected = True
		form.FirstButton.PerformClick()
		WaitForScan()
		Dismiss(Sub() form.OnTimerTick(Nothing, Nothing)) ' the end-of-scan message
		form.FolderTree.SelectedNode = NodeOf(GlobalState.TypeHandlers(FileSystemDefs.FsType.FAT))
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		form.Dispose()
		FileSearch._filters.Clear()
		ItemComparer.Sorter.Column = ItemComparer.SortColumn.Name
		ItemComparer.Sorter.Direction = 1
		ItemComparer.Sorter.PreviousColumn = ItemComparer.SortColumn.Name
		ItemComparer.Sorter.PreviousDirection = 1
		TestImages.EndScan()
	End Sub

	Private Shared Function Picture() As Byte()
		Using bmp As New Drawing.Bitmap(8, 8), ms As New MemoryStream()
			bmp.SetPixel(1, 1, Drawing.Color.Red)
			bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
			Return ms.ToArray()
		End Using
	End Function

	''' <summary>Runs action while a timer closes the message boxes it shows; returns their titles.</summary>
	Private Function Dismiss(ByVal action As Action) As List(Of String)
		Dim seen As New List(Of String)
		Using t As New Timer() With {.Interval = 50}
			AddHandler t.Tick, Sub()
				For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
					If f.Modal AndAlso Not TypeOf f Is IssueForm Then seen.Add(f.Text) : f.Close()
				Next
			End Sub
			t.Start()
			action()
		End Using
		Return seen
	End Function

	''' <summary>Clicks button; the search dialog it opens gets these fields and runs command.</summary>
	Private Function Search(ByVal button As ToolStripButton, ByVal pattern As String, ByVal command As IssueForm.NavigationCommand, Optional ByVal least As String = "", Optional ByVal most As String = "") As List(Of String)
		Dim dialog As IssueForm = AppInstances.GetForms().GetIssueForm()
		Dim fill As EventHandler = Sub()
			If Not dialog.Visible Then Return
			dialog.PatternBox.Text = pattern
			dialog.MinSizeBox.Text = least
			dialog.MaxSizeBox.Text = most
			dialog.BeginInvoke(New Action(Sub() dialog.RunCommand(command)))
		End Sub
		AddHandler dialog.VisibleChanged, fill
		Try
			Return Dismiss(Sub() button.PerformClick())
		Finally
			RemoveHandler dialog.VisibleChanged, fill
		End Try
	End Function

	Private Function NodeOf(ByVal item As Object) As TreeNode
		Return form.FolderTree.Nodes.Cast(Of TreeNode)().First(Function(n) n.Tag Is item)
	End Function

	''' <summary>The rows of FileList as "name size".</summary>
	Private Function Rows() As String()
		Return Enumerable.Range(0, form.FileList.VirtualListSize).Select(Function(i) form.FileList.Items(i).Text & " " & form.FileList.Items(i).SubItems(2).Text).ToArray()
	End Function

	Private Function Selected() As String
		If form.FileList.SelectedIndices.Count <> 1 Then Return Nothing
		Return form.FileList.Items(form.FileList.SelectedIndices(0)).Text
	End Function

	Private Sub SelectRow(ByVal name As String)
		form.FileList.SelectedIndices.Clear()
		form.FileList.SelectedIndices.Add(Enumerable.Range(0, form.FileList.VirtualListSize).First(Function(i) form.FileList.Items(i).Text = name))
	End Sub

	Private Sub ClickColumn(ByVal column As ItemComparer.SortColumn)
		GetType(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.FileList, New Object() {New ColumnClickEventArgs(column)})
	End Sub

	<Fact>
	Public Sub AFolderShowsItsRowsSizesAndTotalAndExpandsAndCollapses()
		Dim fat As TreeNode = form.FolderTree.SelectedNode
		Dim folder As TreeNode = fat.Nodes.Cast(Of TreeNode)().Single()
		Assert.Equal(New String() {"a long file name.bin 2.93 KB", "hello world.txt 25 B", "second note.txt 4 B", folder.Text & " 175 B"}.OrderBy(Function(r) r), Rows().OrderBy(Function(r) r))
		Assert.StartsWith(AppState.FormatSize(3204) & StringTable.GetString(-1732835224) & "4", form.PathLabel.Text)
		Assert.False(form.RemoveButton.Enabled)

		' Selecting expanded the node (nodeopen): the folder has a node with a placeholder under it.
		Assert.True(fat.IsExpanded)
		form.FolderTree.SelectedNode = folder
		Assert.Equal(New String() {"inner note.txt 25 B", "small picture.png 150 B"}, Rows())

		fat.Collapse()
		Assert.Null(fat.Nodes.Cast(Of TreeNode)().Single().Tag)
	End Sub

	<Fact>
	Public Sub ASizeColumnClickSortsBySizeAndASecondReversesIt()
		ClickColumn(ItemComparer.SortColumn.Size)
		Dim folder As String = form.FolderTree.SelectedNode.Nodes(0).Text
		Dim ascending As String() = {"second note.txt 4 B", "hello world.txt 25 B", folder & " 175 B", "a long file name.bin 2.93 KB"}
		Assert.Equal(ascending, Rows())
		ClickColumn(ItemComparer.SortColumn.Size)
		Assert.Equal(ascending.Reverse(), Rows())
	End Sub

	<Fact>
	Public Sub ATextFileShowsItsTextAndHexAndAPictureShowsItsImage()
		SelectRow("hello world.txt")
		Assert.Equal("hello from the text file", form.TextPreview.Text.TrimEnd())
		Assert.StartsWith("00000000  68 65 6C 6C 6F 20 66 72  6F 6D 20 74 68 65 20 74  hello from the t", form.HexPreview.Text)
		Assert.Equal(New TabPage() {form.TextTab, form.LogTab}, form.ContentTabs.TabPages.Cast(Of TabPage)())

		form.FolderTree.SelectedNode = form.FolderTree.SelectedNode.Nodes(0)
		SelectRow("small picture.png")
		Assert.Equal(New Drawing.Size(8, 8), form.PreviewImage.Image.Size)
		Assert.Equal(New TabPage() {form.ImageTab, form.LogTab}, form.ContentTabs.TabPages.Cast(Of TabPage)())
	End Sub

	<Fact>
	Public Sub FiltersByPartOfANameAndBySizeAreAddedAndRemoved()
		Search(form.AddButton, "picture", IssueForm.NavigationCommand.AddFilter)
		Assert.IsType(Of FileSearch.SearchFilter)(form.FolderTree.SelectedNode.Tag)
		Assert.Equal(New String() {"small picture.png 150 B"}, Rows())
		Assert.True(form.RemoveButton.Enabled)

		Search(form.AddButton, "", IssueForm.NavigationCommand.AddFilter, "20", "30")
		Assert.Equal(New String() {"hello world.txt 25 B", "inner note.txt 25 B"}, Rows())

		Dim count As Integer = form.FolderTree.Nodes.Count
		form.RemoveButton.PerformClick()
		Assert.Equal(count - 1, form.FolderTree.Nodes.Count)
		Assert.Equal(1, FileSearch._filters.Count)
	End Sub

	<Fact>
	Public Sub FindNextThenFindPreviousComesBackToTheSameFile()
		Search(form.AddButton, "txt", IssueForm.NavigationCommand.FindNext)
		Assert.Equal("hello world.txt", Selected())
		form.NextButton.PerformClick()
		Assert.Equal("second note.txt", Selected())
		form.PreviousButton.PerformClick()
		Assert.Equal("hello world.txt", Selected())

		' Past the rows, the search goes on in the tree: the picture is found in its folder.
		Search(form.AddButton, "png", IssueForm.NavigationCommand.FindNext)
		Assert.Same(GlobalState.TypeHandlers(FileSystemDefs.FsType.FAT), form.FolderTree.SelectedNode.Parent.Tag)
		Assert.Equal("small picture.png", Selected())
	End Sub

	<Fact>
	Public Sub NothingIsFoundForANameThatIsNotThere()
		Dim shown As List(Of String) = Search(form.AddButton, "no such name", IssueForm.NavigationCommand.FindNext)
		Assert.Equal(New String() {StringTable.GetString(-1732826520)}, shown)
		Assert.Null(Selected())
	End Sub

End Class
