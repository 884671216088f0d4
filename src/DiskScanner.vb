''' <summary>
''' Finds fixed-layout disk headers that carry a set identifier and a slot number, and builds one
''' virtual volume tree for each group of matching headers. RecoverVolumes clears the shared
''' volumeSets dictionary, scans the start and end of every disk for a 32-bit signature, and passes
''' each 4096-byte candidate block to both ParseVolumeHeader and ParseTableHeader. Each parser
''' checks its own layout and, if the block is accepted, files a DiskEntry under the set's
''' identifier string, keyed by slot. After the scan, each set whose members agree is sent by its
''' Kind to one Build function. That function wraps each slot's disk in an OffsetSegment under a
''' CacheModule node. volumeSets is module state, so the parsers and builders only make sense within
''' one RecoverVolumes call.
''' </summary>
Friend Module DiskScanner
    ''' <summary>
    ''' Maps a set identifier string from BuildVolumeKey or BuildTableKey to that set's entries,
    ''' keyed by slot number. SortedList keeps Values in ascending slot order, so Values(0) is the
    ''' lowest slot found and serves as the reference entry for every builder.
    ''' </summary>
    Private volumeSets As New Dictionary(Of String, SortedList(Of Integer, DiskEntry))

    ''' <summary>
    ''' Turns a 512-byte candidate block into a DiskEntry when it passes IsValidHeader. The block is
    ''' filed in its set at the slot read from the header's own slot table.
    ''' </summary>
    Private Sub ParseVolumeHeader(ByVal buffer As Byte(), ByVal sector As Long, ByVal drive As AppInfo.Disk)
        Dim header As New VolumeHeader

        ' The 512 follows from the layout: SlotTable starts at offset 256 and holds 128 two-byte
        ' entries, so it ends exactly at byte 512. Moving or adding a field past that point trips
        ' this assert.
        Trace.Assert(System.Runtime.InteropServices.Marshal.SizeOf(header) = 512)
        AppState.ReadStruct(buffer, 0I, System.Runtime.InteropServices.Marshal.SizeOf(header), header)

        If header.IsValidHeader = False Then
            Return
        End If

        DebugLog.WriteLine(String.Format(StringTable.Lookup(-1732826400), sector, header.FormatRevision, header.BuildVolumeKey, header.EntryKind, header.LayoutCode, header.SectorCount, header.ChunkSize))

        Dim slot As UInt16 = UInt16.MaxValue
        ' The low 12 bits of the slot table entry at PartitionIndex give the slot. For example,
        ' 0x0003 yields slot 3 and 0xFFFF yields 4095. If the index were out of range, slot would
        ' stay 65535, which the next check rejects.
        If header.PartitionIndex <= UBound(header.SlotTable) Then slot = header.SlotTable(header.PartitionIndex) And 4095I

        DebugLog.WriteFormatted(StringTable.Lookup(-1732826351), slot, header.StartOffset, header.BuildVolumeKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Only slots 0 to 127 are stored. Larger values such as 4095 or 65535 drop the header
        ' without creating an entry.
        If slot < 128I Then
            If volumeSets.ContainsKey(header.BuildVolumeKey) = False Then volumeSets.Add(header.BuildVolumeKey, New SortedList(Of Integer, DiskEntry))

            ' A later header with the same set key and slot replaces the earlier entry, so the
            ' last disk scanned wins.
            volumeSets.Item(header.BuildVolumeKey).Item(slot) = New DiskEntry(drive, header)
            ' Gives where data starts on this disk: the sector where the header was found, minus
            ' BaseOffset, plus StartOffset. For example, a header at sector 2056 with BaseOffset 8
            ' and StartOffset 2048 gives 4096.
            volumeSets.Item(header.BuildVolumeKey).Item(slot).ByteOffset = sector - header.BaseOffset + header.StartOffset
        End If


    End Sub

    ''' <summary>
    ''' Parses the second header layout from the same block. RecoverVolumes tries both parsers on
    ''' every hit, and each ignores a block that fails its own validity check. This parser files the
    ''' entry under the header's EntryIndex, which IsValidTable caps at 255 instead of 127.
    ''' </summary>
    Private Sub ParseTableHeader(ByVal buffer As Byte(), ByVal sector As Long, ByVal drive As AppInfo.Disk)
        Dim header As New TableHeader

        ' TableHeader spans 3984 bytes because EntryIndex ends there. That is why RecoverVolumes
        ' passes a 4096-byte block instead of a single sector.
        AppState.ReadStruct(buffer, 0I, System.Runtime.InteropServices.Marshal.SizeOf(header), header)

        If header.IsValidTable Then
            DebugLog.WriteLine(String.Format(StringTable.Lookup(-1732826255), sector, header.FormatVersion, header.BuildTableKey, header.LayoutMode, header.SlotCount, header.ByteLength, _
            header.TypeCode, header.EntryIndex, header.ExtentCount))

            If volumeSets.ContainsKey(header.BuildTableKey) = False Then volumeSets.Add(header.BuildTableKey, New SortedList(Of Integer, DiskEntry))

            ' DeclaredLength stays 0 on these entries, so the length calculation in RecoverVolumes
            ' uses only their FallbackLength.
            Dim entry As New DiskEntry(drive)
            Try
                ' ByteLength is converted to 512-byte units. For example, 65536 gives a ChunkSize
                ' of 128.
                entry.ChunkSize = CULng(header.ByteLength \ 512I)
                ' When ExtentCount is 0, the hit sector itself becomes the length. Otherwise the
                ' count is doubled, so 1000 gives 2000.
                If header.ExtentCount = 0UI Then
                    entry.FallbackLength = sector
                Else
                    entry.FallbackLength = header.ExtentCount * 2I
                End If
                entry.ByteOffset = 0I
                entry.LayoutMode = header.LayoutMode
                entry.Kind = header.TypeCode
                entry.SlotCount = header.SlotCount
            Catch ex As OverflowException
                Return
            End Try

            ' ByteOffset is 0, so every builder reads this disk from its start.
            volumeSets.Item(header.BuildTableKey).Item(header.EntryIndex) = entry
        End If
    End Sub

    ''' <summary>
    ''' Uses only the first entry in slot order. The volume is one segment of volumeLength starting
    ''' at that entry's ByteOffset on its disk. The other entries' disks contribute nothing.
    ''' </summary>
    Private Function BuildMultipath(ByVal entries As IList(Of DiskEntry), ByVal volumeLength As Long) As CacheModule.CacheNode
        Return New CacheModule.OffsetSegment(entries((0I)).ByteOffset, volumeLength, entries((0I)).Device, StringTable.Lookup(-1732826235))
    End Function

    ''' <summary>
    ''' Builds a NamedReadPlan with the set's ChunkSize and one child per slot from 0 to SlotCount -
    ''' 1. The children are added in slot order, so each child's position matches its slot even when
    ''' disks are absent.
    ''' </summary>
    Private Function BuildStriped(ByVal setKey As String, ByVal volumeLength As Long) As CacheModule.CacheNode
        DebugLog.WriteFormatted(StringTable.Lookup(-1732826129), volumeSets(setKey).Values(0I).ChunkSize, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim volume As New CacheModule.NamedReadPlan(CLng(volumeSets.Item(setKey).Values(0I).ChunkSize), String.Empty)
        ' SlotCount comes from the reference entry. A count of 0 gives an upper bound of -1, and
        ' the loop adds no children.
        For slot As Int32 = 0I To CInt(volumeSets.Item(setKey).Values(0I).SlotCount - 1I)
            Dim offset As Long = 0I
            Dim drive As AppInfo.Disk = Nothing
            Dim span As Long = volumeLength

            If volumeSets.Item(setKey).ContainsKey(slot) Then
                drive = (volumeSets.Item(setKey).Item(slot).Device)
                ' When no length is known (volumeLength 0), the slot uses its whole disk from
                ' offset 0 instead of its ByteOffset.
                If Not volumeLength = 0I Then offset = volumeSets.Item(setKey).Item(slot).ByteOffset
                If volumeLength = 0I Then span = drive.Capacity
            Else
                ' An absent slot becomes an EmptyDevice at offset 0 spanning volumeLength, which
                ' keeps later slots in their positions. It is not counted as missing.
                drive = New AppInfo.EmptyDevice
            End If

            volume.AddChild(New CacheModule.OffsetSegment(offset, span, drive, String.Format(StringTable.Lookup(-1732826154), slot)))

            DebugLog.WriteFormatted(StringTable.Lookup(-1732827075), slot, span, offset, drive.Label, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        Return (volume)

    End Function

    ''' <summary>
    ''' Builds a FallbackGroup with one segment per entry actually found, in ascending slot order.
    ''' Gaps in slot numbers are skipped, not filled. The number in each segment name is the entry's
    ''' position among the found entries, not its slot, so slots 0 and 2 are named with 0 and 1.
    ''' </summary>
    Private Function BuildMirrored(ByVal setKey As String, ByVal volumeLength As Long) As CacheModule.CacheNode
        Dim entries As SortedList(Of Integer, DiskEntry) = volumeSets(setKey)
        Dim volume As New CacheModule.FallbackGroup(String.Empty)

        For index As Integer = 0I To entries.Count - 1I
            volume.AddChild(New CacheModule.OffsetSegment(entries.Values(index).ByteOffset, volumeLength, entries.Values(index).Device, StringTable.Lookup(-1732827124) + CStr(index)))
        Next

        Return (volume)

    End Function

    ''' <summary>
    ''' Builds a ParityVolume with SlotCount - 1 as its second argument and 0 as its third, then
    ''' adds one segment per slot. Each slot with no entry adds one to the caller's missing count.
    ''' </summary>
    Private Function BuildSingleParity(ByVal setKey As String, ByVal volumeLength As Long, ByRef missing As Int32) As CacheModule.CacheNode
        Dim entries As SortedList(Of Integer, DiskEntry) = volumeSets(setKey)
        Dim volume As New CacheModule.ParityVolume(entries.Values(0I).ChunkSize, entries.Values(0I).SlotCount - 1, 0I, CacheModule.ReadMode.Async, 1I, 1I, String.Empty)

        For slot As Integer = 0I To entries.Values(0I).SlotCount - 1I
            If entries.ContainsKey(slot) Then
                volume.AddChild(New CacheModule.OffsetSegment(volumeSets(setKey).Item(slot).ByteOffset, volumeLength, volumeSets(setKey).Item(slot).Device, StringTable.Lookup(-1732827018) + CStr(slot)))
            Else
                ' Absent slots become MissingDisk segments at offset 0, so the volume always
                ' receives SlotCount children in slot order.
                volume.AddChild(New CacheModule.OffsetSegment(0I, volumeLength, AppInfo.MissingDisk, StringTable.Lookup(-1732827039)))
                missing += 1I
            End If
        Next

        Return volume

    End Function

    ''' <summary>
    ''' Chooses the ParityVolume arguments from the reference entry's LayoutMode. It then fills one
    ''' segment per slot as BuildSingleParity does, counting absent slots in missing and logging
    ''' each slot.
    ''' </summary>
    Private Function BuildRotatingParity(ByVal setKey As String, ByVal volumeLength As Long, ByRef missing As Int32) As CacheModule.CacheNode
        Dim entries As SortedList(Of Integer, DiskEntry) = volumeSets(setKey)
        Dim volume As CacheModule.CacheNode = Nothing

        ' Modes 0 and 2 differ only in ReadMode (Async against Sync), and so do modes 1 and 3.
        ' With SlotCount 5, mode 0 passes 4 and 4 where mode 1 passes 0 and 1, and mode 4 passes 0
        ' and 0.
        Select Case entries.Values(0I).LayoutMode
            Case 5I
                volume = New CacheModule.ParityVolume(entries.Values(0I).ChunkSize, entries.Values(0I).SlotCount - 1, 0I, CacheModule.ReadMode.Async, 1I, 1I, String.Empty)
            Case 4I
                volume = New CacheModule.ParityVolume(entries.Values(0I).ChunkSize, 0I, 0I, CacheModule.ReadMode.Async, 1I, 1I, String.Empty)
            Case 0I
                volume = New CacheModule.ParityVolume(entries.Values(0I).ChunkSize, entries.Values(0I).SlotCount - 1, entries.Values(0I).SlotCount - 1, CacheModule.ReadMode.Async, 1I, 1I, String.Empty)
            Case 2I
                volume = New CacheModule.ParityVolume(entries.Values(0I).ChunkSize, entries.Values(0I).SlotCount - 1, entries.Values(0I).SlotCount - 1, CacheModule.ReadMode.Sync, 1I, 1I, String.Empty)
            Case 1I
                volume = New CacheModule.ParityVolume(entries.Values(0I).ChunkSize, 0I, 1I, CacheModule.ReadMode.Async, 1I, 1I, String.Empty)
            Case 3I
                volume = New CacheModule.ParityVolume(entries.Values(0I).ChunkSize, 0I, 1I, CacheModule.ReadMode.Sync, 1I, 1I, String.Empty)
            ' Any other LayoutMode yields no volume, so RecoverVolumes drops the set.
            Case Else
                Return Nothing
        End Select

        For slot As Integer = 0I To entries.Values(0I).SlotCount - 1I
            If entries.ContainsKey(slot) Then
                volume.AddChild(New CacheModule.OffsetSegment(volumeSets(setKey).Item(slot).ByteOffset, volumeLength, volumeSets(setKey).Item(slot).Device, StringTable.Lookup(-1732827067) + CStr(slot)))
                DebugLog.WriteFormatted(StringTable.Lookup(-1732826963), slot, volumeLength, volumeSets(setKey).Item(slot).ByteOffset, volumeSets(setKey).Item(slot).Device.Label, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                volume.AddChild(New CacheModule.OffsetSegment(0L, volumeLength, AppInfo.MissingDisk, StringTable.Lookup(-1732827008)))
                missing += 1
                DebugLog.WriteFormatted(StringTable.Lookup(-1732826909), slot, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Next

        Return volume
    End Function

    ''' <summary>
    ''' Describes the set as a ParityGroup over a grid of diskCount rows by diskCount columns,
    ''' numbering each block row * diskCount + column. Each row yields diskCount - 2 stripes. Each
    ''' stripe has one data block, and its parity slots are every other block in the row except one
    ''' excluded block. The position of that excluded block rotates from row to row according to
    ''' LayoutMode. Absent slots are then filled and counted as in the other parity builders.
    ''' </summary>
    Private Function BuildDoubleParity(ByVal setKey As String, ByVal volumeLength As Long, ByRef missing As Int32) As CacheModule.CacheNode
        Dim diskCount As Long, rowIndex As Long
        Dim entries As SortedList(Of Integer, DiskEntry) = volumeSets(setKey)
        Dim volume As CacheModule.CacheNode = Nothing
        ' Filled row by row across all cases, then handed whole to the ParityGroup constructor.
        Dim stripes As New List(Of CacheModule.ParityGroup.Stripe)

        diskCount = entries.Values((0I)).SlotCount

        Select Case entries.Values((0I)).LayoutMode
            ' With diskCount 4, row 0 starts at column 1 and excludes block 0, giving data blocks
            ' 1 and 2. Row 1 gives 4 and 5 and excludes 7. Row 2 gives 11 and 8 and excludes 10.
            ' Row 3 gives 14 and 15 and excludes 13.
            Case 2I
                For row As Long = 0I To diskCount - 1I
                    Dim target As Long
                    Dim first As Long, skipped As Long

                    ' first steps back one column per row and wraps: 1, 0, n-1, n-2 and so on. The
                    ' excluded column is always the one just before it.
                    first = 1I - row
                    If first < 0I Then first += diskCount
                    skipped = first - 1I
                    If skipped < 0I Then skipped += diskCount
                    ' Turns the excluded column into a block number within this row.
                    skipped += row * diskCount

                    ' Adds diskCount - 2 stripes per row. With diskCount 2 or less, this loop does
                    ' not run.
                    For column As Long = 0I To diskCount - 3I
                        Dim band As New CacheModule.ParityGroup.Stripe
                        target = row * diskCount + ((first + column) Mod diskCount)
                        band.DataSlots.Add(target)
                        ' Parity slots take every block in the row except this stripe's data block
                        ' and the excluded block, so they include the row's other data blocks. In
                        ' row 0 above, data block 1 gets parity blocks 2 and 3, and data block 2
                        ' gets 1 and 3.
                        For block As Long = row * diskCount To row * diskCount + diskCount - 1I
                            If Not block = target AndAlso Not block = skipped Then
                                band.ParitySlots.Add(block)
                            End If
                        Next
                        stripes.Add(band)
                    Next
                Next
                volume = New CacheModule.ParityGroup(entries.Values((0I)).ChunkSize, diskCount, stripes)
            ' Two parity columns, P and Q, sit just before the rotating first column. Data starts
            ' at column 0, except that row 0 starts at 1 and the last row starts at 2. A data
            ' column that lands on P or Q moves two columns right. With diskCount 4, row 2 has P
            ' at block 10 and Q at block 9, so its data blocks are 8 and 9, and 9 moves to 11.
            Case 0I
                For rowIndex = 0I To diskCount - 1I
                    Dim start As Long = 0I
                    If rowIndex = 0I Then start = 1I
                    If rowIndex = diskCount - 1I Then start = 2I
                    Dim parityP As Long, parityQ As Long

                    Dim first As Long
                    first = 1I - rowIndex
                    If first < 0I Then first += diskCount
                    parityP = first - 1I
                    If parityP < 0I Then parityP += diskCount
                    ' Q is the column just before P, wrapping, so the two are always adjacent. For
                    ' example, with diskCount 4 and P at column 0, Q is column 3.
                    parityQ = ((parityP - 1I + diskCount) Mod diskCount)
                    parityP += rowIndex * diskCount : parityQ += rowIndex * diskCount

                    For column As Long = 0I To diskCount - 3I
                        Dim band As New CacheModule.ParityGroup.Stripe
                        Dim target As Long
                        target = rowIndex * diskCount + (start + column) Mod diskCount
                        If target = parityQ Or target = parityP Then target += 2I
                        band.DataSlots.Add(target)
                        For block As Long = rowIndex * diskCount To rowIndex * diskCount + diskCount - 1I
                            ' Only P is excluded from this stripe's parity slots, so Q stays among
                            ' them.
                            If Not block = target AndAlso Not block = parityP Then
                                band.ParitySlots.Add(block)
                            End If
                        Next
                        stripes.Add(band)
                    Next
                Next
                volume = New CacheModule.ParityGroup(entries.Values((0I)).ChunkSize, diskCount, stripes)
            ' first starts at column 2 and moves forward one column per row, wrapping, and the
            ' excluded column is the one before it. With diskCount 4, the rows give data blocks 2
            ' and 3 (excluding 1), 7 and 4 (excluding 6), 8 and 9 (excluding 11), and 13 and 14
            ' (excluding 12).
            Case 3I
                For row As Long = 0I To diskCount - 1I
                    Dim first As Long = ((2I + row) Mod diskCount)
                    Dim skipped As Long
                    skipped = first - 1I
                    If skipped < 0I Then skipped += diskCount
                    skipped += row * diskCount
                    For column As Long = 0I To diskCount - 3I
                        Dim band As New CacheModule.ParityGroup.Stripe
                        Dim target As Long
                        target = row * diskCount + ((first + column) Mod diskCount)

                        band.DataSlots.Add(target)
                        For block As Long = row * diskCount To row * diskCount + diskCount - 1I
                            If Not block = target AndAlso Not block = skipped Then
                                band.ParitySlots.Add(block)
                            End If
                        Next
                        stripes.Add(band)
                    Next

                Next
                volume = New CacheModule.ParityGroup(entries.Values((0I)).ChunkSize, diskCount, stripes)
            ' P sits at column row + 1, wrapping, with Q just before it. Data starts at column 0,
            ' except that row 0 starts at 2 and the last row starts at 1. A data column on P or Q
            ' jumps two columns, as in case 0. With diskCount 4, row 1 has Q at block 5 and P at
            ' block 6, so its data blocks are 4 and 5, and 5 moves to 7.
            Case 1I
                For row As Long = 0I To diskCount - 1I
                    Dim start As Long = 0I
                    If row = 0I Then start = 2I
                    If row = diskCount - 1I Then start = 1I
                    Dim parityP As Long, parityQ As Long
                    parityP = (row + 1I) Mod diskCount
                    parityQ = ((parityP - 1I + diskCount) Mod diskCount)
                    parityP += row * diskCount : parityQ += row * diskCount
                    For column As Long = 0I To diskCount - 3I
                        Dim band As New CacheModule.ParityGroup.Stripe
                        Dim target As Long
                        target = row * diskCount + ((start + column) Mod diskCount)
                        If target = parityQ Or target = parityP Then target += 2I
                        band.DataSlots.Add(target)
                        For block As Long = row * diskCount To row * diskCount + diskCount - 1I
                            If Not block = target AndAlso Not block = parityP Then
                                band.ParitySlots.Add(block)
                            End If
                        Next
                        stripes.Add(band)
                    Next
                Next
                volume = New CacheModule.ParityGroup(entries.Values((0I)).ChunkSize, diskCount, stripes)
            ' Any other mode shows a notice with the mode number and produces no volume.
            Case Else
                ListViewHelper.ShowNotice(StringTable.Lookup(-1732826936) + entries.Values((0I)).LayoutMode.ToString)
                Return Nothing
        End Select

        ' Children are added from slot 0 upward, so each child's index equals its slot number.
        For slot As Int32 = 0I To entries.Values((0I)).SlotCount - 1I
            If entries.ContainsKey(slot) Then
                volume.AddChild(New CacheModule.OffsetSegment(volumeSets(setKey).Item(slot).ByteOffset, volumeLength, volumeSets(setKey).Item(slot).Device, StringTable.Lookup(-1732826830) + CStr(slot)))
                DebugLog.WriteFormatted(StringTable.Lookup(-1732826963), slot, volumeLength, volumeSets(setKey).Item(slot).ByteOffset, volumeSets(setKey).Item(slot).Device.Label, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Else
                volume.AddChild(New CacheModule.OffsetSegment(0L, volumeLength, AppInfo.MissingDisk, StringTable.Lookup(-1732826854)))
                missing += 1I
                DebugLog.WriteFormatted(StringTable.Lookup(-1732826909), slot, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
        Next

        ' The cast holds because every branch that reaches this point built a ParityGroup. The map
        ' text goes only to the debug log.
        DebugLog.WriteLine((DirectCast(volume, CacheModule.ParityGroup)).RenderMap)

        Return volume

    End Function


    ''' <summary>
    ''' Joins the slots end to end in a CompositeNode, in slot order. Each span is trimmed to whole
    ''' chunks when ChunkSize is positive. Absent slots become EmptyDevice segments spanning
    ''' volumeLength and, unlike in the parity builders, are not added to missing.
    ''' </summary>
    Private Function BuildLinear(ByVal setKey As String, ByVal volumeLength As Long, ByRef missing As Int32) As CacheModule.CacheNode
        Dim slot As Int32
        Dim entries As SortedList(Of Integer, DiskEntry) = volumeSets(setKey)


        DebugLog.WriteFormatted(StringTable.Lookup(-1732826755), entries.Values((0I)).ChunkSize, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim span As Long
        Dim drive As AppInfo.Disk
        Dim offset As Long, chunks As Long

        Dim volume As New CacheModule.CompositeNode

        ' Every loop variable is reset at the top of each pass, so an absent slot never inherits
        ' the previous slot's disk or offset.
        For slot = 0I To entries.Values(0I).SlotCount - 1I
            drive = Nothing
            span = volumeLength
            offset = 0I

            If entries.ContainsKey(slot) Then
                drive = volumeSets(setKey).Item(slot).Device
                ' Same rule as BuildStriped: with volumeLength 0, each disk contributes its whole
                ' capacity from offset 0, and that capacity is then rounded down to chunks.
                If Not volumeLength = 0I Then offset = volumeSets(setKey).Item(slot).ByteOffset
                If volumeLength = 0I Then span = drive.Capacity
                If entries.Values((0I)).ChunkSize > 0 Then
                    ' Spans are cut to whole chunks (md's rounding). With chunk size 128, 1000
                    ' becomes 896 and 1024 stays 1024.
                    chunks = span \ entries.Values((0I)).ChunkSize
                    span = chunks * entries.Values((0I)).ChunkSize
                End If
            Else
                drive = New AppInfo.EmptyDevice
            End If
            volume.AddChild(New CacheModule.OffsetSegment(offset, span, drive, StringTable.Lookup(-1732826768) + CStr(slot)))

            DebugLog.WriteFormatted(StringTable.Lookup(-1732826963), slot, span, offset, drive.Label, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Next

        Return volume

    End Function

    ''' <summary>
    ''' Builds a PageVolume from the copy counts packed into LayoutMode. Only layouts with one far
    ''' copy and no offset flag are accepted; any other layout gives the set no volume.
    ''' </summary>
    Private Function BuildNestedMirror(ByVal setKey As String, ByVal volumeLength As Long, ByRef missing As Int32) As CacheModule.CacheNode
        Dim slot As Int32
        Dim entries As SortedList(Of Integer, DiskEntry) = volumeSets(setKey)
        Dim volume As CacheModule.PageVolume
        Dim nearCopies, farCopies, offsetLayout As Int32

        ' The low 8 bits give nearCopies, the next bits taken modulo 128 give farCopies, and bit
        ' 15 and above give offsetLayout. For example, LayoutMode 258 splits into 2, 1 and 0 and
        ' is accepted, while 513 gives 1 near and 2 far copies and is rejected.
        nearCopies = CInt(entries.Values((0I)).LayoutMode Mod 256I)
        farCopies = CInt(entries.Values((0I)).LayoutMode \ 256I Mod 128I)
        offsetLayout = CInt(entries.Values((0I)).LayoutMode \ 32768I)

        DebugLog.WriteFormatted(StringTable.Lookup(-1732826789), entries.Values((0I)).ChunkSize, nearCopies, farCopies, offsetLayout, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        If Not farCopies = 1I Or Not offsetLayout = 0I Then
            DebugLog.WriteLine(StringTable.Lookup(-1732826736))
            Return Nothing
        End If

        volume = New CacheModule.PageVolume(entries.Values((0I)).ChunkSize, nearCopies, farCopies, offsetLayout)

        For slot = 0I To entries.Values((0I)).SlotCount - 1I
            If entries.ContainsKey(slot) Then
                ' With a known length, each slot starts at its ByteOffset. With volumeLength 0,
                ' the slot covers its whole disk from offset 0, and that case is logged with a
                ' different message.
                If Not volumeLength = 0I Then
                    volume.AddChild(New CacheModule.OffsetSegment(volumeSets(setKey).Item(slot).ByteOffset, volumeLength, volumeSets(setKey).Item(slot).Device, StringTable.Lookup(-1732826636) + CStr(slot)))
                    DebugLog.WriteFormatted(StringTable.Lookup(-1732827075), slot, volumeLength, volumeSets(setKey).Item(slot).ByteOffset, volumeSets(setKey).Item(slot).Device.Suffix, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Else
                    volume.AddChild(New CacheModule.OffsetSegment(0L, volumeSets(setKey).Item(slot).Device.Capacity, volumeSets(setKey).Item(slot).Device, StringTable.Lookup(-1732826636) + CStr(slot)))
                    DebugLog.WriteFormatted(StringTable.Lookup(-1732826659), slot, volumeSets(setKey).Item(slot).Device.Capacity, 0, volumeSets(setKey).Item(slot).Device.Suffix, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If
            Else
                ' An absent slot keeps its position as a MissingDisk segment and is counted in
                ' missing.
                volume.AddChild(New CacheModule.OffsetSegment(0L, volumeLength, AppInfo.MissingDisk, StringTable.Lookup(-1732823508)))
                DebugLog.WriteFormatted(StringTable.Lookup(-1732826909), slot, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                missing += 1I
            End If
        Next

        Return volume

    End Function

    ''' <summary>
    ''' Scans the primary disks first, then the secondary ones, and returns one volume node per
    ''' header set it could assemble. If cancelled during the scan, it returns result as it stands,
    ''' which is still empty because volumes are built only after scanning ends.
    ''' </summary>
    Friend Function RecoverVolumes(ByVal primary As List(Of AppInfo.Disk), ByVal secondary As List(Of AppInfo.Disk), ByVal progress As SizeFilters.ProgressCallback) As List(Of AppInfo.Disk)
        ' 64 MiB holds 131072 sectors of 512 bytes, which is exactly one scanned region.
        Dim scanBuffer As Byte() = New Byte(67108864 - 1I) {}
        Dim result As New List(Of AppInfo.Disk)
        ' Holds eight 512-byte sectors, enough for TableHeader, whose EntryIndex sits at offset
        ' 3980.
        Dim block As Byte() = New Byte(4096 - 1I) {}
        Dim sectorData As AppInfo.SectorBuffer = Nothing

        ' Sets from an earlier call are discarded, so headers found by different calls never mix.
        volumeSets.Clear()

        ' Disks are processed in queue order. Since a later header for the same set and slot
        ' overwrites an earlier one, secondary disks take precedence on duplicates.
        Dim pending As New Queue(Of AppInfo.Disk)
        For Each drive As AppInfo.Disk In primary
            pending.Enqueue(drive)
        Next
        For Each drive As AppInfo.Disk In secondary
            pending.Enqueue(drive)
        Next
        DebugLog.WriteFormatted(StringTable.Lookup(-1732823540), pending.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim started As Date = Now
        While pending.Count > 0
            Dim current As AppInfo.Disk
            current = pending.Dequeue

            If Not progress Is Nothing Then progress.Invoke(StringTable.Lookup(-1732823442), current.ToSummary)

            Dim regions As New List(Of Long)
            regions.Add(0I)
            ' Two regions of 131072 sectors are scanned: the start of the disk and its last 131072
            ' sectors. Region starts are sector numbers.
            regions.Add(current.Capacity - 131072)

            Dim hits As New List(Of Long)
            For Each regionStart As Long In regions
                Dim offset As Long = 0I
                Do
                    ' Each pass advances 2048 sectors and writes at byte offset offset * 512. The
                    ' 64 passes (offsets 0 to 129024) fill the whole 64 MiB buffer.
                    current.Transfer(regionStart + offset, 0I, 1048576I, scanBuffer, offset * 512I, True, 0UI)
                    AppState.PumpEvents()
                    ' Cancellation is checked once per read pass, after pending UI events have
                    ' been pumped.
                    If ActionScope.IsCancelled() Then Return result

                    offset += 2048I
                Loop While offset <= 131071I

                Dim index As Integer = 0I
                Do
                    Dim marker As UInt32 = BitConverter.ToUInt32(scanBuffer, index * 512I)
                    ' The start of every 512-byte sector is tested for the same 32-bit signature
                    ' that IsValidHeader and IsValidTable require. A hit is stored as an absolute
                    ' sector: index 8 in the end region of a 1000000-sector disk is sector 868936.
                    If marker = 2838187772UI Then
                        hits.Add(index + regionStart)
                    End If
                    index += 1I
                Loop While index <= 131071I
            Next

            For Each hit As Long In hits
                ' Events are pumped only for hits on sectors divisible by 8, but cancellation is
                ' checked on every hit.
                If hit Mod 8I = 0I Then AppState.PumpEvents()
                If ActionScope.IsCancelled() Then Return result

                ' Cleared first, so a sector that fails to read leaves zeros instead of data from
                ' the previous hit.
                Array.Clear(block, 0I, block.Length)

                Dim part As Long = 0I
                ' Reads the hit sector and the seven sectors after it into consecutive 512-byte
                ' slices of block.
                Do
                    If current.TryReadBlock(hit + part, sectorData) = False Then
                    Else
                        Array.Copy(sectorData.Data, 0I, block, part * 512I, 512I)
                    End If
                    part += 1I
                Loop While part <= 7I

                ' Both parsers see every block, and each keeps it only if its own checks pass. No
                ' block can satisfy both, because their MajorVersion requirements differ (1
                ' against 0).
                ParseVolumeHeader(block, hit, current)
                ParseTableHeader(block, hit, current)
            Next
        End While
        DebugLog.WriteFormatted(StringTable.Lookup(-1732823463), (Now().Subtract(started)).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        If Not progress Is Nothing Then
            progress.Invoke(StringTable.Lookup(-1732823373), String.Empty)
        End If

        ' Each set is judged only on the entries collected for it. Values(0), the lowest slot
        ' found, is the reference that the checks and builders compare against.
        For Each setKey As String In volumeSets.Keys
            Dim entries As SortedList(Of Integer, DiskEntry)
            entries = volumeSets(setKey)
            DebugLog.WriteFormatted(StringTable.Lookup(-1732823402), setKey, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            ' A set whose members disagree on ChunkSize, SlotCount, LayoutMode or Kind is logged
            ' and skipped, because every builder reads these values from the reference entry
            ' alone.
            Dim consistent As Boolean = True
            For member As Int32 = 1I To entries.Count - 1I
                consistent = consistent And entries.Values((member)).ChunkSize = entries.Values((0I)).ChunkSize
                consistent = consistent And entries.Values((member)).SlotCount = entries.Values((0I)).SlotCount
                consistent = consistent And entries.Values((member)).LayoutMode = entries.Values((0I)).LayoutMode
                consistent = consistent And entries.Values((member)).Kind = entries.Values((0I)).Kind
            Next

            If Not consistent Then
                DebugLog.WriteLine(StringTable.Lookup(-1732823297))
                Continue For
            End If


            Dim volume As CacheModule.CacheNode = Nothing
            ' Starts from the larger of the reference entry's two lengths, then takes the minimum
            ' with every positive length of the other entries. For example, a reference entry of
            ' (0, 1000) and a second entry of (900, 0) give 900.
            Dim volumeLength As Long = Math.Max(entries.Values((0I)).DeclaredLength, entries.Values((0I)).FallbackLength)
            For member As Int32 = 1I To entries.Count - 1I
                If entries.Values((member)).DeclaredLength > 0I Then
                    volumeLength = Math.Min(volumeLength, entries.Values((member)).DeclaredLength)
                End If
                If entries.Values((member)).FallbackLength > 0I Then
                    volumeLength = Math.Min(volumeLength, entries.Values((member)).FallbackLength)
                End If
            Next


            Dim caption As String = String.Empty
            Dim missing As Int32 = 0I
            ' Kind selects the builder. An unlisted Kind leaves volume as Nothing and the set is
            ' dropped, as is any set whose builder returns Nothing.
            Select Case entries.Values((0I)).Kind
                Case -4I
                    caption = StringTable.Lookup(-1732823336)
                    volume = BuildMultipath(entries.Values, volumeLength)
                Case 0I
                    caption = StringTable.Lookup(-1732823347)
                    volume = BuildStriped(setKey, volumeLength)
                Case 1I
                    caption = StringTable.Lookup(-1732823359)
                    volume = BuildMirrored(setKey, volumeLength)
                Case 4I
                    caption = StringTable.Lookup(-1732823243)
                    volume = BuildSingleParity(setKey, volumeLength, missing)
                Case 5I
                    caption = StringTable.Lookup(-1732823255)
                    volume = BuildRotatingParity(setKey, volumeLength, missing)
                Case 6I
                    caption = StringTable.Lookup(-1732823267)
                    volume = BuildDoubleParity(setKey, volumeLength, missing)
                Case -1I
                    caption = StringTable.Lookup(-1732823279)
                    volume = BuildLinear(setKey, volumeLength, missing)
                Case 10I
                    caption = StringTable.Lookup(-1732823292)
                    volume = BuildNestedMirror(setKey, volumeLength, missing)

            End Select
            If Not volume Is Nothing Then
                If Not caption = String.Empty Then
                    ' The caption gets the child count, plus the missing count when any slot was
                    ' absent, each number framed by looked-up text.
                    caption &= StringTable.Lookup(-1732817773) & volume.Children.Count & StringTable.Lookup(-1732823175)
                    If missing > 0I Then caption &= StringTable.Lookup(-1732817773) & missing & StringTable.Lookup(-1732823190)
                End If
                volume.Caption = caption
                volume.DeviceKind = AppInfo.NodeKind3.ft_datablock
                result.Add(volume)
            End If
            entries = Nothing
        Next

        Return result

    End Function

    ''' <summary>
    ''' One member of a set as seen on one disk. It holds the set parameters copied from its header,
    ''' where its data starts (ByteOffset), and two candidate lengths that RecoverVolumes reduces to
    ''' the volume length.
    ''' </summary>
    Private NotInheritable Class DiskEntry

        Friend Device As AppInfo.Disk
        Friend ChunkSize As ULong
        Friend SlotCount As UInt32
        Friend LayoutMode As UInt32
        Friend Kind As Integer
        Friend ByteOffset As Long
        Friend DeclaredLength As Long
        Friend FallbackLength As Long

        ''' <summary>
        ''' Used by ParseTableHeader, which fills the other fields itself.
        ''' </summary>
        Public Sub New(ByVal owner As AppInfo.Disk)
            Device = owner
        End Sub

        ''' <summary>
        ''' Used by ParseVolumeHeader, which sets ByteOffset afterwards.
        ''' </summary>
        Public Sub New(ByVal owner As AppInfo.Disk, ByVal header As VolumeHeader)
            Device = owner
            ChunkSize = header.ChunkSize
            SlotCount = header.SectorCount
            LayoutMode = header.LayoutCode
            Kind = header.EntryKind
            ' LengthHint and SourceOffset become the two length candidates that RecoverVolumes
            ' combines.
            DeclaredLength = header.LengthHint
            FallbackLength = header.SourceOffset
        End Sub

    End Class

    ''' <summary>
    ''' Explicit byte layout of the first header type, 512 bytes in total. Fields sit at fixed
    ''' offsets so ReadStruct can fill the class straight from a sector's bytes. Bytes in the gaps
    ''' between offsets are not mapped to any field.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit, _
    CharSet:=System.Runtime.InteropServices.CharSet.Ansi, Pack:=1)> Private NotInheritable Class VolumeHeader

        <System.Runtime.InteropServices.FieldOffset(0)> Private Signature As UInt32
        <System.Runtime.InteropServices.FieldOffset(4)> Private MajorVersion As UInt32
        <System.Runtime.InteropServices.FieldOffset(8)> Private FeatureMap As UInt32
        <System.Runtime.InteropServices.FieldOffset(16)> Private IdPart1 As UInt32
        <System.Runtime.InteropServices.FieldOffset(20)> Private IdPart2 As UInt32
        <System.Runtime.InteropServices.FieldOffset(24)> Private IdPart3 As UInt32
        <System.Runtime.InteropServices.FieldOffset(28)> Private IdPart4 As UInt32
        <System.Runtime.InteropServices.FieldOffset(72)> Friend EntryKind As Integer
        <System.Runtime.InteropServices.FieldOffset(76)> Friend LayoutCode As UInt32
        <System.Runtime.InteropServices.FieldOffset(80)> Friend SourceOffset As Long
        <System.Runtime.InteropServices.FieldOffset(88)> Friend ChunkSize As UInt32
        <System.Runtime.InteropServices.FieldOffset(92)> Friend SectorCount As UInt32
        <System.Runtime.InteropServices.FieldOffset(96)> Private BitmapOffset As Int32
        <System.Runtime.InteropServices.FieldOffset(128)> Friend StartOffset As Long
        <System.Runtime.InteropServices.FieldOffset(136)> Friend LengthHint As Long
        <System.Runtime.InteropServices.FieldOffset(144)> Friend BaseOffset As Long
        <System.Runtime.InteropServices.FieldOffset(152)> Private RecoveryOffset As Long
        <System.Runtime.InteropServices.FieldOffset(160)> Friend PartitionIndex As UInt32
        <System.Runtime.InteropServices.FieldOffset(164)> Private ErrorCount As UInt32
        <System.Runtime.InteropServices.FieldOffset(220)> Private MaxDevices As UInt32
        ''' <summary>
        ''' 128 UInt16 entries at offset 256, indexed by PartitionIndex. Only the low 12 bits of an
        ''' entry are used as the slot number.
        ''' </summary>
        <System.Runtime.InteropServices.FieldOffset(256), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128I, _
          ArraySubType:=System.Runtime.InteropServices.UnmanagedType.U2)> Friend SlotTable(127I) As UInt16

        ''' <summary>
        ''' Uses the same format string as BuildTableKey, so the set key depends only on the four
        ''' identifier words.
        ''' </summary>
        Friend Function BuildVolumeKey() As String
            Return String.Format(StringTable.Lookup(-1732826480), IdPart1, IdPart2, IdPart3, IdPart4)
        End Function

        ''' <summary>
        ''' Rejects blocks that share only the signature. Version must be 1, SectorCount must be 1
        ''' to 255, kinds 0 and 5 need a nonzero ChunkSize, MaxDevices must be nonzero, and
        ''' PartitionIndex must fall within the 128-entry slot table.
        ''' </summary>
        Friend Function IsValidHeader() As Boolean
            If Not Signature = 2838187772UI Then Return False
            If Not MajorVersion = 1UI Then Return False
            If SectorCount = 0I Then Return False
            If SectorCount > 255I Then Return False
            If (EntryKind = 0I Or EntryKind = 5I) And ChunkSize = 0I Then Return False
            If MaxDevices = 0I Then Return False
            If PartitionIndex > UBound(SlotTable) Then Return False
            Return True
        End Function

        Friend Function FormatRevision() As String
            Return String.Format(StringTable.Lookup(-1732826386), MajorVersion, FeatureMap)
        End Function

    End Class

    ''' <summary>
    ''' Explicit layout of the second header type. Its identifier words are split between offset 20
    ''' and offsets 52 to 60, and EntryIndex lies at offset 3980, so the structure is 3984 bytes
    ''' long.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit, _
    CharSet:=System.Runtime.InteropServices.CharSet.Ansi, Pack:=1)> Private NotInheritable Class TableHeader

        <System.Runtime.InteropServices.FieldOffset(0)> Private Signature As UInt32
        <System.Runtime.InteropServices.FieldOffset(4)> Private MajorVersion As UInt32
        <System.Runtime.InteropServices.FieldOffset(8)> Private MinorVersion As UInt32
        <System.Runtime.InteropServices.FieldOffset(12)> Private PatchVersion As UInt32
        <System.Runtime.InteropServices.FieldOffset(16)> Private ValidWords As UInt32
        <System.Runtime.InteropServices.FieldOffset(20)> Private IdPart1 As UInt32
        <System.Runtime.InteropServices.FieldOffset(24)> Private CreationTime As UInt32
        <System.Runtime.InteropServices.FieldOffset(28)> Friend TypeCode As Integer
        <System.Runtime.InteropServices.FieldOffset(32)> Friend ExtentCount As UInt32
        <System.Runtime.InteropServices.FieldOffset(36)> Private DiskCount As UInt32

        <System.Runtime.InteropServices.FieldOffset(40)> Friend SlotCount As UInt32
        <System.Runtime.InteropServices.FieldOffset(44)> Private MinorNumber As UInt32
        <System.Runtime.InteropServices.FieldOffset(48)> Private NotPersistent As UInt32
        <System.Runtime.InteropServices.FieldOffset(52)> Private IdPart2 As UInt32
        <System.Runtime.InteropServices.FieldOffset(56)> Private IdPart3 As UInt32
        <System.Runtime.InteropServices.FieldOffset(60)> Private IdPart4 As UInt32
        <System.Runtime.InteropServices.FieldOffset(64)> Private Reserved1 As UInt32
        <System.Runtime.InteropServices.FieldOffset(68)> Private Reserved2 As UInt32
        <System.Runtime.InteropServices.FieldOffset(72)> Private Reserved3 As UInt32
        <System.Runtime.InteropServices.FieldOffset(76)> Private Reserved4 As UInt32
        <System.Runtime.InteropServices.FieldOffset(80)> Private Reserved5 As UInt32
        <System.Runtime.InteropServices.FieldOffset(84)> Private Reserved6 As UInt32
        <System.Runtime.InteropServices.FieldOffset(88)> Private Reserved7 As UInt32
        <System.Runtime.InteropServices.FieldOffset(92)> Private Reserved8 As UInt32
        <System.Runtime.InteropServices.FieldOffset(96)> Private Reserved9 As UInt32
        <System.Runtime.InteropServices.FieldOffset(100)> Private Reserved10 As UInt32
        <System.Runtime.InteropServices.FieldOffset(104)> Private Reserved11 As UInt32
        <System.Runtime.InteropServices.FieldOffset(108)> Private Reserved12 As UInt32
        <System.Runtime.InteropServices.FieldOffset(256)> Friend LayoutMode As UInt32
        <System.Runtime.InteropServices.FieldOffset(260)> Friend ByteLength As UInt32
        <System.Runtime.InteropServices.FieldOffset(264)> Private RootVolume As UInt32
        <System.Runtime.InteropServices.FieldOffset(268)> Private RootBlock As UInt32
        <System.Runtime.InteropServices.FieldOffset(3980)> Friend EntryIndex As UInt32

        ''' <summary>
        ''' Formats the four identifier words the same way as BuildVolumeKey, so the two header
        ''' types with equal words share a set.
        ''' </summary>
        Friend Function BuildTableKey() As String
            Return String.Format(StringTable.Lookup(-1732826480), IdPart1, IdPart2, IdPart3, IdPart4)
        End Function

        ''' <summary>
        ''' Requires version 0.90 (MajorVersion 0, MinorVersion 90), a nonzero first identifier
        ''' word, a nonzero DiskCount, a SlotCount from 1 to 255, and an EntryIndex of at most 255.
        ''' </summary>
        Friend Function IsValidTable() As Boolean
            If Not Signature = 2838187772UI Then Return False
            If Not MajorVersion = 0UI Or Not MinorVersion = 90UI Then Return False
            If IdPart1 = 0I Then Return False
            If DiskCount = 0I Then Return False
            If SlotCount > 255I Then Return False

            If EntryIndex > 255I Then Return False

            If SlotCount = 0I Then Return False

            Return True
        End Function

        Friend Function FormatVersion() As String
            Return String.Format(StringTable.Lookup(-1732826386), MajorVersion, MinorVersion)
        End Function

    End Class

End Module
