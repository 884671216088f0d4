Imports System.Windows.Forms

''' <summary>
''' The start page's sources, listed as RunStart lists them (ScanAndPopulate) from drive
''' images in the DRIVE_IMAGES folder, and images opened and closed as the start page does.
''' </summary>
Public Class StartPageTests
	Implements IDisposable

	''' <summary>
	''' A fresh temporary folder that becomes the drive-image folder, so ListSources only sees the
	''' images a test saves here.
	''' </summary>
	Private ReadOnly _dir As String = TestImages.NewFolder()
	''' <summary>
	''' Kept so Dispose can restore the variable for later tests.
	''' </summary>
	Private ReadOnly _saved As String = Environment.GetEnvironmentVariable(HostDrives.FolderVariable)
	''' <summary>
	''' Never shown; ScanAndPopulate fills it, and its item tags are the listed sources.
	''' </summary>
	Private ReadOnly _list As New ListView()

	Public Sub New()
		' Set before any test lists sources, so each listing reads from _dir.
		Environment.SetEnvironmentVariable(HostDrives.FolderVariable, _dir)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' Listed tags and both ScanState lists are combined so every opened image can be closed.
		' OfType keeps only file-backed entries, which are the ones with Close.
		Dim opened = _list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Tag).Concat(ScanState.Items).Concat(ScanState.PendingItems)
		For Each disk In opened.OfType(Of AppInfo.SizedFileEntry)().ToList()
			disk.Close()
		Next
		' These lists are shared, so they are cleared to keep one test's sources out of the next.
		ScanState.PendingItems.Clear()
		ScanState.Items.Clear()
		Environment.SetEnvironmentVariable(HostDrives.FolderVariable, _saved)
		_list.Dispose()
		' Runs last, after the images in the folder have been closed.
		Directory.Delete(_dir, True)
	End Sub

	Private Function Save(name As String, img As Byte()) As String
		' A file saved directly in _dir is a drive image. disk0.img is listed as
		' PhysicalDrivePath(0).
		Dim file = Path.Combine(_dir, name)
		IO.File.WriteAllBytes(file, img)
		Return file
	End Function

	''' <summary>A 2048-sector disk whose MBR holds one Linux partition (type 83h).</summary>
	Private Shared Function MbrDisk(start As Integer, length As Integer) As Byte()
		' 2048 sectors of 512 bytes.
		Dim img(2048 * 512 - 1) As Byte
		' Offset 446 is the first MBR partition entry: type at +4, start sector at +8, sector
		' count at +12. MbrDisk(64, 1024) spans sectors 64 to 1087.
		img(446 + 4) = &H83 : Put(img, 446 + 8, start, 4) : Put(img, 446 + 12, length, 4)
		' The 55h AAh boot signature at 510–511 marks the MBR as valid.
		img(510) = &H55 : img(511) = &HAA
		Return img
	End Function

	''' <summary>Fills the list as RunStart and ReloadButton do and returns the listed sources.</summary>
	Private Function ListSources() As List(Of AppInfo.Disk)
		DuplicateScanner.ScanAndPopulate(_list, Nothing)
		' DirectCast throws if any tag is not an AppInfo.Disk.
		Return _list.Items.Cast(Of ListViewItem)().Select(Function(i) DirectCast(i.Tag, AppInfo.Disk)).ToList()
	End Function

	<Fact>
	Public Sub MbrDiskIsListedWithItsPartition()
		Save("disk0.img", MbrDisk(64, 1024))
		Dim listed = ListSources()
		Assert.Equal(2, listed.Count)
		Dim disk = Assert.Single(listed.OfType(Of ScanState.PhysicalDrive)())
		Assert.Equal(HostDrives.PhysicalDrivePath(0), disk.GetPath())
		Assert.Equal(AppInfo.NodeKind3.PhysicalDisk, disk.DeviceKind)
		Dim part = Assert.Single(listed.OfType(Of CacheModule.OffsetSegment)())
		' The partition's first child is the drive it was read from, so StartOffset and Capacity
		' are in that drive's sectors.
		Assert.Same(disk, part.Children(0))
		Assert.Equal(64L, part.StartOffset())
		Assert.Equal(1024L, part.Capacity)
		Assert.Equal(AppInfo.NodeKind3.LogicalVolume, part.DeviceKind)
	End Sub

	<Fact>
	Public Sub TwoRaid1MembersAreListedAsOneVolume()
		' Two RAID level 1 members sharing id 75. Each is DataOff + DataSize = 272 sectors long.
		Dim members = V12Members(1, 0, 2, 75)
		For role = 0 To 1
			' Writes 4242 at each member's first data sector (16). Both mirrors agree, so the
			' volume shows it at its sector 0.
			Put(members(role), DataOff * 512, 4242, 4)
			Save("disk" & role & ".img", members(role))
		Next
		Dim listed = ListSources()
		Assert.Equal(2, listed.OfType(Of ScanState.PhysicalDrive)().Count())
		Dim volume = Assert.Single(listed.Where(Function(d) Not TypeOf d Is ScanState.PhysicalDrive))
		' A mirror holds one member's data, so the capacity equals DataSize.
		Assert.Equal(256L, volume.Capacity)
		Dim block As AppInfo.SectorBuffer = Nothing
		Assert.True(volume.TryReadBlock(0, block))
		Assert.Equal(4242, BitConverter.ToInt32(block.Data, 0))
	End Sub

	' An opened image is refused while listed (after a reload too) and accepted again once closed.
	<Fact>
	Public Sub ListedImageIsRefusedUntilClosed()
		' The image goes in a subfolder so it stays apart from the drive images saved directly in
		' _dir.
		Dim image = Path.Combine(Directory.CreateDirectory(Path.Combine(_dir, "opened")).FullName, "image.img")
		IO.File.WriteAllBytes(image, MbrDisk(64, 1024))
		Using form As New MainForm2()
			' canopen is private, so it is called through reflection; CBool unboxes its result.
			Dim canopen = Function(p As String) CBool(Invoke(form, "canopen", p))
			Assert.False(canopen(image & ".missing"))
			Assert.True(canopen(image))

			' As OpenFileMenuItem lists an accepted image; RunStart keeps it listed.
			Dim disk As New AppInfo.SizedFileEntry(image)
			ScanState.PendingItems.Add(disk)
			form.RunStart()
			Assert.False(canopen(image))

			Dim tile = form.TileView.Items.Cast(Of ListViewItem)().Single(Function(i) i.Tag Is disk)
			' Reading Handle forces the list view's window handle to be created before the tile is
			' selected.
			Assert.NotEqual(IntPtr.Zero, form.TileView.Handle)
			tile.Selected = True
			Assert.True(form.CloseMenuItem.Enabled)
			' Calls the private click handler directly, with the form as sender.
			Invoke(form, "CloseMenuItem_Click", form, EventArgs.Empty)
			Assert.DoesNotContain(disk, form.TileView.Items.Cast(Of ListViewItem)().Select(Function(i) i.Tag))
			Assert.DoesNotContain(disk, ScanState.PendingItems)
			Assert.Equal(AppInfo.NodeKind.Missing, disk.Kind)
			Assert.False(form.CloseMenuItem.Enabled)
			Assert.True(canopen(image))
		End Using
	End Sub

	' A drive letter over a partition, a disk its partition covers, and an image opened twice.
	<Fact>
	Public Sub PruningDropsSecondCopiesOfASource()
		Save("disk0.img", MbrDisk(64, 1024))
		' This partition runs from sector 1 to 2047, covering all of disk1.img after the MBR, so
		' the listing keeps the partition but not the drive.
		Save("disk1.img", MbrDisk(1, 2047))
		IO.File.WriteAllText(Path.Combine(_dir, "E.extent"), "0 32768 524288")
		Dim image = Path.Combine(Directory.CreateDirectory(Path.Combine(_dir, "opened")).FullName, "image.img")
		IO.File.WriteAllBytes(image, New Byte(65535) {})
		ScanState.PendingItems.Add(New AppInfo.SizedFileEntry(image))
		' The same image is added twice, but only one copy may be listed.
		ScanState.PendingItems.Add(New AppInfo.SizedFileEntry(image))

		Dim listed = ListSources()
		Dim letter = Assert.Single(listed.OfType(Of AppInfo.CharNode)())
		Assert.Equal(HostDrives.VolumePath("E"), letter.GetPath())
		Dim drives = listed.OfType(Of ScanState.PhysicalDrive)().ToList()
		Assert.Equal({HostDrives.PhysicalDrivePath(0)}, drives.Select(Function(d) d.GetPath()))
		Dim part = Assert.Single(listed.OfType(Of CacheModule.OffsetSegment)())
		Assert.Equal(1L, part.StartOffset())
		Assert.Equal(1, listed.Where(Function(d) d.GetPath() = image).Count())
		' The four sources are letter E, drive 0, disk1's partition and the image. Disk0's own
		' partition is not among them.
		Assert.Equal(4, listed.Count)
	End Sub

End Class
