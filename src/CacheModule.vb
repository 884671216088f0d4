Imports System.Xml

Partial Friend Module CacheModule

    ''' <summary>
    ''' Loads the XML file at path, logs each top-level node of the document with its child count
    ''' and attributes, and hands each node in turn to ParseNode. The first node that ParseNode
    ''' turns into a non-Nothing result ends the search and is returned. Only the document's direct
    ''' children are walked here, such as a declaration, comments and the root element; deeper
    ''' nesting is left to ParseNode.
    ''' </summary>
    Friend Function LoadConfiguration(ByVal path As String) As CacheNode
        Dim doc As XmlDocument
        Dim node As XmlNode
        Dim j, i As Integer

        doc = New XmlDocument()
        ' With no resolver, Load does not fetch external DTDs or entities that the document refers
        ' to.
        doc.XmlResolver = Nothing
        doc.Load(path)

        ListViewHelper.ShowStatus(StringTable.Lookup(-1732880953), path, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        For i = 0 To doc.ChildNodes.Count - 1
            node = doc.ChildNodes(i)
            DebugLog.WriteFormatted(StringTable.Lookup(-1732881873), node.Name, node.ChildNodes.Count, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            ' Attributes is Nothing for nodes that are not elements, such as comments or
            ' processing instructions, so the attribute logging is skipped for them.
            If (node.Attributes Is Nothing = False) Then
                For j = 0 To node.Attributes.Count - 1
                    DebugLog.WriteFormatted(StringTable.Lookup(-1732881892), node.Attributes(j).Name, node.Attributes(j).Value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                Next j
            End If
            Dim result As AppInfo.Disk

            ' A node that ParseNode cannot turn into a result yields Nothing, and the loop moves
            ' on to the next top-level node.
            result = ParseNode(node)
            If (result Is Nothing = False) Then
                ' DirectCast succeeds only if the runtime object really is a CacheNode; otherwise
                ' it raises InvalidCastException.
                Return DirectCast(result, CacheNode)
            End If
        Next i
        ' Reached when no top-level node produced a result, including an empty document.
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies count bytes from disk into buffer at bufferOffset, starting offset bytes past the
    ''' start of the given 512-byte sector, and reads one block per pass through TryReadBlock. The
    ''' result is True only if every block was read and copied. A failed block does not stop the
    ''' loop: its share of buffer is filled with FillUnreadable and the next block is tried.
    ''' </summary>
    Friend Function ReadSectors(ByVal disk As AppInfo.Disk, ByVal sector As Long, ByVal offset As Long, ByVal count As Long, ByRef buffer As Byte(), ByVal bufferOffset As Long, ByVal useCache As Boolean, ByVal flags As UInt32) As Boolean
        Dim position As Long
        Dim chunk As Long
        Dim ok As Boolean
        ok = True
        ' Folds the byte offset into an absolute byte position so that an offset of 512 or more is
        ' allowed. For example, sector 3 with offset 700 gives byte 2236, which is block 4 at byte
        ' 188.
        position = sector * 512 + offset
        Dim blockIndex As Long = position \ 512
        position = position Mod 512
        ' Reset before the loop so that the ByRef argument of TryReadBlock always starts from a
        ' defined buffer.
        Dim block As AppInfo.SectorBuffer = AppInfo.EmptyBuffer
        While count > 0
            ' Limits the chunk to the end of the current block. With position 188 and count 400,
            ' the first chunk is 324 bytes and the next block supplies the remaining 76.
            chunk = Math.Min(count, 512 - position)
            If disk.TryReadBlock(blockIndex, block) = True Then
                Try
                    ' Only ArgumentOutOfRangeException is turned into a failed chunk; any other
                    ' exception from the copy propagates to the caller.
                    Array.Copy(block.Data, position, buffer, bufferOffset, chunk)
                Catch ex As ArgumentOutOfRangeException
                    ok = False
                    AppInfo.FillUnreadable(buffer, CInt(bufferOffset), CInt(chunk))
                End Try
            Else
                ok = False
                AppInfo.FillUnreadable(buffer, CInt(bufferOffset), CInt(chunk))
            End If
            ' Only the first block can start partway through; every later block is read from its
            ' start.
            position = 0
            bufferOffset = bufferOffset + chunk
            count = count - chunk
            blockIndex = blockIndex + 1
        End While
        Return ok
    End Function

    ''' <summary>
    ''' Stripes data across its children with one rotating parity block per row and recovers any
    ''' single unreadable child by XOR of the others. LocateBlock is the shared mapping from a
    ''' volume position to a data child, a parity child and a child-local position. Transfer,
    ''' TryReadBlock and DescribeAt all rely on it, and DescribeLayout draws the same rotation as
    ''' text. Positions are in 512-byte sectors and Size() is the stripe block length in sectors.
    ''' </summary>
    Friend NotInheritable Class ParityVolume
        Inherits SizedNode
        ''' <summary>
        ''' Scratch buffer reused across Transfer calls to hold one sibling's data during
        ''' reconstruction; it only ever grows.
        ''' </summary>
        Private _parityBuffer As Byte()

        Public Sub New()
            MyBase.New()
            ' A zero-length array, so the length check in Transfer works before the first
            ' reconstruction.
            ReDim _parityBuffer(-1)
        End Sub

        ''' <summary>
        ''' Stores the geometry and builds Name from a fixed prefix plus all six values in order.
        ''' Volumes with identical geometry therefore get identical names.
        ''' </summary>
        Public Sub New(ByVal size As Long, ByVal extent As Long, ByVal offset As Long, ByVal mode As ReadMode, Optional ByVal stride As Long = 1, Optional ByVal copies As Long = 1, Optional ByVal subtitle As String = "")
            MyBase.New()
            ReDim _parityBuffer(-1)
            Me.Caption = subtitle
            ' A size of zero or less is raised to 1 so that the divisions by Size() in LocateBlock
            ' cannot divide by zero.
            If size <= 0 Then
                size = 1
            End If
            _size = size
            _offset = offset
            _extent = extent
            _stride = stride
            _copies = copies
            ' Trace.Assert reports through trace listeners and does not stop construction.
            System.Diagnostics.Trace.Assert(_extent >= 0)
            System.Diagnostics.Trace.Assert(_offset >= 0)
            _loadMode = mode
            Name = StringTable.Lookup(-1732823255)
            Name = Name & _size.ToString() & StringTable.Lookup(-1732884897)
            Name = Name & _offset.ToString() & StringTable.Lookup(-1732884897)
            Name = Name & _extent.ToString() & StringTable.Lookup(-1732884897)
            Name = Name & _stride.ToString() & StringTable.Lookup(-1732884897)
            Name = Name & _copies.ToString() & StringTable.Lookup(-1732884897)
            Name = Name & _loadMode.ToString()
        End Sub

        ''' <summary>
        ''' The usable size is the smallest positive child capacity times the number of children
        ''' minus one, since one child's share of each row holds parity. The first loop finds the
        ''' largest capacity so that the second loop's minimum starts from a real value and ignores
        ''' children reporting zero. For example, child capacities 1000, 1200 and 0 give 1000 × 2 =
        ''' 2000. With one child or none the result is 0.
        ''' </summary>
        Friend Overrides ReadOnly Property Capacity() As Long
            Get
                Dim bytes As Long = 0
                If Children.Count <= 1 Then
                    Return 0
                End If
                For i As Integer = 0 To Children.Count - 1
                    bytes = Math.Max(bytes, Children(i).Capacity)
                Next
                For i As Integer = 0 To Children.Count - 1
                    If Children(i).Capacity > 0 Then
                        bytes = Math.Min(bytes, Children(i).Capacity)
                    End If
                Next
                Return bytes * (Children.Count - 1)
            End Get
        End Property

        ''' <summary>
        ''' Maps a volume sector position to the child holding its data, the child holding that
        ''' row's parity, the sector inside both children, and the sectors left in the stripe block.
        ''' It returns False when the position is outside the capacity or there are too few
        ''' children. Example: 3 children, Size 128, stride 1, copies 1, extent 0, offset 1,
        ''' position 300. This gives block 2 at sector 44, 84 sectors remaining, row 1 and parity
        ''' child 1. The data child is 0 in Async mode and 2 in Sync mode, and childOffset is 172.
        ''' </summary>
        Friend Function LocateBlock(ByVal position As Long, ByRef childOffset As Long, ByRef dataChild As Long, ByRef parityChild As Long, ByRef remaining As Long) As Boolean
            If position < 0 Then Return False
            If position >= Capacity Then Return False
            Dim childCount As Long = Children.Count
            If childCount <= 1 Then Return False
            Dim blockIndex As Long = position \ Size()
            Dim blockOffset As Long = position Mod Size()

            remaining = Size() - blockOffset
            ' Each row holds childCount - 1 data blocks plus one parity block.
            Dim row As Long = blockIndex \ (childCount - 1)

            dataChild = 0
            ' Groups rows so that parity moves every _stride rows, with the first group holding
            ' _copies rows. With stride 4 and copies 2, rows 0–1 give 0, rows 2–5 give 1 and row 6
            ' gives 2. With stride 1 and copies 1, stripe equals row.
            Dim stripe As Long = (row - _copies + _stride) \ _stride

            ' The parity column starts at _extent and advances by _offset for each stripe,
            ' wrapping around the child count.
            parityChild = (_extent + _offset * stripe) Mod childCount

            Select Case _loadMode
                Case ReadMode.Async
                    ' Async fills the columns from the left and skips the parity column, so data
                    ' indices at or past the parity column shift right by one.
                    If (blockIndex Mod (childCount - 1)) < parityChild Then
                        dataChild = blockIndex Mod (childCount - 1)
                    Else
                        dataChild = (blockIndex Mod (childCount - 1)) + 1
                    End If
                Case ReadMode.Sync
                    ' Sync starts the data just after the parity column and wraps, so each row's
                    ' data begins next to its parity.
                    dataChild = (parityChild + 1 + (blockIndex Mod (childCount - 1))) Mod childCount
                Case Else
                    Throw New Exception(StringTable.Lookup(-1732885561))
            End Select
            System.Diagnostics.Trace.Assert(dataChild >= 0)
            System.Diagnostics.Trace.Assert(dataChild < childCount)
            ' Every child uses the same position for a given row, so the parity for this data sits
            ' at childOffset on parityChild.
            childOffset = row * Size() + blockOffset
            Return True
        End Function

        ''' <summary>
        ''' Reads count bytes beginning offset bytes into sector position, one stripe block at a
        ''' time. Each chunk is read from its data child; if that read fails, the chunk is rebuilt
        ''' by XOR of the same range on every other child. The result is False if any chunk could
        ''' not be rebuilt or the range ran past the capacity.
        ''' </summary>
        Friend Overrides Function Transfer(ByVal position As Long, ByVal offset As Long, ByVal count As Long, ByRef buffer As Byte(), ByVal bufferOffset As Long, Optional ByVal useCache As Boolean = True, Optional ByVal flags As UInt32 = 0) As Boolean
            Dim chunk As Long
            Dim byteIndex As Integer
            Dim childIndex As Integer
            Dim ok As Boolean

            ' Make sure we count the overflow correctly
            position = position + offset \ 512
            ' Example: position 10 with offset 1300 becomes position 12 with offset 276.
            offset = offset Mod 512

            ok = True
            While count > 0
                ' Set to -1 so that the ByRef results are defined even if LocateBlock returns
                ' early.
                Dim childOffset As Long = -1
                Dim dataChild As Long = -1
                Dim remaining As Long = -1
                Dim parityChild As Long = -1
                ' Past the end, the whole rest of the buffer is filled and the method returns at
                ' once, even if earlier chunks succeeded.
                If LocateBlock(position, childOffset, dataChild, parityChild, remaining) = False Then
                    AppInfo.FillUnreadable(buffer, CInt(bufferOffset), CInt(count))
                    Return False
                End If
                ' Converts the sectors left in the stripe block into bytes and subtracts the
                ' offset. With 84 sectors remaining and offset 276, at most 42732 bytes are taken.
                chunk = Math.Min((remaining * 512) - offset, count)

                If (Children(CInt(dataChild)).Transfer(childOffset, offset, chunk, buffer, bufferOffset) = False) Then
                    ' The destination is cleared because the reconstruction accumulates into it by
                    ' XOR.
                    System.Array.Clear(buffer, CInt(bufferOffset), CInt(chunk))

                    ' Resize our temp buffer
                    If _parityBuffer.Length < chunk Then
                        ' The buffer may stay larger than chunk; only its first chunk bytes are
                        ' used.
                        ReDim _parityBuffer(CInt(chunk - 1))
                    End If

                    ' Parity is the XOR of a row's data blocks, so XOR-ing every surviving child,
                    ' the parity child included, yields the missing data.
                    For childIndex = 0 To Children.Count - 1
                        If childIndex = dataChild Then Continue For
                        ' A second unreadable child leaves nothing to rebuild from, so this chunk
                        ' is marked unreadable. Later chunks are still attempted.
                        If Children(childIndex).Transfer(childOffset, offset, chunk, _parityBuffer, 0) = False Then
                            AppInfo.FillUnreadable(buffer, CInt(bufferOffset), CInt(chunk))
                            ok = False
                            Exit For
                        End If
                        For byteIndex = 0 To CInt(chunk - 1)
                            buffer(CInt(bufferOffset + byteIndex)) = buffer(CInt(bufferOffset + byteIndex)) Xor _parityBuffer(byteIndex)
                        Next
                    Next
                End If

                count = count - chunk
                If count > 0 Then
                    ' Whenever count is still positive, the chunk ran to the end of the stripe
                    ' block, so position*512 + offset + chunk lands on a sector boundary, as the
                    ' assert checks.
                    position = position * 512 + offset + chunk
                    System.Diagnostics.Trace.Assert((position And 511) = 0)
                    position = position \ 512
                    offset = 0
                    bufferOffset = bufferOffset + chunk
                End If
            End While
            Return ok
        End Function

        ''' <summary>
        ''' Returns a stored note for position if one exists. Otherwise it asks the children to
        ''' describe block, the content the volume presents there. The result depends on whether the
        ''' data block and the parity block are readable. When parity is readable, the parity block
        ''' is adjusted for the difference between the stored data and block before the parity child
        ''' is asked, and the data for that comparison comes either straight from the data child or,
        ''' if that child fails, from this volume's own reconstruction.
        ''' </summary>
        Friend Overrides Function DescribeAt(ByVal position As Long, ByVal block As AppInfo.SectorBuffer) As String
            If GetNote(position) <> String.Empty Then Return GetNote(position)
            Dim result As String = String.Empty
            Dim childOffset As Long
            Dim dataOk, parityOk As Boolean
            Dim rebuilt As Byte()
            Dim parityCopy As AppInfo.SectorBuffer
            Dim dataBlock, parityBlock As AppInfo.SectorBuffer
            Dim dataChild As Long, parityChild As Long, remaining As Long
            If LocateBlock(position, childOffset, dataChild, parityChild, remaining) = False Then
                Return StringTable.Lookup(-1732885182)
            End If
            dataBlock = Nothing
            parityBlock = Nothing
            dataOk = Children(CInt(dataChild)).TryReadBlock(childOffset, dataBlock)
            parityOk = Children(CInt(parityChild)).TryReadBlock(childOffset, parityBlock)
            If (dataOk = False) Then dataBlock = AppInfo.MissingBuffer
            If (parityOk = False) Then parityBlock = AppInfo.MissingBuffer
            ' The four branches cover every readable/unreadable combination, so the final Else
            ' only asserts.
            If (dataOk = False And parityOk = False) Then

                result = StringTable.Lookup(-1732886495)
            ElseIf (dataOk = True And parityOk = True) Then
                ' The working copy is 512 bytes, so each child block's Data must hold at least 512
                ' bytes for these copies.
                rebuilt = New Byte(511) {}
                parityCopy = AppInfo.NewSectorBuffer()
                Array.Copy(dataBlock.Data, rebuilt, rebuilt.Length)
                BufferUtil.XorInPlace(rebuilt, block.Data)
                Array.Copy(parityBlock.Data, parityCopy.Data, parityCopy.Data.Length)
                BufferUtil.XorInPlace(parityCopy.Data, rebuilt)
                ' The data child's own description takes priority. Only when it has nothing to say
                ' is the adjusted parity described, with a prefix marking where the text came
                ' from.
                result = Children(CInt(dataChild)).DescribeAt(childOffset, block)
                If (result = String.Empty) Then
                    result = Children(CInt(parityChild)).DescribeAt(childOffset, parityCopy)
                    If result <> String.Empty Then
                        result = StringTable.Lookup(-1732886445) & result
                    End If
                Else
                    result = StringTable.Lookup(-1732886349) & result
                End If
            ElseIf (dataOk = True And parityOk = False) Then
                result = Children(CInt(dataChild)).DescribeAt(childOffset, block)
                result = result & StringTable.Lookup(-1732886380)
            ElseIf (dataOk = False And parityOk = True) Then
                Dim ownBlock As AppInfo.SectorBuffer = Nothing
                ' The data child cannot be read, so TryReadBlock on this volume rebuilds the data
                ' from the other children and stands in for it in the same parity adjustment.
                If (TryReadBlock(position, ownBlock)) Then
                    Dim ownRebuilt As Byte() = New Byte(511) {}
                    Dim ownParity As AppInfo.SectorBuffer = AppInfo.NewSectorBuffer()
                    Array.Copy(ownBlock.Data, ownRebuilt, ownRebuilt.Length)
                    BufferUtil.XorInPlace(ownRebuilt, block.Data)
                    Array.Copy(parityBlock.Data, ownParity.Data, ownParity.Data.Length)
                    BufferUtil.XorInPlace(ownParity.Data, ownRebuilt)
                    result = Children(CInt(parityChild)).DescribeAt(childOffset, ownParity)
                Else

                    result = StringTable.Lookup(-1732886215)
                End If
            Else
                System.Diagnostics.Trace.Assert(False, StringTable.Lookup(-1732886190))
            End If
            Return result.Trim()
        End Function

        ''' <summary>
        ''' Returns one 512-byte block at a sector position. The data child is read directly when
        ''' possible; otherwise every other child is read at the same child position and all parts
        ''' are XOR-ed together. It returns False if the position is out of range or any second
        ''' child also fails.
        ''' </summary>
        Friend Overrides Function TryReadBlock(ByVal position As Long, ByRef block As AppInfo.SectorBuffer) As Boolean
            ' Gives the ByRef result a defined value on every False path.
            block = AppInfo.EmptyBuffer
            Dim dataChild As Long
            Dim childOffset As Long
            Dim parts As AppInfo.SectorBuffer()
            Dim partIndex As Integer
            Dim childIndex As Integer
            Dim sourceIndex As Integer
            Dim parityChild As Long
            Dim remaining As Long
            Dim byteIndex As Integer
            If (LocateBlock(position, childOffset, dataChild, parityChild, remaining) = False) Then
                Return False
            End If
            If (Children(CInt(dataChild)).TryReadBlock(childOffset, block) = True) Then
                Return True
            End If
            ' One part per child, indexed by child number; the data child's entry keeps its
            ' MissingBuffer placeholder.
            ReDim parts(Children.Count - 1)
            For partIndex = LBound(parts) To UBound(parts)
                parts(partIndex) = AppInfo.MissingBuffer
            Next partIndex
            For childIndex = 0 To Children.Count - 1
                If childIndex = dataChild Then
                    Continue For
                End If
                If (Children(childIndex).TryReadBlock(childOffset, parts(childIndex)) = False) Then
                    ' With only one parity block per row, a second unreadable child makes the
                    ' block unrecoverable.
                    Return False
                End If
            Next childIndex
            block = AppInfo.NewSectorBuffer()
            ' Every entry of parts, including the data child's placeholder, is XOR-ed into the new
            ' buffer byte by byte.
            For sourceIndex = 0 To Children.Count - 1
                For byteIndex = 0 To 511
                    block.Data(byteIndex) =
                        block.Data(byteIndex) _
                        Xor parts(sourceIndex).Data(byteIndex)
                Next byteIndex
            Next sourceIndex
            Return True
        End Function

        ''' <summary>
        ''' Draws the stripe rotation as text rows, one cell per child. The parity column holds a
        ''' marker, and data columns hold running block numbers in the order Async or Sync assigns
        ''' them. The row count is (columns − 1) × Stride + Copies, plus columns × Stride when
        ''' Stride and Copies differ. Three columns with stride and copies of 1 therefore give 3
        ''' rows.
        ''' </summary>
        Friend Overrides Function DescribeLayout() As String
            Dim column, slot, row As Integer
            Dim layoutText As String = String.Empty
            Dim columnCount As Integer = Children.Count
            Dim num_4k_blocks As Integer = CInt(((columnCount - 1) * Stride()) + Copies())
            If (Stride() <> Copies()) Then
                num_4k_blocks = CInt(num_4k_blocks + (columnCount * Stride()))
            End If
            Dim label As Integer = 1
            For row = 0 To num_4k_blocks - 1
                Dim cells(columnCount - 1) As String
                Dim stripe As Long = (row - _copies + _stride) \ _stride
                ' Uses the same formula as LocateBlock, so the picture matches the real mapping.
                ' With extent 0, offset 1 and Sync, row 0 reads "P 1 2" and row 1 reads "4 P 3".
                Dim parityColumn As Integer = CInt((Extent() + (Offset() * stripe)) Mod columnCount)
                cells(parityColumn) = StringTable.Lookup(-1732884677)
                slot = parityColumn + 1
                If (_loadMode = ReadMode.Async) Then
                    ' Async numbers the columns from the left; Sync starts just after the parity
                    ' column and wraps.
                    slot = 0
                End If
                For column = 0 To columnCount - 1
                    ' The loop visits each column once and skips parity, so every row receives
                    ' exactly columnCount − 1 labels.
                    If ((slot Mod columnCount) <> parityColumn) Then
                        cells(slot Mod columnCount) = CStr(label)
                        label = label + 1
                    End If
                    slot = slot + 1
                Next column
                ' Cells are joined with one looked-up separator, and each row ends with another
                ' looked-up string before the final Trim.
                layoutText = layoutText & Join(cells, StringTable.Lookup(-1732811493)) & StringTable.Lookup(-1732817141)
            Next row
            Return layoutText.Trim()
        End Function

        Friend Overrides Function TypeName() As String
            ' Fills a looked-up template with the mode, the child count and the five geometry
            ' values.
            Return String.Format(StringTable.Lookup(-1732886200), _
                                    _loadMode.ToString(), _
                                    Children.Count, _
                                    _size, _
                                    _extent, _
                                    _offset, _
                                    _stride, _
                                    _copies)
        End Function

        ''' <summary>
        ''' Writes one element carrying size, mode, extent, offset, stride and copies as attributes,
        ''' then the base content, then closes it. The element name is the same looked-up text that
        ''' starts Name.
        ''' </summary>
        Friend Overrides Sub WriteXml(ByVal writer As XmlWriter)
            writer.WriteStartElement(StringTable.Lookup(-1732823255))
            writer.WriteStartAttribute(StringTable.Lookup(-1732884629))
            writer.WriteValue(_size)
            writer.WriteEndAttribute()
            writer.WriteStartAttribute(StringTable.Lookup(-1732885738))
            ' Only Sync and Async have a written form; any other mode asserts and leaves the mode
            ' attribute empty.
            Select Case _loadMode
                Case ReadMode.Sync
                    writer.WriteValue(StringTable.Lookup(-1732886032))
                Case ReadMode.Async
                    writer.WriteValue(StringTable.Lookup(-1732886041))
                Case Else
                    System.Diagnostics.Trace.Assert(False)
            End Select
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.Lookup(-1732886053))
            writer.WriteValue(_extent)
            writer.WriteEndAttribute()
            writer.WriteStartAttribute(StringTable.Lookup(-1732886068))
            writer.WriteValue(_offset)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.Lookup(-1732882881))
            writer.WriteValue(_stride)
            writer.WriteEndAttribute()
            writer.WriteStartAttribute(StringTable.Lookup(-1732882893))
            writer.WriteValue(_copies)
            writer.WriteEndAttribute()
            MyBase.WriteXml(writer)
            writer.WriteEndElement()
        End Sub

        Friend Overrides ReadOnly Property Label() As String
            Get
                ' A non-empty base label is used unless it matches one looked-up value, compared
                ' in lower case; otherwise a descriptive label is composed.
                If (Not (MyBase.Label = String.Empty)) And (Not (MyBase.Label.ToLower() = StringTable.Lookup(-1732882912))) Then
                    Return MyBase.Label
                End If
                Dim businterleavedesc As String = StringTable.Lookup(-1732882923)
                Dim subtitle As String = StringTable.Lookup(-1732882943)

                ' The two parity-placement cases cannot both hold, because extent 0 with offset 1
                ' and extent = offset = count − 1 would need different child counts.
                If (Extent() = 0) And (Offset() = 1) Then
                    businterleavedesc = StringTable.Lookup(-1732882832)
                End If
                If (Extent() = (Children.Count - 1)) And (Offset() = (Children.Count - 1)) Then
                    businterleavedesc = StringTable.Lookup(-1732882844)
                End If
                ' Stride details appear only when the stride is not 1; the size is shown in bytes
                ' as _size × 512.
                If (_stride <> 1) Then
                    subtitle = String.Format(StringTable.Lookup(-1732882853), _stride, _copies)
                End If
                Return String.Format(StringTable.Lookup(-1732882879), Children.Count, AppState.FormatSize(_size * 512), businterleavedesc, _loadMode.ToString(), subtitle, MyBase.Label)
            End Get
        End Property

        ''' <summary>
        ''' At level 0, lists the volume's properties as rows and then the children one level
        ''' deeper. When nested, it adds only its name and label before recursing.
        ''' </summary>
        Friend Overrides Sub FillListView(ByVal lv As ListView, Optional ByVal level As Integer = 0)
            If level = 0 Then
                AddRow(lv, StringTable.Lookup(-1732882811), Label, level)
                AddRow(lv, StringTable.Lookup(-1732810944), Summary, level)
                AddRow(lv, StringTable.Lookup(-1732884828), CStr(Capacity), level)
                AddRow(lv, StringTable.Lookup(-1732884852), CStr(StatusValue()), level)
                AddRow(lv, StringTable.Lookup(-1732885030), AppState.FormatSize(Size() * 512), level)
                Dim parityPlacement As String = StringTable.Lookup(-1732882844)
                ' Placement here depends only on Offset(), whereas Label also checks Extent().
                If Offset() = 1 Then
                    parityPlacement = StringTable.Lookup(-1732882832)
                End If
                Dim modeText As String = StringTable.Lookup(-1732882711)
                If LoadMode() = ReadMode.Async Then
                    modeText = StringTable.Lookup(-1732882739)
                End If
                AddRow(lv, StringTable.Lookup(-1732882641), CStr(Extent()), level)
                AddRow(lv, StringTable.Lookup(-1732882672), parityPlacement, level)
                AddRow(lv, StringTable.Lookup(-1732882565), modeText, level)

                ' With stride 1 a single fixed text replaces the stride value and no copies row is
                ' written.
                If Stride() = 1 Then
                    AddRow(lv, StringTable.Lookup(-1732882583), StringTable.Lookup(-1732882943), level)
                Else
                    AddRow(lv, StringTable.Lookup(-1732882583), CStr(Stride()), level)
                    AddRow(lv, StringTable.Lookup(-1732882604), CStr(Copies()), level)
                End If
                AddRow(lv, StringTable.Lookup(-1732884745), String.Empty, level)
                MyBase.FillListView(lv, level + 1)
            Else
                AddRow(lv, StringTable.Lookup(-1732823255), Label, level)
                MyBase.FillListView(lv, level + 1)
            End If
        End Sub
    End Class

    Partial Friend NotInheritable Class LayoutStore
        Inherits CacheNode
        ''' <summary>
        ''' For each row index, a list of _chunkCount slot values; -1 marks a slot that has never
        ''' been set.
        ''' </summary>
        Friend ChunkMap As Dictionary(Of Integer, List(Of Integer))
        ''' <summary>
        ''' For each row index, the count given by the most recent SetChunk call for that row.
        ''' </summary>
        Friend ChunkCounts As Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Number of slots per row; it sizes every ChunkMap list and feeds all size calculations.
        ''' </summary>
        Private _chunkCount As Long
        ''' <summary>
        ''' The redundancy scheme that decides how many slots per row carry data and how many
        ''' missing slots a row can survive.
        ''' </summary>
        Private _layout As AppInfo.NodeKind2
        ''' <summary>
        ''' Running maximum set by SetChunk from the highest row index seen; Capacity returns it
        ''' unchanged.
        ''' </summary>
        Private _capacityBytes As Long
        Private _phase As Integer
        ''' <summary>
        ''' Cleared on every SetChunk so that any text kept here is rebuilt after the map changes.
        ''' </summary>
        Private _cachedText As String

        Public Sub New()
            MyBase.New()
            ChunkMap = New Dictionary(Of Integer, List(Of Integer))
            ChunkCounts = New Dictionary(Of Integer, Integer)
            _layout = AppInfo.NodeKind2.Table
            _capacityBytes = 0
            _phase = 0
            _cachedText = String.Empty
        End Sub

        Public Sub New(ByVal chunkCount As Integer, ByVal layout As AppInfo.NodeKind2, Optional ByVal subtitle As String = "Unknown")
            MyBase.New()
            ChunkMap = New Dictionary(Of Integer, List(Of Integer))
            ChunkCounts = New Dictionary(Of Integer, Integer)
            _layout = AppInfo.NodeKind2.Table
            _capacityBytes = 0
            _phase = 0
            _cachedText = String.Empty
            _chunkCount = chunkCount
            _layout = layout
            Me.Caption = subtitle
        End Sub

        Friend Overrides Sub SaveState()
            Throw New NotImplementedException(StringTable.Lookup(-1732883545))
        End Sub

        Friend Overrides Sub LoadState()
            Throw New NotImplementedException(StringTable.Lookup(-1732883459))
        End Sub

        Friend Overrides Function DescribeDifference() As String
            Return StringTable.Lookup(-1732883501)
        End Function

        Friend Overrides Function DescribeAt(ByVal position As Long, ByVal block As AppInfo.SectorBuffer) As String
            Return StringTable.Lookup(-1732883501)
        End Function

        ''' <summary>
        ''' Always reports Recovery_Strategy; assigning a value has no effect.
        ''' </summary>
        Friend Overrides Property DeviceKind() As AppInfo.NodeKind3
            Get
                Return AppInfo.NodeKind3.Recovery_Strategy
            End Get
            Set(ByVal value As AppInfo.NodeKind3)
            End Set
        End Property

        Friend Function GetChunkCount() As Integer
            ' CInt raises OverflowException if the stored count exceeds the Integer range.
            Return CInt(_chunkCount)
        End Function

        Friend Function GetLevel() As AppInfo.NodeKind2
            Return _layout
        End Function

        Friend Function GetLevelName() As String
            Return CacheModule.DescribeKind(_layout)
        End Function

        ''' <summary>
        ''' Data carried by one row: the number of data slots under the layout, times 524288.
        ''' Mirrors divide the slots by 2 or 3, and parity layouts subtract 1 or 2. For example, 6
        ''' slots under Table_Parity2 give 4 × 524288 = 2097152. Integer division means 5 slots
        ''' under Table_Copy1 count as 2, and an unknown layout asserts and gives 0.
        ''' </summary>
        Friend Function GetBlockSize() As Long
            Dim size As Long
            Select Case _layout
                Case AppInfo.NodeKind2.Table
                    size = GetChunkCount()
                Case AppInfo.NodeKind2.Table_Copy1
                    size = GetChunkCount() \ 2
                Case AppInfo.NodeKind2.Table_Copy2
                    size = GetChunkCount() \ 3
                Case AppInfo.NodeKind2.Table_Parity1
                    size = GetChunkCount() - 1
                Case AppInfo.NodeKind2.Table_Parity2
                    size = GetChunkCount() - 2
                Case Else
                    System.Diagnostics.Trace.Assert(False)
            End Select
            Return 524288 * size
        End Function

        Friend Function ComputeSize(ByVal arrayCount As Long) As Long
            ' Multiplies the number of rows by GetBlockSize.
            Return arrayCount * GetBlockSize()
        End Function

        ''' <summary>
        ''' Stores value in one slot of row index, creating the row filled with -1 the first time it
        ''' is seen. The row's count is replaced by count. Capacity grows to cover rows 0 through
        ''' index, so it follows the highest index rather than how many rows exist. For example,
        ''' Table_Parity1 with 4 slots and index 9 gives 10 × 3 × 524288 = 15728640.
        ''' </summary>
        Public Sub SetChunk(ByVal index As Long, ByVal slot As Integer, ByVal value As Integer, ByVal count As Integer)
            System.Diagnostics.Trace.Assert(slot >= 0, StringTable.Lookup(-1732884448) & CStr(slot))
            ' Row keys are Integer, so an index above Integer.MaxValue cannot be stored; CInt
            ' would raise OverflowException.
            System.Diagnostics.Trace.Assert(index <= Integer.MaxValue, StringTable.Lookup(-1732884462) & index.ToString(StringTable.Lookup(-1732810773)))
            _cachedText = String.Empty

            Dim i As Integer
            If (ChunkMap.ContainsKey(CInt(index)) = False) Then
                ChunkMap.Add(CInt(index), New List(Of Integer)(CInt(_chunkCount)))
                ChunkCounts(CInt(index)) = 1
                For i = 0 To CInt(_chunkCount - 1)
                    ChunkMap(CInt(index)).Add(-1)
                Next i
            End If
            ' Checked after the row exists; a slot at or past _chunkCount then makes the list
            ' assignment raise ArgumentOutOfRangeException.
            System.Diagnostics.Trace.Assert(slot < _chunkCount, StringTable.Lookup(-1732884472) & CStr(slot) & StringTable.Lookup(-1732884353) & CStr(_chunkCount))

            ChunkMap(CInt(index))(slot) = value
            ChunkCounts(CInt(index)) = count

            Dim calculated_base_size As Long = 0
            Select Case _layout
                Case AppInfo.NodeKind2.Table
                    calculated_base_size = (index + 1) * _chunkCount * 524288
                Case AppInfo.NodeKind2.Table_Copy1
                    calculated_base_size = (index + 1) * _chunkCount * 524288 \ 2
                Case AppInfo.NodeKind2.Table_Copy2
                    calculated_base_size = (index + 1) * _chunkCount * 524288 \ 3
                Case AppInfo.NodeKind2.Table_Parity1
                    calculated_base_size = (index + 1) * (_chunkCount - 1) * 524288
                Case AppInfo.NodeKind2.Table_Parity2
                    calculated_base_size = (index + 1) * (_chunkCount - 2) * 524288
                Case Else
                    System.Diagnostics.Trace.Assert(False)
            End Select
            _capacityBytes = Math.Max(_capacityBytes, calculated_base_size)
        End Sub

        ''' <summary>
        ''' Picks a status text from ComputeStatus, falling back to a default, and reports the
        ''' layout name, slot count, child count, status, readable size and capacity. Both sizes are
        ''' scaled by 512.
        ''' </summary>
        Friend Overrides Function TypeName() As String
            Dim tableSubTypeTxt As String = StringTable.Lookup(-1732813279)
            Select Case ComputeStatus()
                Case ChunkState.Strong_Shard
                    tableSubTypeTxt = StringTable.Lookup(-1732884368)
                Case ChunkState.Weak_Array
                    tableSubTypeTxt = StringTable.Lookup(-1732884377)
                Case ChunkState.Invalid_Array
                    tableSubTypeTxt = StringTable.Lookup(-1732884397)
            End Select
            Return String.Format(StringTable.Lookup(-1732884414), GetLevelName(), GetChunkCount(), Children.Count, tableSubTypeTxt, AppState.FormatSize(CountAvailable() * 512), AppState.FormatSize(Capacity * 512))
        End Function

        Friend Overrides ReadOnly Property Capacity() As Long
            Get
                Return _capacityBytes
            End Get
        End Property

        ''' <summary>
        ''' A negative value is an unset slot. Any other value is split into a part and an offset,
        ''' and the slot counts as unassigned when IsMissingPart reports that part missing.
        ''' </summary>
        Private Function IsUnassigned(ByVal value As Integer) As Boolean
            If value < 0 Then
                Return True
            End If
            Dim chunkValue As Integer = value
            Dim part, offset As Integer
            BlockLocator.Split(chunkValue, part, offset)
            Return IsMissingPart(part)
        End Function

        ''' <summary>
        ''' Counts the rows whose data can still be read under the layout, then multiplies by
        ''' GetBlockSize. Table needs every slot, Table_Parity1 tolerates one missing slot and
        ''' Table_Parity2 two. Mirror layouts need at least one present slot in each group of 2 or 3
        ''' consecutive slots. For example, under Table_Parity1 the slots [5, -1, 7, 9] count, but
        ''' [-1, -1, 7, 9] do not.
        ''' </summary>
        Friend Function CountAvailable() As Long
            Dim complete As Boolean
            Dim key, i, k, m As Integer
            Dim copies As Long
            Dim g, c As Integer
            Dim total As Long = 0
            Dim missing, missingTwo As Integer
            Dim found As Boolean
            Dim groups As Long

            For Each key In ChunkMap.Keys
                complete = True
                Select Case GetLevel()
                    Case AppInfo.NodeKind2.Table
                        For i = 0 To GetChunkCount() - 1
                            If IsUnassigned(ChunkMap(key)(i)) = True Then
                                complete = False
                            End If
                        Next i
                    Case AppInfo.NodeKind2.Table_Parity1
                        missing = 0
                        For k = 0 To GetChunkCount() - 1
                            If IsUnassigned(ChunkMap(key)(k)) = True Then
                                missing = missing + 1
                            End If
                        Next k
                        If missing > 1 Then
                            complete = False
                        End If
                    Case AppInfo.NodeKind2.Table_Parity2
                        missingTwo = 0
                        For m = 0 To GetChunkCount() - 1
                            If IsUnassigned(ChunkMap(key)(m)) = True Then
                                missingTwo = missingTwo + 1
                            End If
                        Next m
                        If missingTwo > 2 Then
                            complete = False
                        End If
                    Case AppInfo.NodeKind2.Table_Copy1, AppInfo.NodeKind2.Table_Copy2
                        Select Case GetLevel()
                            Case AppInfo.NodeKind2.Table_Copy1
                                copies = 2
                            Case AppInfo.NodeKind2.Table_Copy2
                                copies = 3
                        End Select
                        ' Slots past the last whole group are not checked when the slot count is
                        ' not a multiple of the copy count.
                        groups = _chunkCount \ copies
                        For g = 0 To CInt(groups - 1)
                            found = False
                            For c = 0 To CInt(copies - 1)
                                If Not IsUnassigned(ChunkMap(key)(CInt(g * copies + c))) Then
                                    found = True
                                End If
                            Next c
                            If Not found Then
                                complete = False
                            End If
                        Next g
                    Case Else
                        System.Diagnostics.Trace.Assert(False)
                End Select
                If complete Then
                    total = total + 1
                End If
            Next key
            ' Counts complete rows regardless of their index, unlike Capacity, which follows the
            ' highest index given to SetChunk.
            Return total * GetBlockSize()
        End Function

        Friend Overrides ReadOnly Property Summary() As String
            Get
                ' Shows the readable size from CountAvailable, scaled by 512, beside GetSize.
                Return String.Format(StringTable.Lookup(-1732884349), AppState.FormatSize(CountAvailable() * 512), AppState.FormatSize(GetSize()))
            End Get
        End Property
    End Class
End Module
