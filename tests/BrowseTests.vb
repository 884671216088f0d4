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
			FileOf("quarterly report.doc", WordDocument()), Folder("my docs"), FileOf("my docs/small picture.png", Picture()), FileOf("my docs/inner note.txt", hello)))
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

	''' <summary>
	''' A Word 97 document in a compound file of 512-byte sectors: the FAT in sector 0, the
	''' directory in 1, the WordDocument stream in 2-9 and the table stream in 10-17 (the streams'
	''' names are the program's tokens). The table stream holds a formatting entry with two bytes of
	''' its own, then the piece table: "Hello from Word " as 8-bit text at 2048 (its offset is
	''' stored doubled, with bit 30 set), then "in two pieces" as UTF-16 at 3072.
	''' </summary>
	Private Shared Function WordDocument() As Byte()
		Dim file(18 * 512 + 511) As Byte, w = 3 * 512, t = 11 * 512
		BitConverter.GetBytes(&HE11AB1A1E011CFD0UL).CopyTo(file, 0)
		Put(file, &H18, &H3E, 2) : Put(file, &H1A, 3, 2) : Put(file, &H1C, &HFFFE, 2) : Put(file, &H1E, 9, 2) : Put(file, &H20, 6, 2)
		Put(file, &H2C, 1, 4) : Put(file, &H30, 1, 4) : Put(file, &H38, 4096, 4) : Put(file, &H3C, -2, 4) : Put(file, &H44, -2, 4)
		For i = 0 To 108
			Put(file, &H4C + i * 4, If(i = 0, 0, -1), 4)
		Next
		For s = 0 To 127
			Put(file, 512 + s * 4, If(s = 0, -3, If(s = 1 OrElse s = 9 OrElse s = 17, -2, If(s < 17, s + 1, -1))), 4)
		Next
		Dim tableName = StringTable.GetString(-1732817002) & 0.ToString(StringTable.GetString(-1732796093)) & StringTable.GetString(-1732795976)
		Dim entries = {Tuple.Create("Root Entry", 5, -1, 1, -2, 0), Tuple.Create(StringTable.GetString(-1732796158), 2, 2, -1, 2, 4096), Tuple.Create(tableName, 2, -1, -1, 10, 4096)}
		For i = 0 To 2
			Dim d = 1024 + i * 128, e = entries(i)
			System.Text.Encoding.Unicode.GetBytes(e.Item1).CopyTo(file, d)
			Put(file, d + &H40, (e.Item1.Length + 1) * 2, 2) : file(d + &H42) = CByte(e.Item2) : Put(file, d + &H44, -1, 4)
			Put(file, d + &H48, e.Item3, 4) : Put(file, d + &H4C, e.Item4, 4) : Put(file, d + &H74, e.Item5, 4) : Put(file, d + &H78, e.Item6, 4)
		Next
		Put(file, w, &HA5EC, 2) : Put(file, w + 418, 0, 4) : Put(file, w + 422, 33, 4)
		System.Text.Encoding.ASCII.GetBytes("Hello from Word ").CopyTo(file, w + 2048)
		System.Text.Encoding.Unicode.GetBytes("in two pieces").CopyTo(file, w + 3072)
		file(t) = 1 : Put(file, t + 1, 2, 2) : file(t + 5) = 2 : Put(file, t + 6, 28, 4)
		Put(file, t + 10, 0, 4) : Put(file, t + 14, 16, 4) : Put(file, t + 18, 29, 4)
		Put(file, t + 24, &H40000000 Or 4096, 4) : Put(file, t + 32, 3072, 4)
		Return file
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
		Assert.Equal(New String() {"a long file name.bin 2.93 KB", "hello world.txt 25 B", "second note.txt 4 B", "quarterly report.doc 9.50 KB", folder.Text & " 175 B"}.OrderBy(Function(r) r), Rows().OrderBy(Function(r) r))
		Assert.StartsWith(AppState.FormatSize(3204 + 9728) & StringTable.GetString(-1732835224) & "5", form.PathLabel.Text)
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
		Dim ascending As String() = {"second note.txt 4 B", "hello world.txt 25 B", folder & " 175 B", "a long file name.bin 2.93 KB", "quarterly report.doc 9.50 KB"}
		Assert.Equal(ascending, Rows())
		ClickColumn(ItemComparer.SortColumn.Size)
		Assert.Equal(ascending.Reverse(), Rows())
	End Sub

	<Fact>
	Public Sub ATextFileAndAWordDocumentShowTheirTextAndAPictureShowsItsImage()
		SelectRow("hello world.txt")
		Assert.Equal("hello from the text file", form.TextPreview.Text.TrimEnd())
		Assert.StartsWith("00000000  68 65 6C 6C 6F 20 66 72  6F 6D 20 74 68 65 20 74  hello from the t", form.HexPreview.Text)
		Assert.Equal(New TabPage() {form.TextTab, form.LogTab}, form.ContentTabs.TabPages.Cast(Of TabPage)())

		' A Word document shows the text of its pieces, read through its piece table.
		SelectRow("quarterly report.doc")
		Assert.Equal("Hello from Word in two pieces", form.TextPreview.Text)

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
