''' <summary>
''' Generators of the start page: the partitions found on the listed disks. Each found partition is
''' an OffsetSegment over its disk; those that later scans (md RAID, LVM) must also search are
''' appended to the caller's second list.
''' </summary>
Friend Module SizeFilters
	Friend Delegate Sub ProgressCallback(ByVal message As String, ByVal detail As String)

	Private Function ReadSector(ByVal disk As AppInfo.Disk, ByVal sector As Long) As Byte()
		Dim block As AppInfo.SectorBuffer = Nothing
		If sector < 0 OrElse sector >= disk.Capacity OrElse Not disk.TryReadBlock(sector, block) Then Return Nothing
		Return block.Data
	End Function

	Private Function IsExtended(ByVal type As Byte) As Boolean
		Return type = &H5 OrElse type = &HF OrElse type = &H85
	End Function

	''' <summary>
	''' Adds a segment when it starts inside the disk; one that runs past the end (a cut image) is
	''' cut at the end.
	''' </summary>
	Private Sub AddSegment(ByVal result As List(Of AppInfo.Disk), ByVal disk As AppInfo.Disk, ByVal start As Long, ByVal length As Long, ByVal title As String)
		If start <= 0 OrElse length <= 0 OrElse start >= disk.Capacity Then Return
		length = Math.Min(length, disk.Capacity - start)
		Dim segment As New CacheModule.OffsetSegment(start, length, disk, title)
		segment.DeviceKind = AppInfo.NodeKind3.LogicalVolume
		result.Add(segment)
	End Sub

	''' <summary>
	''' Reads the four entries of an MBR or EBR sector; False when the sector holds no table (no
	''' 55 AA mark, or a boot flag other than 0 or 80h, as in the boot sector of a volume).
	''' </summary>
	Private Function ReadTable(ByVal data As Byte(), ByVal types As Byte(), ByVal starts As Long(), ByVal lengths As Long()) As Boolean
		If data Is Nothing OrElse data(510) <> &H55 OrElse data(511) <> &HAA Then Return False
		For i As Integer = 0 To 3
			Dim entry As Integer = 446 + 16 * i
			If data(entry) <> 0 AndAlso data(entry) <> &H80 Then Return False
			types(i) = data(entry + 4)
			starts(i) = BitConverter.ToUInt32(data, entry + 8)
			lengths(i) = BitConverter.ToUInt32(data, entry + 12)
		Next
		Return True
	End Function

	''' <summary>
	''' MBR partitions: the primary ones and the logical ones of the extended chain. A GPT
	''' protective entry (EEh) is left to GenerateListOfSameNameFiles. Its only caller passes recurse
	''' False, so found partitions are not searched for tables of their own.
	''' </summary>
	Friend Function GenerateListOfSingleFiles(ByVal disks As List(Of AppInfo.Disk), ByVal found As List(Of AppInfo.Disk), ByVal recurse As Boolean) As List(Of AppInfo.Disk)
		Dim result As New List(Of AppInfo.Disk)
		Dim types(3) As Byte, starts(3), lengths(3) As Long

		For Each disk As AppInfo.Disk In disks
			AppState.PumpEvents()
			If ActionScope.IsCancelled() Then Exit For
			If Not ReadTable(ReadSector(disk, 0), types, starts, lengths) Then Continue For

			Dim extendedStart As Long = -1
			For i As Integer = 0 To 3
				If types(i) = 0 OrElse types(i) = &HEE Then Continue For
				If IsExtended(types(i)) Then
					If extendedStart < 0 Then extendedStart = starts(i)
				Else
					AddSegment(result, disk, starts(i), lengths(i), String.Empty)
				End If
			Next

			' Each EBR holds one logical partition (relative to the EBR) and the link to the next
			' EBR (relative to the extended partition). The visited set stops a looping chain.
			Dim visited As New HashSet(Of Long)
			Dim ebr As Long = extendedStart
			While ebr > 0 AndAlso visited.Add(ebr)
				If Not ReadTable(ReadSector(disk, ebr), types, starts, lengths) Then Exit While
				If types(0) <> 0 AndAlso Not IsExtended(types(0)) Then AddSegment(result, disk, ebr + starts(0), lengths(0), String.Empty)
				ebr = If(IsExtended(types(1)) AndAlso starts(1) > 0, extendedStart + starts(1), -1)
			End While
		Next

		found.AddRange(result)
		Return result
	End Function

	''' <summary>
	''' GPT partitions, from the header at sector 1 and its entry array; a partition's own name
	''' becomes its caption.
	''' </summary>
	Friend Function GenerateListOfSameNameFiles(ByVal disks As List(Of AppInfo.Disk), ByVal found As List(Of AppInfo.Disk)) As List(Of AppInfo.Disk)
		Dim result As New List(Of AppInfo.Disk)

		For Each disk As AppInfo.Disk In disks
			AppState.PumpEvents()
			If ActionScope.IsCancelled() Then Exit For
			Dim header As Byte() = ReadSector(disk, 1)
			If header Is Nothing OrElse Text.Encoding.ASCII.GetString(header, 0, 8) <> "EFI PART" Then Continue For

			Dim entryLba As Long = BitConverter.ToInt64(header, 72)
			Dim entryCount As Long = Math.Min(BitConverter.ToUInt32(header, 80), 1024UI)
			Dim entrySize As Integer = CInt(Math.Min(BitConverter.ToUInt32(header, 84), 512UI))
			If entrySize < 128 OrElse 512 Mod entrySize <> 0 Then Continue For

			Dim data As Byte() = Nothing
			For index As Long = 0 To entryCount - 1
				Dim entry As Integer = CInt(index * entrySize Mod 512)
				If entry = 0 Then data = ReadSector(disk, entryLba + index * entrySize \ 512)
				If data Is Nothing Then Exit For
				' An entry whose type GUID is all zero is unused.
				If Array.TrueForAll(data.Skip(entry).Take(16).ToArray(), Function(b) b = 0) Then Continue For

				Dim firstLba As Long = BitConverter.ToInt64(data, entry + 32)
				Dim lastLba As Long = BitConverter.ToInt64(data, entry + 40)
				Dim name As String = Text.Encoding.Unicode.GetString(data, entry + 56, 72).TrimEnd(ChrW(0))
				AddSegment(result, disk, firstLba, lastLba - firstLba + 1, name)
			Next
		Next

		found.AddRange(result)
		Return result
	End Function

	''' <summary>
	''' Apple partition map: a driver descriptor ("ER") at block 0 gives the block size, and the
	''' map entries ("PM") follow from sector 1, each naming one partition (big-endian fields).
	''' Free space and the map itself are not listed.
	''' </summary>
	Friend Function GenerateListOfDirectories(ByVal disks As List(Of AppInfo.Disk)) As List(Of AppInfo.Disk)
		Dim result As New List(Of AppInfo.Disk)

		For Each disk As AppInfo.Disk In disks
			AppState.PumpEvents()
			If ActionScope.IsCancelled() Then Exit For
			Dim descriptor As Byte() = ReadSector(disk, 0)
			If descriptor Is Nothing OrElse descriptor(0) <> &H45 OrElse descriptor(1) <> &H52 Then Continue For
			Dim blockSize As Long = descriptor(2) * 256L + descriptor(3)
			If blockSize < 512 OrElse blockSize Mod 512 <> 0 Then Continue For

			Dim count As Long = 1
			Dim index As Long = 1
			While index <= count AndAlso index < 256
				Dim entry As Byte() = ReadSector(disk, index)
				If entry Is Nothing OrElse entry(0) <> &H50 OrElse entry(1) <> &H4D Then Exit While
				count = BigEndian(entry, 4)
				Dim type As String = Text.Encoding.ASCII.GetString(entry, 48, 32).TrimEnd(ChrW(0))
				If type <> "Apple_Free" AndAlso type <> "Apple_partition_map" Then
					Dim name As String = Text.Encoding.ASCII.GetString(entry, 16, 32).TrimEnd(ChrW(0))
					AddSegment(result, disk, BigEndian(entry, 8) * (blockSize \ 512), BigEndian(entry, 12) * (blockSize \ 512), name)
				End If
				index += 1
			End While
		Next

		Return result
	End Function

	Private Function BigEndian(ByVal data As Byte(), ByVal offset As Integer) As Long
		Return (CLng(data(offset)) << 24) Or (CLng(data(offset + 1)) << 16) Or (CLng(data(offset + 2)) << 8) Or data(offset + 3)
	End Function
End Module
