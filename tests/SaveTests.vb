Imports System.Windows.Forms

''' <summary>
''' Saving found files of a scanned FAT image the way savefound does after its FolderDialog:
''' inside an ActionScope, through MainForm2.savekeys.
''' </summary>
Public Class SaveTests
	Implements IDisposable

	Private ReadOnly first As Byte() = Bytes(3000, 3), second As Byte() = Bytes(700, 4), inner As Byte() = Bytes(5000, 5)
	Private ReadOnly deep As Byte() = Bytes(100, 6), gone As Byte() = Bytes(1500, 7)
	Private ReadOnly form As New MainForm2()
	Private ReadOnly root As FoundFolders.ExplorerItem
	' The destination sits one level down, so that a found folder name leading up stays in the test's folder.
	Private ReadOnly target As String = Path.Combine(NewFolder(), "saved")

	Public Sub New()
		Scan(New AppInfo.SizedFileEntry(MakeFat(32, 0, FileOf("first file.bin", first), FileOf("second file.txt", second),
			Folder("some folder"), FileOf("some folder/inner file.bin", inner), Folder("some folder/deeper folder"),
			FileOf("some folder/deeper folder/deep file.bin", deep), FileOf("gone file.bin", gone, True))))
		root = GlobalState.TypeHandlers(FileSystemDefs.FsType.FAT)
		Directory.CreateDirectory(target)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' A new start clears a cancel left by a failed test.
		ActionScope.Start(String.Empty, False, False, Nothing)
		ActionScope.Finish()
		form.Dispose()
		TestImages.EndScan()
	End Sub

	''' <summary>Saves keys into target as savefound does; returns {count, total}.</summary>
	Private Function Save(ByVal ParamArray keys As CacheKey()) As Long()
		Dim count As Integer, total As Long
		ActionScope.Start("save test", False, True, Nothing)
		form.savekeys(keys, target, count, total)
		ActionScope.Finish()
		Return New Long() {count, total}
	End Function

	<Fact>
	Public Sub SavingTwoFilesAndAFolderWritesTheirBytesInTheirStructure()
		Dim folder As FoundFolders.ExplorerItem = SubFolder(root)
		Assert.Equal(New Long() {4, 3000 + 700 + 5000 + 100}, Save(Find(root, "first file.bin"), Find(root, "second file.txt"), folder))

		Assert.Equal(first, File.ReadAllBytes(Path.Combine(target, "first file.bin")))
		Assert.Equal(second, File.ReadAllBytes(Path.Combine(target, "second file.txt")))
		' The folders are saved under the names they are found by.
		Dim saved As String = Path.Combine(target, folder.GetDisplayName())
		Assert.Equal(inner, File.ReadAllBytes(Path.Combine(saved, "inner file.bin")))
		Assert.Equal(deep, File.ReadAllBytes(Path.Combine(saved, SubFolder(folder).GetDisplayName(), "deep file.bin")))
	End Sub

	<Fact>
	Public Sub ADeletedFileIsSaved()
		Dim deleted As CacheKey = Find(root, "gone file.bin")
		Assert.True(deleted.IsDeleted)
		Assert.Equal(New Long() {1, 1500}, Save(deleted))
		Assert.Equal(gone, File.ReadAllBytes(Path.Combine(target, "gone file.bin")))
	End Sub

	<Fact>
	Public Sub AClashGetsAUniqueName()
		Save(Find(root, "first file.bin"))
		Save(Find(root, "first file.bin"))
		' GetUniquePath numbers the whole name: "name - 1)".
		Assert.Equal(New String() {"first file.bin", "first file.bin - 1)"}, Directory.GetFiles(target).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n, StringComparer.Ordinal))
		Assert.Equal(first, File.ReadAllBytes(Path.Combine(target, "first file.bin - 1)")))
	End Sub

	<Fact>
	Public Sub ACancelledSaveStops()
		Dim count As Integer, total As Long
		ActionScope.Start("save test", False, True, Nothing)
		Dim window As Form = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Text = "save test")
		Dim cancel As Button = window.Controls.OfType(Of Button)().Single()
		' The click is handled at the first event pump, after the first file is written.
		window.BeginInvoke(New MethodInvoker(AddressOf cancel.PerformClick))
		form.savekeys({Find(root, "first file.bin"), Find(root, "second file.txt")}, target, count, total)
		Assert.True(ActionScope.IsCancelled())
		ActionScope.Finish()

		Assert.Equal(1, count)
		Assert.Equal(New String() {"first file.bin"}, Directory.GetFiles(target).Select(AddressOf Path.GetFileName))
		Assert.DoesNotContain(window, Application.OpenForms.Cast(Of Form)())
		' The next action starts uncancelled.
		Assert.Equal(New Long() {1, 700}, Save(Find(root, "second file.txt")))
	End Sub

End Class
