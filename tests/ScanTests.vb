''' <summary>Scans of images made here, run as opendisk runs them (TestImages.Scan).</summary>
Public Class ScanTests
	Implements IDisposable

	Private ReadOnly hello As Byte() = System.Text.Encoding.ASCII.GetBytes("hello" & vbLf)
	Private ReadOnly gone As Byte() = System.Text.Encoding.ASCII.GetBytes("gone" & vbLf)
	Private ReadOnly big As Byte() = TestImages.Bytes(3000)

	''' <summary>An image file whose sectors BadFrom..BadTo-1 cannot be read, and which pauses the scan when PauseAt is read.</summary>
	Private Class TestDisk
		Inherits AppInfo.SizedFileEntry
		Friend BadFrom As Long = -1, BadTo As Long = -1, PauseAt As Long = -1

		Friend Sub New(ByVal path As String)
			MyBase.New(path)
		End Sub

		Friend Overrides Function TryReadBlock(ByVal sector As Long, ByRef block As AppInfo.SectorBuffer) As Boolean
			If sector = PauseAt Then AppState.IsPaused = True
			If sector >= BadFrom AndAlso sector < BadTo Then
				block = AppInfo.EmptyBuffer
				Return False
			End If
			Return MyBase.TryReadBlock(sector, block)
		End Function
	End Class

	Public Sub Dispose() Implements IDisposable.Dispose
		TestImages.EndScan()
	End Sub

	<Theory>
	<InlineData(16, 0)>
	<InlineData(32, 0)>
	<InlineData(16, 2048)>
	Public Sub FatVolumeIsFoundWithItsFolderLongNameAndDeletedFile(ByVal bits As Integer, ByVal hidden As Integer)
		' The long-named file first, so that on FAT16 the folder does not start at cluster 2.
		' With hidden sectors the image is a partition's volume, scanned from its own tile.
		Scan(New AppInfo.SizedFileEntry(MakeFat(bits, hidden, FileOf("A long file name.bin", big), Folder("DOCS"),
			FileOf("DOCS/HELLO.TXT", hello), FileOf("GONE.TXT", gone, True))))

		' The folder, the long-named file and the deleted file; the folder holds HELLO.TXT.
		Dim root As FoundFolders.ExplorerItem = GlobalState.TypeHandlers(FileSystemDefs.FsType.FAT)
		Assert.Equal(3, root.GetMatches().Count())
		Dim inFolder As CacheKey = SubFolder(root).GetMatches().Single()
		Assert.Equal(6L, inFolder.Size)
		Assert.Equal(hello, ReadBack(inFolder))

		Dim longName As CacheKey = Find(root, "A long file name.bin")
		Assert.Equal(3000L, longName.Size)
		Assert.False(longName.IsDeleted)
		Assert.Equal(big, ReadBack(longName))

		Dim deleted As CacheKey = root.GetMatches().Single(Function(c) c.IsDeleted)
		Assert.Equal(gone, ReadBack(deleted))
		Assert.Equal(3L, FsRegistry.CountOf(FileSystemDefs.FsType.FAT))
	End Sub

	<Fact>
	Public Sub Fat16FolderOverTwoClustersKeepsItsFilesWhenTheFirstFatCopyLeads()
		' 78 links of CHAIN.BIN let the FAT be rebuilt; MANY needs two 2 KiB clusters.
		Dim chain As Byte() = TestImages.Bytes(160000, 3)
		Dim entries As New List(Of Entry) From {FileOf("CHAIN.BIN", chain), Folder("MANY")}
		For n = 1 To 70
			entries.Add(FileOf("MANY/F" & n & ".TXT", hello))
		Next
		Dim img As String = MakeFat(16, 0, entries.ToArray())
		' A damaged link in the second FAT copy (after the reserved sectors and the first copy)
		' leaves the first copy with the most votes.
		Using fs As New FileStream(img, FileMode.Open)
			Dim boot(511) As Byte
			fs.Read(boot, 0, 512)
			fs.Position = (BitConverter.ToUInt16(boot, 14) + BitConverter.ToUInt16(boot, 22)) * 512L + 10 * 2
			fs.Write(New Byte(1) {}, 0, 2)
		End Using
		Scan(New AppInfo.SizedFileEntry(img))

		Dim root As FoundFolders.ExplorerItem = GlobalState.TypeHandlers(FileSystemDefs.FsType.FAT)
		Assert.Equal(70, SubFolder(root).GetMatches().Count())
		Assert.Equal(chain, ReadBack(root.GetMatches().Single(Function(c) c.Size = chain.Length)))
	End Sub

	<Fact>
	Public Sub HfsVolumeIsFoundWithItsFolderAndFiles()
		Scan(New AppInfo.SizedFileEntry(MakeHfs(Folder("Docs"), FileOf("Docs/Hello.txt", hello), FileOf("A long file name.bin", big))))

		Dim root As FoundFolders.ExplorerItem = GlobalState.TypeHandlers(FileSystemDefs.FsType.Hfs)
		Assert.Equal(New String() {"A long file name.bin", "Docs"}, Names(root))
		Assert.Equal(New String() {"Hello.txt"}, Names(Find(root, "Docs")))
		Assert.Equal(hello, ReadBack(Find(root, "Docs", "Hello.txt")))
		Assert.Equal(3000L, Find(root, "A long file name.bin").Size)
		Assert.Equal(big, ReadBack(Find(root, "A long file name.bin")))
		Assert.Equal(2L, FsRegistry.CountOf(FileSystemDefs.FsType.Hfs))
	End Sub

	<Fact>
	Public Sub BigEndianUfsVolumeIsFoundAndAFileBeyondTheDirectBlocksReadsBack()
		' 70000 bytes need more than the 12 direct 4 KiB blocks: the rest comes from the indirect block.
		Dim large As Byte() = TestImages.Bytes(70000, 2)
		Scan(New AppInfo.SizedFileEntry(MakeUfs(Folder("Docs"), FileOf("Docs/Hello.txt", hello), FileOf("A long file name.bin", big), FileOf("large.bin", large))))

		Dim root As FoundFolders.ExplorerItem = GlobalState.TypeHandlers(FileSystemDefs.FsType.UfsBE)
		Assert.Equal(New String() {"A long file name.bin", "Docs", "large.bin"}, Names(root))
		Assert.Equal(New String() {"Hello.txt"}, Names(Find(root, "Docs")))
		Assert.Equal(6L, Find(root, "Docs", "Hello.txt").Size)
		Assert.Equal(3000L, Find(root, "A long file name.bin").Size)
		Assert.Equal(large, ReadBack(Find(root, "large.bin")))
		Assert.Equal(3L, FsRegistry.CountOf(FileSystemDefs.FsType.UfsBE))
	End Sub

	<Theory>
	<InlineData(1)>
	<InlineData(3)>
	Public Sub TiffFoundBySignatureEndsAtItsLastStripWhenTheStripFieldsAreShorts(ByVal strips As Integer)
		' A little-endian TIFF at sector 4 of a blank disk: its directory holds only the strip
		' offsets and byte counts, as SHORTs, inline for one strip and after the directory for three.
		Dim tiff(511) As Byte, inline As Boolean = strips = 1
		Put(tiff, 0, &H2A4949, 4) : Put(tiff, 4, 8, 4) : Put(tiff, 8, 2, 2)
		For field = 0 To 1
			Dim entry As Integer = 10 + 12 * field
			Put(tiff, entry, If(field = 0, 273, 279), 2) : Put(tiff, entry + 2, 3, 2) : Put(tiff, entry + 4, strips, 4)
			Dim values As Integer = If(inline, entry + 8, 40 + 8 * field)
			If Not inline Then Put(tiff, entry + 8, values, 4)
			For n = 0 To strips - 1
				Put(tiff, values + 2 * n, If(field = 0, 100 + 100 * n, 100), 2)
			Next
		Next
		Dim img As String = Path.Combine(NewFolder(), "raw.img")
		Dim disk(128 * 512 - 1) As Byte
		Array.Copy(tiff, 0, disk, 4 * 512, tiff.Length)
		File.WriteAllBytes(img, disk)
		Scan(New AppInfo.SizedFileEntry(img))

		Dim found As CacheKey = SubFolder(GlobalState.TypeHandlers(FileSystemDefs.FsType.RAW)).GetMatches().Single()
		Assert.Equal(100L + 100 * strips, found.Size)
	End Sub

	<Theory>
	<InlineData(1000, False)>
	<InlineData(1001, True)>
	Public Sub MoreThanAThousandFatFilesAreListedAndShowTheEditionNotice(ByVal count As Integer, ByVal shown As Boolean)
		' A file first, so that the folder does not start at cluster 2. Each file fits in one
		' cluster, so only the folder's own clusters are linked in the FAT: too few to place it.
		Dim entries As New List(Of Entry) From {FileOf("FIRST.TXT", hello), Folder("MANY")}
		For n = 2 To count
			entries.Add(FileOf("MANY/F" & n & ".TXT", hello))
		Next
		Scan(New AppInfo.SizedFileEntry(MakeFat(16, 0, entries.ToArray())))
		Assert.Equal(CLng(count), FsRegistry.CountOf(FileSystemDefs.FsType.FAT))
		Assert.Equal(count - 1, SubFolder(GlobalState.TypeHandlers(FileSystemDefs.FsType.FAT)).GetMatches().Count())

		' No licence here: the edition is the lowest, below what Windows file systems need.
		Using form As New MainForm2()
			TestImages.Invoke(form, "checksupport")
			Assert.Equal(shown, form.InfoLabel.Available)
			If shown Then Assert.EndsWith(VolumeProbe.GetKindName(DiskKind.Windows).ToUpper(), form.InfoLabel.Text)
			' Back on the start page the notice goes with the cleared results, and the next tick
			' does not bring it back.
			TestImages.Invoke(form, "clearview")
			TestImages.Invoke(form, "checksupport")
			Assert.False(form.InfoLabel.Available)
		End Using
	End Sub

	<Fact>
	Public Sub UnreadableSectorsAreCountedAndTheScanGoesOn()
		Dim disk As New TestDisk(MakeFat(16, 0, FileOf("hello world.txt", hello))) With {.BadFrom = 1000, .BadTo = 1100}
		Scan(disk)

		Assert.Equal(100L, BlockWriter.FailedBlocks)
		Assert.Equal(100L, GlobalState.ErrorCount)
		Assert.Equal((disk.Capacity - 100) * 512, GlobalState.BytesRead)
		Assert.Equal(1.0, GlobalState.Progress)
		Assert.NotNull(Find(GlobalState.TypeHandlers(FileSystemDefs.FsType.FAT), "hello world.txt"))
	End Sub

	<Fact>
	Public Sub APausedScanDoesNotAdvanceUntilResumed()
		' The disk pauses the scan (as ToggleButton does) when sector 2000 is read.
		Scan(New TestDisk(MakeFat(16, 0, FileOf("HELLO.TXT", hello))) With {.PauseAt = 2000}, False)
		Dim until As Date = Now.AddSeconds(30)
		While Not BlockWriter.Suspended AndAlso Now < until
			Threading.Thread.Sleep(10)
		End While
		Threading.Thread.Sleep(200)
		Dim read As Long = GlobalState.BytesRead, progress As Double = GlobalState.Progress
		Threading.Thread.Sleep(300)

		Assert.True(GlobalState.IsCancelled, "the scan should still be running")
		Assert.Equal(read, GlobalState.BytesRead)
		Assert.Equal(progress, GlobalState.Progress)
		Assert.True(progress < 1.0)

		AppState.IsPaused = False
		WaitForScan()
		Assert.Equal(1.0, GlobalState.Progress)
	End Sub

End Class
