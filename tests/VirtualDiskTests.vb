' Virtual disks: md arrays and LVM volumes assembled from member images opened as the
' start page opens image files, read back, exported/imported as XML and saved/loaded as state.
Public Class VirtualDiskTests
	Implements IDisposable

	Private ReadOnly _dir As String = TestImages.NewFolder()
	Private ReadOnly _opened As New List(Of AppInfo.SizedFileEntry)
	Private ReadOnly _rnd As New Random(8)

	Public Sub Dispose() Implements IDisposable.Dispose
		For Each disk In _opened
			ScanState.PendingItems.Remove(disk)
			disk.Close()
		Next
		Directory.Delete(_dir, True)
	End Sub

	''' <summary>Member images with an md v0.90 superblock at the end; data from sector 0.</summary>
	Private Shared Function V090Members(level As Integer, layout As Integer, n As Integer) As Byte()()
		Dim imgs(n - 1)() As Byte
		For role = 0 To n - 1
			Dim img((DataSize + 128) * 512 - 1) As Byte, sb = DataSize * 512
			Put(img, sb, &HA92B4EFCL, 4) : Put(img, sb + 8, 90, 4) : Put(img, sb + 20, 1234, 4)
			Put(img, sb + 28, level, 4) : Put(img, sb + 32, DataSize \ 2, 4) : Put(img, sb + 36, n, 4)
			Put(img, sb + 40, n, 4) : Put(img, sb + 256, layout, 4) : Put(img, sb + 260, Chunk * 512, 4)
			Put(img, sb + 3980, role, 4)
			imgs(role) = img
		Next
		Return imgs
	End Function

	''' <summary>Copies array chunk c of data to chunk row of a member whose data starts at start.</summary>
	Private Shared Sub PutChunk(data As Byte(), c As Long, img As Byte(), start As Integer, row As Long)
		Array.Copy(data, c * Chunk * 512, img, (start + row * Chunk) * 512, Chunk * 512)
	End Sub

	''' <summary>md RAID5 left-symmetric (layout 2): data chunks follow the rotating parity chunk.</summary>
	Private Function Raid5(imgs As Byte()(), start As Integer) As Byte()
		Dim n = imgs.Length
		Dim data(DataSize * (n - 1) * 512 - 1) As Byte
		_rnd.NextBytes(data)
		For row = 0 To DataSize \ Chunk - 1
			Dim p = n - 1 - row Mod n
			For k = 0 To n - 2
				PutChunk(data, row * (n - 1) + k, imgs((p + 1 + k) Mod n), start, row)
			Next
			For i = 0 To Chunk * 512 - 1
				Dim x As Byte = 0
				For m = 0 To n - 1
					If m <> p Then x = x Xor imgs(m)((start + row * Chunk) * 512 + i)
				Next
				imgs(p)((start + row * Chunk) * 512 + i) = x
			Next
		Next
		Return data
	End Function

	''' <summary>Saves the images and opens them as the start page's Open file does.</summary>
	Private Function Open(name As String, imgs As Byte()()) As List(Of AppInfo.Disk)
		Dim disks As New List(Of AppInfo.Disk)
		For i = 0 To imgs.Length - 1
			Dim file = Path.Combine(_dir, name & i & ".img")
			IO.File.WriteAllBytes(file, imgs(i))
			Dim disk As New AppInfo.SizedFileEntry(file)
			_opened.Add(disk)
			disks.Add(disk)
		Next
		Return disks
	End Function

	Private Shared Function Recover(disks As List(Of AppInfo.Disk)) As AppInfo.Disk
		Dim found = DiskScanner.RecoverVolumes(disks, New List(Of AppInfo.Disk), Nothing)
		Assert.Equal(1, found.Count)
		Return found(0)
	End Function

	Private Shared Function ReadAll(disk As AppInfo.Disk) As Byte()
		Dim buffer(CInt(disk.Capacity * 512) - 1) As Byte
		disk.Transfer(0, 0, buffer.Length, buffer, 0)
		Return buffer
	End Function

	Private Shared Function ReadBySector(disk As AppInfo.Disk) As Byte()
		Dim buffer(CInt(disk.Capacity * 512) - 1) As Byte
		For s = 0 To disk.Capacity - 1
			Dim block As AppInfo.SectorBuffer = Nothing
			Assert.True(disk.TryReadBlock(s, block))
			Array.Copy(block.Data, 0, buffer, s * 512, 512)
		Next
		Return buffer
	End Function

	<Fact>
	Public Sub Raid0ReadsBackTheStripedBytes()
		Dim imgs = V12Members(0, 0, 3, 70)
		Dim data(DataSize * 3 * 512 - 1) As Byte
		_rnd.NextBytes(data)
		For c = 0 To DataSize * 3 \ Chunk - 1
			PutChunk(data, c, imgs(c Mod 3), DataOff, c \ 3)
		Next
		Dim volume = Recover(Open("r0_", imgs))
		Assert.IsType(Of CacheModule.NamedReadPlan)(volume)
		Assert.Equal(data, ReadAll(volume))
	End Sub

	<Fact>
	Public Sub Raid1ReadsBackFromEitherMember()
		Dim imgs = V12Members(1, 0, 2, 71)
		Dim data(DataSize * 512 - 1) As Byte
		_rnd.NextBytes(data)
		For Each img In imgs
			Array.Copy(data, 0, img, DataOff * 512, data.Length)
		Next
		Dim disks = Open("r1_", imgs)
		Assert.Equal(data, ReadAll(Recover(disks)))
		Assert.Equal(data, ReadAll(Recover(New List(Of AppInfo.Disk) From {disks(1)})))
	End Sub

	<Fact>
	Public Sub Raid5ReadsBackAndRebuildsAMissingMember()
		Dim imgs = V12Members(5, 2, 3, 72)
		Dim data = Raid5(imgs, DataOff)
		Dim disks = Open("r5_", imgs)
		Dim volume = Recover(disks)
		Assert.Equal(CLng(DataSize) * 2, volume.Capacity)
		Assert.Equal(data, ReadAll(volume))
		disks.RemoveAt(1)
		Dim degraded = Recover(disks)
		Assert.Equal(AppInfo.NodeKind.RepairByRead, degraded.Kind)
		Assert.Equal(data, ReadAll(degraded))
		Assert.Equal(data, ReadBySector(degraded))
	End Sub

	<Fact>
	Public Sub Raid5WithV090SuperblocksReadsBackWithAMemberMissing()
		Dim imgs = V090Members(5, 2, 3)
		Dim data = Raid5(imgs, 0)
		Dim disks = Open("v090_", imgs)
		disks.RemoveAt(0)
		Assert.Equal(data, ReadAll(Recover(disks)))
	End Sub

	' Each member's span is a whole number of chunks and is used whole (md linear rounds spans
	' down to chunks and drops nothing more).
	<Fact>
	Public Sub LinearArrayJoinsWholeMembers()
		Dim imgs = V12Members(-1, 0, 2, 73)
		Dim data(DataSize * 2 * 512 - 1) As Byte
		_rnd.NextBytes(data)
		For i = 0 To 1
			Array.Copy(data, i * DataSize * 512, imgs(i), DataOff * 512, DataSize * 512)
		Next
		Dim volume = Recover(Open("lin_", imgs))
		Assert.Equal(CLng(DataSize) * 2, volume.Capacity)
		Assert.Equal(data, ReadAll(volume))
	End Sub

	' Exported as the Settings menu does, imported through LoadConfiguration with the members open.
	<Fact>
	Public Sub Raid5LayoutSurvivesXmlExportAndImport()
		Dim imgs = V12Members(5, 2, 3, 74)
		Dim data = Raid5(imgs, DataOff)
		Dim disks = Open("x5_", imgs)
		Dim volume = Recover(disks)
		Dim file = Path.Combine(_dir, "layout.xml")
		Using writer = System.Xml.XmlWriter.Create(file, New System.Xml.XmlWriterSettings() With {.Indent = True})
			volume.WriteXml(writer)
		End Using
		ScanState.PendingItems.AddRange(disks)
		Dim loaded = CacheModule.LoadConfiguration(file)
		Assert.IsType(Of CacheModule.ParityVolume)(loaded)
		Assert.Equal(volume.ToConfigText(), loaded.ToConfigText())
		Assert.Equal(data, ReadAll(loaded))
	End Sub

	Private Shared Function T(id As Integer) As String
		Return StringTable.GetString(id)
	End Function

	''' <summary>
	''' An LVM2 physical volume: label in sector 1, metadata area at 4 KiB, data at 32 KiB. The
	''' metadata area's second location entry is empty (offset 512, length 0).
	''' </summary>
	Private Shared Function Pv(uuid As String, metadata As String) As Byte()
		Dim img((64 + DataSize) * 512 - 1) As Byte, l = 512
		Text.Encoding.ASCII.GetBytes("LABELONE").CopyTo(img, l)
		Put(img, l + 8, 1, 8) : Put(img, l + 20, 32, 4)
		Text.Encoding.ASCII.GetBytes("LVM2 001" & uuid).CopyTo(img, l + 24)
		Put(img, l + 64, img.Length, 8) : Put(img, l + 72, 32768, 8) : Put(img, l + 104, 4096, 8) : Put(img, l + 112, 28672, 8)
		Dim m = 4096, bytes = Text.Encoding.ASCII.GetBytes(metadata)
		Text.Encoding.ASCII.GetBytes(" LVM2 x[5A%r0N*>").CopyTo(img, m + 4)
		Put(img, m + 20, 1, 4) : Put(img, m + 24, 4096, 8) : Put(img, m + 32, 28672, 8)
		Put(img, m + 40, 512, 8) : Put(img, m + 48, bytes.Length, 8) : Put(img, m + 64, 512, 8)
		bytes.CopyTo(img, m + 512)
		Return img
	End Function

	''' <summary>
	''' VG vg0 (extent 16 sectors) with pv0, pv1 (16 extents each from sector 64) and lv0: two
	''' linear segments, pv0's extents then pv1's. The metadata is written with the program's
	''' hidden-string tokens where real LVM text has its keywords and punctuation: the parser
	''' splits and matches on those tokens, so text in plain LVM syntax yields no volume.
	''' </summary>
	Private Function LvmVolumes(data As Byte()) As List(Of AppInfo.Disk)
		Dim eq = T(-1732836515), q = T(-1732815983), ob = T(-1732833787), cb = T(-1732833667)
		Dim ua = New String("A"c, 32), ub = New String("B"c, 32)
		Dim words As New List(Of String) From {"vg0", ob, T(-1732836431) & eq & "16", T(-1732833568), ob}
		For Each p In {"pv0" & ua, "pv1" & ub}
			words.AddRange({p.Substring(0, 3), ob, T(-1732833710) & eq & q & p.Substring(3) & q, T(-1732833717) & eq & "64", T(-1732833606) & eq & "16", cb})
		Next
		words.AddRange({cb, T(-1732833589), ob, "lv0", ob, T(-1732837252) & eq & "2"})
		For s = 1 To 2
			words.AddRange({T(-1732837285) & s, ob, T(-1732837299) & eq & (s - 1) * 16, T(-1732837192) & eq & "16",
				T(-1732837209) & eq & q & T(-1732836389) & q, T(-1732837222) & eq & "1", T(-1732833483), "pv" & (s - 1), "0", "]", cb})
		Next
		words.AddRange({cb, cb, cb})
		Dim metadata = String.Join(T(-1732811493), words)
		Dim a = Pv(ua, metadata), b = Pv(ub, metadata)
		Array.Copy(data, 0, a, 64 * 512, DataSize * 512)
		Array.Copy(data, DataSize * 512, b, 64 * 512, DataSize * 512)
		Return PackageLoader.CollectNodes(Open("pv", {a, b}), New List(Of AppInfo.Disk), New List(Of AppInfo.Disk), Nothing)
	End Function

	<Fact>
	Public Sub LvmLinearVolumeOverTwoDisksReadsBack()
		Dim data(DataSize * 2 * 512 - 1) As Byte
		_rnd.NextBytes(data)
		Dim volumes = LvmVolumes(data)
		' One volume per metadata copy (both disks hold one); the start page drops the duplicate.
		Assert.Equal(2, volumes.Count)
		Assert.Equal("vg0" & T(-1732811603) & "lv0", volumes(0).GetPath())
		Assert.Equal(CLng(DataSize) * 2, volumes(0).Capacity)
		Assert.Equal(data, ReadAll(volumes(0)))
	End Sub

	''' <summary>Saves disk's state as WriteDisk does and loads it back; the load reads all that was saved.</summary>
	Private Shared Function SavedAndLoaded(disk As AppInfo.Disk) As AppInfo.Disk
		Using stream As New MemoryStream()
			CacheModule.LongIO.BeginWrite(stream)
			AppInfo.WriteDisk(disk)
			stream.Position = 0
			CacheModule.LongIO.BeginRead(stream)
			Dim loaded = AppInfo.ReadDisk()
			Assert.Equal(stream.Length, stream.Position)
			Return loaded
		End Using
	End Function

	<Fact>
	Public Sub NestedLayoutSurvivesStateSaveAndLoad()
		Dim data(DataSize * 2 * 512 - 1) As Byte
		_rnd.NextBytes(data)
		Dim volume = LvmVolumes(data)(0)
		Dim loaded = SavedAndLoaded(volume)
		Assert.IsType(volume.GetType(), loaded)
		Assert.Equal(volume.GetPath(), loaded.GetPath())
		Assert.Equal(volume.ToConfigText(), loaded.ToConfigText())
		Assert.Equal(data, ReadAll(loaded))
	End Sub

	' The members go with their types and the step with them; an absent member stays Nothing.
	<Fact>
	Public Sub RingGroupWithAnAbsentMemberSurvivesStateSaveAndLoad()
		Dim ring As New CacheModule.RingGroup With {._origin = 8, ._step = 4}
		Dim disks = Open("ring", {TestImages.Bytes(32 * 512, 1), TestImages.Bytes(32 * 512, 2), TestImages.Bytes(32 * 512, 3)})
		ring._members = {disks(0), Nothing, disks(1), disks(2)}
		Dim loaded = DirectCast(SavedAndLoaded(ring), CacheModule.RingGroup)
		Assert.Null(loaded._members(1))
		For s = 8 To 39
			Dim want As AppInfo.SectorBuffer = Nothing, got As AppInfo.SectorBuffer = Nothing
			Assert.True(ring.TryReadBlock(s, want))
			Assert.True(loaded.TryReadBlock(s, got))
			Assert.Equal(want.Data, got.Data)
		Next
	End Sub

	' A chunk with no parity to rebuild from, whose data member is missing, reads as unreadable.
	<Fact>
	Public Sub AStripeWithoutParityIsUnreadableWhenItsDataIsMissing()
		Dim stripe As New CacheModule.ParityGroup.Stripe
		stripe.DataSlots.Add(0)
		Dim group As New CacheModule.ParityGroup(Chunk, 1, New List(Of CacheModule.ParityGroup.Stripe) From {stripe})
		group.AddChild(AppInfo.MissingDisk)
		Dim buffer = TestImages.Bytes(Chunk * 512)
		Assert.False(group.Transfer(0, 0, buffer.Length, buffer, 0))
		Assert.Equal(New Byte(Chunk * 512 - 1) {}, buffer)
	End Sub

End Class
