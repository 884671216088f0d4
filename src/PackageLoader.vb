''' <summary>
''' Finds labelled volumes on a set of disks, reads the metadata text those labels point to, and
''' builds composite device nodes from striped and mirrored segments. CollectNodes drives the work:
''' ScanLabels registers one node per label in _guiFiles and appends metadata text to _descriptors,
''' then each text goes to ParseMetadata. ParseMetadata tokenizes with Tokenize and ReadSection,
''' resolves physical volume entries against the label nodes, and builds volumes through ReadVolumes
''' and ParseVolume, which find their parts by name in _guiFiles. The shared fields are reset only
''' when CollectNodes starts, so scanning must finish before any parsing.
''' </summary>
Friend Module PackageLoader

    ''' <summary>
    ''' Maps names to nodes across every stage: label text to the label's disk segment, physical
    ''' volume entry names to their extent segments, and volume names to their last striped plan. A
    ''' later write under the same key replaces the earlier one.
    ''' </summary>
    Private _guiFiles As New Dictionary(Of String, AppInfo.Disk)
    ''' <summary>
    ''' Group-qualified names (group name, separator, part name) of volumes used as mirror legs or
    ''' logs; CollectNodes drops any result whose path is in this set.
    ''' </summary>
    Private _usedNames As New AppState.ByteSet(Of String)
    ''' <summary>
    ''' Metadata text blocks in the order ScanLabels found them; CollectNodes parses each one on its
    ''' own.
    ''' </summary>
    Private _descriptors As New List(Of String)

    ''' <summary>
    ''' Scans every given disk, then parses each collected metadata text and returns the volumes,
    ''' each with a path of group name, separator, volume name. On cancel it returns what has been
    ''' built so far, which is an empty list while the scan is still running.
    ''' </summary>
    Friend Function CollectNodes(ByVal firstNodes As List(Of AppInfo.Disk), ByVal middleNodes As List(Of AppInfo.Disk), ByVal lastNodes As List(Of AppInfo.Disk), ByVal progress As SizeFilters.ProgressCallback) As List(Of AppInfo.Disk)
        Dim result As New List(Of AppInfo.Disk)

        ' The fields still hold state from any earlier call, so they must be reset before the scan
        ' fills them again.
        Call _guiFiles.Clear()
        Call _usedNames.Clear()
        Call _descriptors.Clear()

        ' Disks are scanned in first, middle, last order; because label nodes are keyed by label
        ' text, a later disk with the same label replaces an earlier one in _guiFiles.
        Dim pending As New Queue(Of AppInfo.Disk)
        For Each node In firstNodes
            Call pending.Enqueue(node)
        Next
        For Each node In middleNodes
            Call pending.Enqueue(node)
        Next
        For Each node In lastNodes
            Call pending.Enqueue(node)
        Next
        DebugLog.WriteFormatted(StringTable.GetString(-1732836863), pending.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Do While pending.Count > 0

            Dim current As AppInfo.Disk = pending.Dequeue()
            DebugLog.WriteFormatted(StringTable.GetString(-1732836761), current.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            If (Not (progress Is Nothing)) Then Call progress(StringTable.GetString(-1732836782), current.ToSummary())
            ScanLabels(current)

            Call AppState.PumpEvents()
            ' Pumping events between disks lets a cancel request be seen here; ScanLabels also
            ' checks for it on each sector.
            If (ActionScope.IsCancelled()) Then Return result
        Loop

        Dim descriptor As String

        If (Not (progress Is Nothing)) Then progress(StringTable.GetString(-1732836795), String.Empty)
        For Each descriptor In _descriptors

            Dim parsedNodes As List(Of AppInfo.Disk) = Nothing
            Dim groupName As String = String.Empty

            ' ParseMetadata always assigns a new list, so parsedNodes is never Nothing even when
            ' the text yields no volumes; groupName stays empty if the text has no tokens.
            Call ParseMetadata(descriptor, parsedNodes, groupName)
            Dim parsed As AppInfo.Disk
            For Each parsed In parsedNodes
                parsed.DeviceKind = AppInfo.NodeKind3.LogicalVolume

                ' ReadVolumes set each path to the bare volume name, and this adds the group in
                ' front: group vg0 and volume data become vg0, separator, data. MarkUsed records
                ' names in the same form, which is what lets the final filter match them.
                If (parsed.GetPath() <> String.Empty) Then
                    Call parsed.SetPath(groupName + StringTable.GetString(-1732811603) + parsed.GetPath())
                Else
                    Call parsed.SetPath(groupName)
                End If

            Next
            Call result.AddRange(parsedNodes)
        Next

        ' Volumes consumed as mirror legs or logs of another volume are removed, so only the
        ' top-level volumes are returned.
        Call result.RemoveAll(Function(n) _usedNames.Contains(n.GetPath()))
        Return result

    End Function

    ''' <summary>
    ''' Probes sectors 0 through 32768 for a label. For each label it registers a node that covers
    ''' the disk from the label's volume start, then follows the label's metadata area list and adds
    ''' that metadata text to _descriptors. A sector that fails to read, lacks the magic value or
    ''' has a malformed header is skipped, and the scan continues.
    ''' </summary>
    Private Sub ScanLabels(ByVal disk As AppInfo.Disk)

        Dim buffer As AppInfo.SectorBuffer = AppInfo.EmptyBuffer
        Dim sector As Long = 0

        Do

            Call AppState.PumpEvents()
            If (ActionScope.IsCancelled()) Then Return

            Dim found As Boolean = disk.TryReadBlock(sector, buffer)

            If (Not (found)) Then GoTo NextSector

            Dim labelText As String
            Dim segment As AppInfo.Disk
            Dim volumeSize As ULong
            Dim headerOffset As UInteger

            Dim magic As ULong = BitConverter.ToUInt64(buffer.Data, 0)
            If (magic <> 4994016225798537548UL) Then GoTo NextSector
            Dim labelSector As ULong = BitConverter.ToUInt64(buffer.Data, 8)
            ' The label records its own sector within the volume, so subtracting gives where the
            ' volume starts on this disk: a label found at sector 2049 that records sector 1 puts
            ' the volume start at 2048.
            Dim volumeStart As Long = sector - labelSector
            headerOffset = BitConverter.ToUInt32(buffer.Data, 20)
            ' The header needs 32 bytes of label text plus an 8-byte size, so 40 bytes from
            ' headerOffset must fit in the buffer; with a 512-byte buffer, headerOffset can be at
            ' most 472.
            If (headerOffset + 40L > buffer.Data.Length) Then GoTo NextSector
            labelText = String.Empty
            volumeSize = 0UL

            Try
                labelText = System.Text.Encoding.ASCII.GetString(buffer.Data, headerOffset, 32)
                volumeSize = BitConverter.ToUInt64(buffer.Data, headerOffset + 32)
            Catch ex As ArgumentOutOfRangeException
                GoTo NextSector
            End Try

            Call DebugLog.WriteFormatted(StringTable.GetString(-1732836685), labelText, AppState.FormatSize(volumeSize), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim key As String = labelText
            segment = New CacheModule.OffsetSegment(volumeStart, disk.Capacity - volumeStart, disk, StringTable.GetString(-1732836718) + labelText)
            ' The node is registered before the range tables are read, so it stays in _guiFiles
            ' even if those tables turn out malformed and the sector is skipped.
            _guiFiles(key) = segment
            ' Two range lists follow the size field back to back. ReadRangeList advances
            ' tableOffset by reference, so the metadata list starts right after the data list's
            ' terminating entry.
            Dim tableOffset As Integer = CInt(headerOffset + 32 + 8)
            Dim dataAreas As List(Of DataRange) = New List(Of DataRange)()
            Dim metadataAreas As List(Of DataRange) = New List(Of DataRange)()
            Try
                Call ReadRangeList(dataAreas, tableOffset, buffer)
                Call ReadRangeList(metadataAreas, tableOffset, buffer)
            Catch ex As ArgumentOutOfRangeException
                GoTo NextSector
            End Try

            Dim area As DataRange

            For Each area In dataAreas
                Call DebugLog.WriteFormatted(StringTable.GetString(-1732836727), area.ByteOffset, area.ByteLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Next

            For Each area In metadataAreas
                Call DebugLog.WriteFormatted(StringTable.GetString(-1732836636), area.ByteOffset, area.ByteLength, disk.GetName(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                ' Metadata areas are located by 512-byte sector, so the offset must be a whole
                ' number of sectors: offset 4096 with volume start 2048 gives metadata sector
                ' 2056.
                Trace.Assert(area.ByteOffset Mod 512 = 0)
                Dim metadataSector As Long = volumeStart + CLng(area.ByteOffset) \ 512
                ' This reads into the same buffer and replaces the label sector's contents; the
                ' magic check below decides whether the sector is used.
                Call disk.TryReadBlock(metadataSector, buffer)
                Dim metadataMagic As UInteger = BitConverter.ToUInt32(buffer.Data, 4)

                If (metadataMagic <> 1297501216) Then
                    Call DebugLog.WriteLine(StringTable.GetString(-1732836554))
                    Continue For
                End If

                ' Location entries start at byte 40 of the metadata sector. Only the first 16
                ' bytes (offset, length) of each 24-byte entry are read, and an all-zero entry or
                ' the end of the buffer ends the list.
                tableOffset = 40
                Dim locations As List(Of DataRange) = New List(Of DataRange)()
                While (tableOffset + 16 <= buffer.Data.Length)

                    Dim entry As DataRange
                    entry = New DataRange(BitConverter.ToUInt64(buffer.Data, tableOffset), BitConverter.ToUInt64(buffer.Data, tableOffset + 8))
                    If (entry.ByteOffset = 0 And entry.ByteLength = 0) Then Exit While

                    Call locations.Add(entry)
                    tableOffset += 24
                End While

                Dim location As DataRange

                For Each location In locations

                    Call DebugLog.WriteFormatted(StringTable.GetString(-1732836584), location.ByteOffset, location.ByteLength, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    If (location.ByteOffset < 0 Or location.ByteLength < 0) Then Exit For
                    ' The location must lie inside the metadata area: with an area length of
                    ' 1048576, offset 4096 and length 1200 pass, while length 1048000 fails
                    ' because only 1044480 bytes remain after the offset.
                    If (location.ByteOffset > area.ByteLength OrElse location.ByteLength > area.ByteLength - location.ByteOffset) Then Continue For

                    ' Any failure in reading or decoding, including an offset too large to
                    ' convert, drops only this location.
                    Try
                        ' Capacity is multiplied by 512 here, so this is the byte span from the
                        ' metadata sector to the end of the disk; the read below takes location
                        ' offsets relative to that sector.
                        Dim availableBytes As Long = (disk.Capacity - metadataSector) * 512
                        If (CLng(location.ByteOffset) + CLng(location.ByteLength) > availableBytes) Then Continue For
                        Dim raw() As Byte = disk.ReadBytes(metadataSector, CInt(location.ByteOffset), CInt(location.ByteLength), Nothing)
                        Dim text As String = System.Text.Encoding.ASCII.GetString(raw, 0, raw.Length)
                        Call DebugLog.WriteLine(text)
                        Call _descriptors.Add(text)
                    Catch
                    End Try

                Next
            Next
NextSector:

            ' The scan stops after sector 32768, so a label beyond the first 32769 sectors is
            ' never found.
            sector += 1
        Loop While (sector <= 32768)

    End Sub

    ''' <summary>
    ''' Reads 16-byte entries (offset, then length) from offset and appends each one whose length is
    ''' nonzero, until an all-zero entry, which is consumed but not added. Throws
    ''' ArgumentOutOfRangeException if an entry would run past the buffer; ScanLabels treats that as
    ''' a bad label.
    ''' </summary>
    Private Sub ReadRangeList(ByVal ranges As List(Of DataRange), ByRef offset As Integer, ByVal buffer As AppInfo.SectorBuffer)

        Dim entry As DataRange

        While (True)

            If (offset < 0 OrElse offset + 16 > buffer.Data.Length) Then Throw New ArgumentOutOfRangeException("offset")
            entry = New DataRange(BitConverter.ToUInt64(buffer.Data, offset), BitConverter.ToUInt64(buffer.Data, offset + 8))
            offset += 16

            ' An entry with zero length but a nonzero offset is neither kept nor treated as the
            ' end, so reading continues past it.
            If (entry.ByteLength > 0) Then

                ranges.Add(entry)

            ElseIf (entry.ByteOffset = 0) Then

                Exit While

            End If

        End While

    End Sub

    ''' <summary>
    ''' Records the part in the same group-qualified form CollectNodes gives result paths, so that
    ''' part is later filtered out of the results.
    ''' </summary>
    Private Sub MarkUsed(ByVal groupName As String, ByVal partName As String)

        Call _usedNames.Add(groupName + StringTable.GetString(-1732811603) + partName)

    End Sub

    ''' <summary>
    ''' Turns metadata text into a flat token list. Line breaks and tabs become spaces, a
    ''' replacement is repeated until it stops changing the length, two alternative key separators
    ''' are rewritten to one form, and the text is split; whitespace-only pieces are dropped.
    ''' </summary>
    Private Function Tokenize(ByVal text As String) As List(Of String)

        text = text.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)

        Dim previousLength As Integer
        ' One pass of Replace does not catch matches formed by its own output, so passes repeat
        ' until one leaves the length unchanged.
        Do

            previousLength = text.Length
            text = text.Replace(StringTable.GetString(-1732836497), StringTable.GetString(-1732811493))
        Loop While (text.Length <> previousLength)

        ' Both variants become the string that FindValue and ParsePhysicalVolume later use to
        ' split a key from its value.
        text = text.Replace(StringTable.GetString(-1732836508), StringTable.GetString(-1732836515)).Replace(StringTable.GetString(-1732836523), StringTable.GetString(-1732836515))

        ' The split uses the string the loop above produces. Kept tokens are not trimmed; only
        ' blank ones are removed.
        Dim parts() As String = Split(text, StringTable.GetString(-1732811493))
        Dim tokens As New List(Of String)
        Dim part As String

        For Each part In parts
            If (part.Trim() <> String.Empty) Then
                tokens.Add(part)
            End If
        Next
        Return tokens

    End Function

    ''' <summary>
    ''' Parses one metadata text into volume nodes, returned through nodes, with the group name in
    ''' groupName. It reads the extent size, registers each physical volume entry in _guiFiles, then
    ''' reads the volume section twice: once for striped volumes and once for mirrored ones. A
    ''' missing section or value ends parsing early with no volumes.
    ''' </summary>
    Private Sub ParseMetadata(ByVal text As String, ByRef nodes As List(Of AppInfo.Disk), ByRef groupName As String)

        Dim index As Integer
        Dim segment As AppInfo.Disk
        Dim section As List(Of String)

        nodes = New List(Of AppInfo.Disk)
        Dim tokens As List(Of String) = Tokenize(text)

        DebugLog.WriteList(tokens, StringTable.GetString(-1732836534))
        ' The first token is taken as the group name; an empty text yields no volumes. Everything
        ' before the first opening token and from the last closing token on is dropped.
        If (tokens.Count = 0) Then Return
        groupName = tokens.Item(0)
        index = tokens.FindIndex(Function(s) s = StringTable.GetString(-1732833787))
        If (index < 0) Then Return
        Call tokens.RemoveRange(0, index)
        index = tokens.FindLastIndex(Function(s) s = StringTable.GetString(-1732833667))
        If (index < 0) Then Return
        Call tokens.RemoveRange(index, tokens.Count - index)

        Dim sectionName As String
        Dim physicalVolumes As List(Of String)
        Dim extentSize As Long = 0

        Try
            ' FindValue returns an empty string when the key is absent, and converting that
            ' throws, so a text without an extent size yields nothing.
            extentSize = CLng(FindValue(tokens, StringTable.GetString(-1732836431)))
        Catch
            Return
        End Try

        DebugLog.WriteLine(StringTable.GetString(-1732836449) + CStr(extentSize))
        index = tokens.FindIndex(Function(s) s = StringTable.GetString(-1732833568))
        If (index < 0) Then Return
        ' ReadSection expects the section name at the given index, followed by an opening token,
        ' so everything before the physical volume section's name is dropped first.
        Call tokens.RemoveRange(0, index)
        physicalVolumes = New List(Of String)
        sectionName = String.Empty

        If (Not (ReadSection(tokens, sectionName, physicalVolumes, 0))) Then Return

        DebugLog.WriteList(physicalVolumes, StringTable.GetString(-1732836475))

        Dim openIndex As Integer, closeIndex As Integer
        ' Each entry is a name followed by a bracketed body. The body is taken as flat, running
        ' from the first opening token to the first closing token. The processed entry is then
        ' removed and the loop repeats on the rest.
        While (physicalVolumes.Count > 0)

            openIndex = physicalVolumes.FindIndex(Function(s) s = StringTable.GetString(-1732833787))
            closeIndex = physicalVolumes.FindIndex(Function(s) s = StringTable.GetString(-1732833667))
            If (openIndex < 0 Or closeIndex < 0) Then Exit While
            If (closeIndex <= openIndex) Then Exit While
            segment = ParsePhysicalVolume(physicalVolumes.GetRange(openIndex + 1, closeIndex - openIndex - 1), extentSize)
            ' The entry's name is its first token, and striped and mirrored volumes later look
            ' their parts up under that name.
            If (segment IsNot Nothing) Then _guiFiles(physicalVolumes(0)) = segment
            Call physicalVolumes.RemoveRange(0, closeIndex + 1)
        End While

        index = tokens.FindIndex(Function(s) s = StringTable.GetString(-1732833589))
        If (index < 0) Then Return
        Call tokens.RemoveRange(0, index)
        section = Nothing

        If (Not (ReadSection(tokens, sectionName, section, 0))) Then Return

        tokens = section
        DebugLog.WriteList(tokens, StringTable.GetString(-1732836370))

        ' ReadVolumes consumes the list it reads, so a copy is kept for the second pass.
        Dim remaining As List(Of String) = New List(Of String)(tokens)

        ' Striped volumes are read first, and each registers its plan under its name in _guiFiles,
        ' so a mirrored volume in the second pass can resolve a leg that is a striped volume. A
        ' volume whose segments are not all of a pass's type is rejected in that pass.
        ReadVolumes(tokens, extentSize, groupName, StringTable.GetString(-1732836389), nodes)
        ReadVolumes(remaining, extentSize, groupName, StringTable.GetString(-1732836403), nodes)

    End Sub

    ''' <summary>
    ''' Reads consecutive name-and-body sections from the front of tokens, removing each one. Every
    ''' volume ParseVolume accepts is added with its path set to the bare volume name. Stops when
    ''' tokens run out or the next token is not a name followed by an opening token.
    ''' </summary>
    Private Sub ReadVolumes(ByVal tokens As List(Of String), ByVal extentSize As Long, ByVal groupName As String, ByVal segmentType As String, ByVal nodes As List(Of AppInfo.Disk))

        While (True)

            Dim body As List(Of String) = Nothing
            Dim volumeName As String = String.Empty

            Call ReadSection(tokens, volumeName, body, 0)
            If (body Is Nothing) Then Exit While

            Dim volume As AppInfo.Disk = ParseVolume(body, extentSize, groupName, volumeName, segmentType)
            If (volume IsNot Nothing) Then

                Call volume.SetPath(volumeName)
                Call nodes.Add(volume)
            End If
        End While

    End Sub

    ''' <summary>
    ''' Builds a composite node from the volume's numbered segments. Each segment becomes either a
    ''' striped read plan or a mirrored fallback group of offset segments over nodes looked up in
    ''' _guiFiles. Returns Nothing if a segment is missing or has a type other than segmentType, if
    ''' no segment added capacity, or on any exception.
    ''' </summary>
    Private Function ParseVolume(ByVal lines As List(Of String), ByVal extentSize As Long, ByVal groupName As String, ByVal volumeName As String, ByVal segmentType As String) As AppInfo.Disk

        Try
            Dim item As String, partName As String
            Call DebugLog.WriteLine(StringTable.GetString(-1732837314))

            For Each item In lines
                Call DebugLog.WriteLine(item)
            Next

            Call DebugLog.WriteLine(StringTable.GetString(-1732837345))

            Dim segmentCount As Integer = CInt(FindValue(lines, StringTable.GetString(-1732837252)))
            Dim composite As New CacheModule.CompositeNode(StringTable.GetString(-1732837272))
            Dim i As Integer
            For i = 0 To segmentCount - 1
                ' Segment sections are named by a fixed prefix plus a one-based index, so a
                ' segment count of 2 looks for the prefix with 1, then with 2.
                Dim segmentName As String = StringTable.GetString(-1732837285) + (i + 1).ToString()

                Dim start As Integer
                Dim body As List(Of String)

                start = lines.FindIndex(Function(s) s = segmentName)
                If (start < 0) Then
                    Return Nothing
                End If

                body = Nothing

                ' ReadSection removes this segment's tokens from lines, so later lookups on lines
                ' no longer see values inside it.
                Call ReadSection(lines, segmentName, body, start)
                Dim startExtent As Long = CLng(FindValue(body, StringTable.GetString(-1732837299)))

                Dim extentCount As Long = CLng(FindValue(body, StringTable.GetString(-1732837192)))
                Dim foundType As String = FindValue(body, StringTable.GetString(-1732837209)).Replace(StringTable.GetString(-1732815983), String.Empty)

                ' One segment of another type rejects the whole volume for this pass.
                If (foundType <> segmentType) Then
                    Return Nothing
                End If
                Dim kind As String
                kind = foundType
                If (kind = StringTable.GetString(-1732836389)) Then

                    Dim stripeCount As Integer
                    stripeCount = CInt(FindValue(body, StringTable.GetString(-1732837222)))

                    Dim stripeSize As Integer = 1, stripeSizeText As String
                    stripeSizeText = FindValue(body, StringTable.GetString(-1732837239))
                    ' The stripe size is optional and defaults to 1.
                    If (stripeSizeText <> String.Empty) Then stripeSize = CInt(stripeSizeText)

                    Dim plan As CacheModule.NamedReadPlan = New CacheModule.NamedReadPlan(stripeSize, StringTable.GetString(-1732837129))
                    ' Stripe entries follow the list's key token as pairs of part name and
                    ' starting extent. If the key token is absent, FindIndex returns -1 and
                    ' reading starts at index 0.
                    Dim position As Integer = body.FindIndex(Function(s) s = StringTable.GetString(-1732833483)) + 1
                    Dim missing As Boolean = False

                    Dim j As Integer
                    For j = 0 To stripeCount - 1

                        ' Part names lose one wrapping character at each end and a trailing list
                        ' separator, so they match the keys stored in _guiFiles.
                        partName = body(position)

                        If Left(partName, 1) = StringTable.GetString(-1732815983) Then
                            partName = Right(partName, partName.Length - 1)
                        End If

                        If Right(partName, 1) = StringTable.GetString(-1732812293) Then
                            partName = Left(partName, partName.Length - 1)
                        End If

                        If Right(partName, 1) = StringTable.GetString(-1732815983) Then
                            partName = Left(partName, partName.Length - 1)
                        End If


                        ' The starting extent becomes an offset when multiplied by the extent
                        ' size: extent 10 with extent size 8192 gives 81920.
                        Dim stripeOffset As Long = CLng(body(position + 1).Replace(StringTable.GetString(-1732812293), String.Empty)) * extentSize
                        Dim target As AppInfo.Disk = Nothing
                        ' If any stripe's part is unknown, this whole segment is skipped, but the
                        ' remaining segments are still processed.
                        If (Not (_guiFiles.TryGetValue(partName, target))) Then

                            missing = True
                            Exit For
                        End If
                        ' The segment's extents are split evenly across the stripes: 100 extents
                        ' of size 8192 over 2 stripes gives each stripe 409600. Integer division
                        ' drops any remainder.
                        Dim stripe As CacheModule.OffsetSegment = New CacheModule.OffsetSegment(stripeOffset, extentCount * extentSize \ stripeCount, target, partName)
                        Call plan.AddChild(stripe)
                        position += 2
                    Next

                    If (missing) Then Continue For

                    Call composite.AddChild(plan)
                    ' Each striped segment overwrites this entry, so a volume with several
                    ' segments stays registered under its last segment's plan.
                    _guiFiles(volumeName) = plan

                ElseIf (kind = StringTable.GetString(-1732836403)) Then

                    Dim mirrorCount As Integer
                    mirrorCount = CInt(FindValue(body, StringTable.GetString(-1732837150)))

                    ' The log part is also marked used, so it is excluded from the results like
                    ' the legs.
                    partName = FindValue(body, StringTable.GetString(-1732837167))
                    If (Left(partName, 1) = StringTable.GetString(-1732815983)) Then partName = Right(partName, partName.Length - 1)
                    If (Right(partName, 1) = StringTable.GetString(-1732815983)) Then partName = Left(partName, partName.Length - 1)
                    Call MarkUsed(groupName, partName)

                    Dim group As CacheModule.FallbackGroup = New CacheModule.FallbackGroup(StringTable.GetString(-1732837058))
                    Dim legPosition As Integer = body.FindIndex(Function(s) s = StringTable.GetString(-1732833499)) + 1

                    Dim k As Integer
                    For k = 0 To mirrorCount - 1

                        item = body(legPosition)
                        If Left(item, 1) = StringTable.GetString(-1732815983) Then item = Right(item, item.Length - 1)
                        If Right(item, 1) = StringTable.GetString(-1732812293) Then item = Left(item, item.Length - 1)
                        If Right(item, 1) = StringTable.GetString(-1732815983) Then item = Left(item, item.Length - 1)
                        Dim legOffset As Long = CLng(body(legPosition + 1).Replace(StringTable.GetString(-1732812293), String.Empty)) * extentSize
                        Dim leg As AppInfo.Disk = Nothing
                        ' An unknown leg is replaced by a placeholder node instead of rejecting
                        ' the volume, so the group keeps mirrorCount children.
                        If (Not (_guiFiles.TryGetValue(item, leg))) Then leg = AppInfo.MissingDisk
                        ' Unlike a stripe, each leg covers the whole segment: 100 extents of size
                        ' 8192 gives every leg 819200.
                        Dim legSegment As CacheModule.OffsetSegment = New CacheModule.OffsetSegment(legOffset, extentCount * extentSize, leg, item)

                        Call group.AddChild(legSegment)
                        Call MarkUsed(groupName, item)
                        legPosition += 2
                    Next

                    Call composite.AddChild(group)

                Else

                    ' This runs only if ReadVolumes passes a type other than the two handled,
                    ' because foundType already equals segmentType here.
                    Trace.Assert(False, StringTable.GetString(-1732837069) + foundType)
                End If
            Next

            Call DebugLog.WriteFormatted(StringTable.GetString(-1732837086), composite.TypeName(), volumeName, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Dim n As Integer, m As Integer

            ' This loop only writes to the log. It reads two levels of children under each stripe,
            ' and any exception it raises is caught below and discards the volume just like a
            ' parse error.
            For n = 0 To composite.Children.Count - 1

                Dim [single] As CacheModule.OffsetSegment
                Dim stripedPlan As CacheModule.NamedReadPlan
                Dim stripeSegment As CacheModule.OffsetSegment

                If (TypeOf composite.Children(n) Is CacheModule.OffsetSegment) Then

                    [single] = composite.Children(n)
                    Call DebugLog.WriteFormatted(StringTable.GetString(-1732837117), n, [single].StartOffset(), AppState.FormatSize([single].GetSize()), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                ElseIf (TypeOf composite.Children(n) Is CacheModule.NamedReadPlan) Then

                    stripedPlan = composite.Children(n)
                    Call DebugLog.WriteFormatted(StringTable.GetString(-1732837034), n, stripedPlan.Children.Count, AppState.FormatSize(stripedPlan.GetSize()), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    For m = 0 To stripedPlan.Children.Count - 1
                        stripeSegment = stripedPlan.Children(m)
                        Call DebugLog.WriteFormatted(StringTable.GetString(-1732836949), m, stripeSegment.StartOffset(), AppState.FormatSize(stripeSegment.GetSize()), stripeSegment.Children(0).GetName(), stripeSegment.Children(0).ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                        stripeSegment = stripeSegment.Children(0)
                        Call DebugLog.WriteFormatted(StringTable.GetString(-1732836872), m, stripeSegment.StartOffset(), AppState.FormatSize(stripeSegment.GetSize()), stripeSegment.Children(0).GetName(), stripeSegment.Children(0).ToString(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    Next

                Else
                    Call DebugLog.WriteFormatted(StringTable.GetString(-1732836924), composite.Children(n), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End If

            Next

            ' A volume whose segments were all skipped has no capacity and is rejected.
            If (composite.Capacity > 0) Then Return composite
            Return Nothing

        Catch ex As Exception

            ' Any failure, such as a value that does not convert, is logged and shown as a status,
            ' and the volume is skipped.
            DebugLog.WriteFormatted(StringTable.GetString(-1732833758), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ListViewHelper.ShowStatus(StringTable.GetString(-1732833758), ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Reads the section at start, which must be a name token followed by an opening token;
    ''' otherwise it returns False with body Nothing. The body leaves out the outer opening and
    ''' closing tokens but keeps nested ones, and the whole section is removed from tokens. With O
    ''' and C as the two tokens, [a, O, b, O, c, C, C, d] at start 0 gives name a, body [b, O, c,
    ''' C], and leaves [d].
    ''' </summary>
    Private Function ReadSection(ByVal tokens As List(Of String), ByRef name As String, ByRef body As List(Of String), ByVal start As Integer) As Boolean
        body = Nothing
        name = String.Empty

        If (tokens.Count < start + 2) Then Return False
        If (tokens(start + 1) <> StringTable.GetString(-1732833787)) Then Return False

        name = tokens(start)
        body = New List(Of String)
        Dim position As Integer = start + 2, depth As Integer = 0

        ' depth drops to -1 on the closing token that matches the outer opening token, which ends
        ' the loop without adding that token; an unbalanced section takes the rest of the list.
        While (position < tokens.Count AndAlso depth >= 0)

            If (tokens(position) = StringTable.GetString(-1732833787)) Then depth += 1
            If (tokens(position) = StringTable.GetString(-1732833667)) Then depth -= 1
            If (depth >= 0) Then body.Add(tokens(position))
            position += 1
        End While

        ' position is one past the matching closing token, so this removes everything from the
        ' name through that token.
        Call tokens.RemoveRange(start, position - start)
        Return True

    End Function
    ''' <summary>
    ''' Turns one physical volume body into a segment over the label node whose text matches its id.
    ''' The segment starts at the entry's start value and spans its count times extentSize. Returns
    ''' Nothing if the id, start or count is missing, or if no scanned label has that id.
    ''' </summary>
    Private Function ParsePhysicalVolume(ByVal lines As List(Of String), ByVal extentSize As Long) As AppInfo.Disk

        Call DebugLog.WriteLine(StringTable.GetString(-1732833675))

        Dim volumeId As String, peStart As Long

        For Each volumeId In lines
            Call DebugLog.WriteLine(volumeId)
        Next
        Call DebugLog.WriteLine(StringTable.GetString(-1732837345))

        volumeId = String.Empty
        peStart = -1
        Dim peCount As Long = -1

        For Each line In lines

            Try

                ' Each line is one key, separator, value token; a line without a separator or with
                ' a value that does not convert throws and is ignored.
                Dim fields() As String = Split(line, StringTable.GetString(-1732836515))
                Dim key As String = fields(0)

                If (key = StringTable.GetString(-1732833710)) Then
                    ' Two kinds of character are removed from the id so it can equal the label
                    ' text used as the _guiFiles key.
                    volumeId = fields(1).Replace(StringTable.GetString(-1732813326), String.Empty).Replace(StringTable.GetString(-1732815983), String.Empty)
                ElseIf (key = StringTable.GetString(-1732833717)) Then
                    peStart = CLng(fields(1))
                ElseIf (key = StringTable.GetString(-1732833606)) Then
                    peCount = CLng(fields(1))
                End If
            Catch
            End Try
        Next

        ' -1 marks a start or count that was never set, so zero is accepted for both.
        If (volumeId = String.Empty Or peStart < 0 Or peCount < 0) Then Return Nothing
        If (_guiFiles.ContainsKey(volumeId)) Then

            ' With peCount 1000 and extentSize 8192, the segment has length 8192000 and starts at
            ' peStart on the label node.
            Dim segment As CacheModule.OffsetSegment = New CacheModule.OffsetSegment(peStart, peCount * extentSize, _guiFiles.Item(volumeId), StringTable.GetString(-1732833619))
            Call DebugLog.WriteFormatted(StringTable.GetString(-1732833633), peCount, extentSize, AppState.FormatSize(segment.GetSize()), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Return segment
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value of the first token that contains key plus the key-value separator, or an
    ''' empty string if no token does. Callers that convert the result therefore throw when the key
    ''' is missing.
    ''' </summary>
    Private Function FindValue(ByVal lines As List(Of String), ByVal key As String) As String

        key += StringTable.GetString(-1732836515)
        Dim line As String = lines.Find(Function(s) s.Contains(key))

        If (line Is Nothing) Then Return String.Empty
        ' Drops as many leading characters as the key and separator together have, which takes the
        ' token to start with them.
        Return line.Remove(0, key.Length)
    End Function

    ''' <summary>
    ''' A byte offset and byte length read as unsigned 64-bit values from an on-disk range table.
    ''' </summary>
    Private NotInheritable Class DataRange
        Friend ByteOffset As ULong, ByteLength As ULong

        Public Sub New(ByVal offset As ULong, ByVal length As ULong)
            ByteOffset = offset
            ByteLength = length
        End Sub
    End Class

End Module
