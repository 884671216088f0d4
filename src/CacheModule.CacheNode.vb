' Models a storage node built from child disks, and a parity-striped form of it. CacheNode passes
' persistence, description, tracing, XML output, device collection and refresh on to each child in
' list order. Its SaveState and LoadState must stay in step, because the stream is read back field
' by field. ParityGroup maps a logical sector to a stripe, a cycle and a slot, where a slot
' encodes the drive as slot Mod child count and the row as slot \ child count. Reads try the data
' slots first, then rebuild by XOR over the parity slots, and CheckLayout shrinks a repeating
' stripe table to its shortest period.
Option Strict On
Option Explicit On

Imports System.Diagnostics.Trace
Imports System.Text

Partial Module CacheModule

    Partial Friend NotInheritable Class DefaultDevice
        Inherits CacheNode

        ''' <summary>
        ''' This kind is the one CountKindThree counts among a parent's children.
        ''' </summary>
        Friend Overrides ReadOnly Property Kind As NodeKind
            Get
                Return NodeKind.LogicalManyToMany
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds an ordered list of child disks and forwards most Disk operations to them in that
    ''' order. Capacity and TryReadBlock throw InvalidOperationException at this level, so only
    ''' subclasses that override them can be sized or read block by block.
    ''' </summary>
    Friend MustInherit Class CacheNode ''' representing a group of N Drives
        Inherits Disk

        ''' List of drives in this group
        Friend Children As New List(Of Disk)
        ''' Cached string derived from configuration of this component
        Protected Name As String = String.Empty

        ''' <summary>
        ''' Each subclass supplies this, as ParityGroup does with a table string.
        ''' </summary>
        Friend MustOverride Function TypeName() As String

        ''' <summary>
        ''' Writes base state, then Name, then the child count, then each child. LoadState reads
        ''' them back in exactly this order.
        ''' </summary>
        Friend Overrides Sub SaveState() ''' see AppInfo.Disk.SaveState
            MyBase.SaveState()

            LongIO.WriteString(Name)

            ' The count is written as a Long so that LoadState knows how many child records
            ' follow.
            LongIO.WriteLong(Children.Count)
            For index As Integer = 0 To Children.Count - 1
                AppInfo.WriteDisk(Children(index))
            Next
        End Sub

        ''' <summary>
        ''' Children are appended to whatever the list already holds, so loading assumes a freshly
        ''' built node with no children.
        ''' </summary>
        Friend Overrides Sub LoadState() ''' see AppInfo.Disk.LoadState
            MyBase.LoadState()

            Name = LongIO.ReadString()

            ' The count is narrowed with CInt, so a stored value above Integer.MaxValue throws an
            ' OverflowException here.
            Dim IndexCountlist As Integer = CInt(LongIO.ReadLong())

            For index As Integer = 0 To IndexCountlist - 1
                Children.Add(AppInfo.ReadDisk())
            Next
        End Sub

        ''' <summary>
        ''' Counts only the direct children that are EmptyDevice instances. Grandchildren are not
        ''' visited.
        ''' </summary>
        Friend Function CountLeaves() As Integer
            Dim count As Integer = 0
            For Each child In Me.Children
                If TypeOf (child) Is EmptyDevice Then
                    count += 1
                End If
            Next
            Return count
        End Function

        ''' <summary>
        ''' Compares each child's Kind with the wanted kind and counts the matches. The three
        ''' wrappers below differ only in the kind they pass.
        ''' </summary>
        Private Function CountChildrenOfKind(ByVal wantedKind As NodeKind) As Integer
            Dim count As Integer = 0

            For index As Integer = 0 To Children.Count - 1
                If (Children(index).Kind = wantedKind) Then count += 1
            Next
            Return count
        End Function

        Protected Function CountKindTwo() As Integer
            Return CountChildrenOfKind(NodeKind.LogicalRaid5)
        End Function

        Protected Function CountKindThree() As Integer
            Return CountChildrenOfKind(NodeKind.LogicalManyToMany)
        End Function

        Protected Function CountKindZero() As Integer
            Return CountChildrenOfKind(NodeKind.LogicalFlat)
        End Function

        ''' <summary>
        ''' Returns the first non-empty difference found among the children, in list order. The
        ''' joined descriptions of all earlier children are appended to it as context. If no child
        ''' reports a difference, the result is empty.
        ''' </summary>
        Friend Overrides Function DescribeDifference() As String
            Dim result As String = String.Empty
            ''' Get results

            For i = 0 To Children.Count - 1
                ' Each iteration overwrites result, so only a non-empty value from this child
                ' causes an early return.
                result = Children(i).DescribeDifference

                If result <> String.Empty Then
                    Dim preceding As String = String.Empty, index As Integer = 0
                    While index <= i - 1
                        ' Only children before index i are gathered, e.g. a difference in child 2
                        ' appends the descriptions of children 0 and 1.
                        preceding &= StringTable.Lookup(-1732805365) & Children(index).Describe
                        index += 1
                    End While
                    ' Trimming removes the leading separator, and it leaves an empty string when i
                    ' is 0, so no suffix is added for the first child.
                    preceding = preceding.Trim
                    If preceding <> String.Empty Then
                        result &= StringTable.Lookup(-1732789773) & preceding
                    End If
                    Return result
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Each child's description is prefixed with a separator and the result is trimmed. An
        ''' empty node therefore yields an empty string.
        ''' </summary>
        Friend Overrides Function Describe() As String
            Dim text As String = String.Empty
            For Each child In Children
                text &= StringTable.Lookup(-1732805365) & child.Describe
            Next

            Return text.Trim
        End Function

        ''' <param name="address">logical address, specified in sectors</param>
        ''' <param name="buffer">buffer</param>
        ''' <returns>error message</returns>
        Friend Overrides Function WriteBlocks(ByVal address As Long, ByVal buffer() As Byte) As String
            ' The buffer is split into 512-byte sectors, each handed to DescribeAt at its own
            ' address. The first non-empty message stops the loop. For example, 1536 bytes at
            ' address 100 are checked as sectors 100, 101 and 102.
            Dim message As String = String.Empty

            Trace.Assert(buffer.Length > 0)
            ' Requires a length that is a whole number of 512-byte sectors: masking with 511 is
            ' zero only for multiples of 512.
            Trace.Assert((buffer.Length And (512 - 1)) = 0)

            For index As Long = 0 To (buffer.Length \ 512) - 1
                ' Each sector gets a new buffer, so DescribeAt never sees data left over from a
                ' previous sector.
                Dim block = AppInfo.NewSectorBuffer()
                Array.Copy(buffer, index * 512, block.Data, 0, 512)

                message = DescribeAt(address + index, block)
                If message <> String.Empty Then Return message
            Next

            Return String.Empty
        End Function

        Friend Overrides Sub DumpTrace()
            ' The label is logged before and after the children, so nested groups show up as
            ' bracketed sections in the log.
            DebugLog.WriteFormatted(StringTable.Lookup(-1732884964), Me.Label, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            For Each child As Disk In Children
                child.DumpTrace()
            Next

            DebugLog.WriteFormatted(StringTable.Lookup(-1732884988), Me.Label, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Joins the children's labels with single spaces. The trailing space is removed by Trim.
        ''' </summary>
        Friend Overrides Function ToSummary() As String
            Dim strString As New System.Text.StringBuilder

            For Each drvDrive In Children
                strString.Append(drvDrive.Label)
                strString.Append(" "c)
            Next
            Return strString.ToString.Trim
        End Function

        Friend Sub AddChild(ByVal drv As Disk) ''' used during grouping
            Children.Add(drv)
        End Sub

        ''' <summary>
        ''' Each child adds its own segments to the shared list, so devices appear in child order.
        ''' </summary>
        Friend Overrides Sub CollectDevices(ByVal segments As List(Of OffsetSegment))
            For i = 0 To Children.Count - 1
                Children(i).CollectDevices(segments)
            Next
        End Sub

        Friend Overrides Function ToConfigText() As String
            ' Name must already have been set, by a constructor or LoadState, before the node can
            ' be written out as configuration.
            Trace.Assert(Name <> String.Empty, Label)
            ' The result is Name, a separator, then each child's configuration text with its own
            ' prefix, recursively for nested nodes.
            Dim text As String = Name & StringTable.Lookup(-1732884888)

            For Each child In Children
                text &= StringTable.Lookup(-1732884897) & child.ToConfigText
            Next

            Return text
        End Function

        ''' <summary>
        ''' Each call adds one more prefix, so calling it twice prefixes Name twice.
        ''' </summary>
        Friend Overrides Sub PrependLabel()
            Name = StringTable.Lookup(-1732819553) & Name
        End Sub

        Friend Overrides Sub WriteXml(ByVal writer As Xml.XmlWriter)
            For i = 0 To Children.Count - 1
                Children(i).WriteXml(writer)
            Next
        End Sub

        Friend Overrides ReadOnly Property Suffix As String
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Scans children in order and returns the first Failed or Degraded state met. For example,
        ''' children Good, Degraded, Failed yield Degraded, because the scan stops at the second
        ''' child.
        ''' </summary>
        Friend Overrides ReadOnly Property Health As HealthState
            Get
                For Each child In Children
                    Select Case child.Health
                        Case HealthState.Failed
                            Return HealthState.Failed
                        Case HealthState.Degraded
                            Return HealthState.Degraded
                    End Select
                Next
                Return HealthState.Good
            End Get
        End Property

        ''' <summary>
        ''' see AppInfo.Disk.ReadSectors
        ''' </summary>
        Friend Overrides Function ReadSectors(ByVal address As Long, ByVal sectors As Integer, ByRef buffer() As Byte, Optional ByVal allowCache As Boolean = True, Optional ByVal options As UInteger = 0UI) As Boolean
            ' The byte count is sectors times 512, e.g. 8 sectors request 4096 bytes from
            ' ReadBytes starting at byte offset 0.
            Dim byteCount As Integer = sectors * 512

            If buffer.Length <> byteCount Then ReDim buffer(byteCount - 1)

            ' The buffer is replaced by whatever ReadBytes returns, and the method reports True
            ' without checking that result.
            buffer = Me.ReadBytes(address, 0, byteCount, Nothing)
            Return True
        End Function

        ''' <summary>
        ''' see AppInfo.Disk.Transfer
        ''' </summary>
        Friend Overrides Function Transfer(ByVal address As Long, ByVal offset As Long, ByVal length As Long, ByRef buffer() As Byte, ByVal bufferOffset As Long, Optional ByVal allowCache As Boolean = True, Optional ByVal options As UInteger = 0UI) As Boolean
            ' Delegates to the module-level reader, passing True and 0UI instead of the caller's
            ' allowCache and options.
            Return CacheModule.ReadSectors(Me, address, offset, length, buffer, bufferOffset, True, 0UI)
        End Function

        Friend Overrides ReadOnly Property Capacity As Long
            Get
                Throw New InvalidOperationException
            End Get
        End Property

        Friend Overrides Function TryReadBlock(ByVal address As Long, ByRef block As SectorBuffer) As Boolean
            Throw New InvalidOperationException
        End Function

        Friend Overrides Sub FillListView(ByVal view As Windows.Forms.ListView, Optional ByVal level As Integer = 0)
            ' Callers must pass a non-zero level. The same level is handed unchanged to every
            ' child.
            Trace.Assert(level <> 0)

            For index As Integer = 0 To Children.Count - 1
                Children(index).FillListView(view, level)
            Next
        End Sub

        Friend Overrides Sub Refresh()
            For index As Integer = 0 To Me.Children.Count - 1
                Children(index).Refresh()
            Next
        End Sub
    End Class

    Partial Friend NotInheritable Class ParityGroup
        Inherits CacheNode

        ''' <summary>
        ''' Both are counted in sectors or rows, as Transfer uses them: ChunkSize is the sectors per
        ''' chunk, StripeCount the rows in one cycle of the layout.
        ''' </summary>
        Friend ChunkSize, StripeCount As Long

        ''' <summary>
        ''' Persisted with the node, and ExportGroup asserts that it is set.
        ''' </summary>
        Private IsSealed As Boolean = False
        ''' <summary>
        ''' Each Stripe lists the data slots and parity slots that make up one logical chunk
        ''' position. The list length is the number of chunks per cycle.
        ''' </summary>
        Friend Stripes As List(Of Stripe) = Nothing
        ''' <summary>
        ''' Scratch space for parity reads. It only grows, and it is shared by all Transfer calls on
        ''' this instance.
        ''' </summary>
        Private _parityBuffer(-1) As Byte ''' read data, cache

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The caller's list is copied, so later edits to it do not change this group.
        ''' </summary>
        Public Sub New(ByVal startSector As Long, ByVal sectorsPerDisk As Long, ByVal tracks As List(Of Stripe))
            Me.Stripes = New List(Of Stripe)(tracks)
            ' ChunkSize takes the startSector argument and StripeCount takes sectorsPerDisk; the
            ' same two values also go into Name.
            ChunkSize = startSector
            StripeCount = sectorsPerDisk
            Me.Name = StringTable.Lookup(-1732884693) & sectorsPerDisk & StringTable.Lookup(-1732811493) & startSector & StringTable.Lookup(-1732884888)
            ' Every stripe's text is followed by a separator, so Name ends with one.
            For i = 0 To Stripes.Count - 1
                Name &= Stripes(i).ToString & StringTable.Lookup(-1732884897)
            Next
        End Sub

        Friend Overrides ReadOnly Property Kind As NodeKind
            Get
                Return NodeKind.LogicalFlat
            End Get
        End Property

        ''' <summary>
        ''' Runs after CacheNode.SaveState, so the stream holds Name and the children first, then
        ''' these fields, in the order LoadState reads them.
        ''' </summary>
        Friend Overrides Sub SaveState()
            MyBase.SaveState()

            LongIO.WriteLong(ChunkSize)
            LongIO.WriteLong(StripeCount)

            LongIO.WriteBoolean(IsSealed)

            LongIO.WriteLong(Stripes.Count)
            For index As Integer = 0 To Stripes.Count - 1
                Stripes(index).Save()
            Next
        End Sub

        Friend Overrides Sub LoadState()
            MyBase.LoadState()

            ' A new list replaces any existing stripes before the stored ones are added.
            Stripes = New List(Of Stripe)
            ChunkSize = LongIO.ReadLong
            StripeCount = LongIO.ReadLong

            IsSealed = LongIO.ReadBoolean

            Dim iModuloItemCount As Integer = CInt(LongIO.ReadLong)

            For index As Integer = 0 To iModuloItemCount - 1
                Stripes.Add(Stripe.Load)
            Next
        End Sub

        Friend Function GroupCount() As Long
            Return Stripes.Count
        End Function

        ''' <summary>
        ''' Reads length bytes starting at sector address plus a byte offset, one chunk-sized round
        ''' at a time. Each round tries every data slot of the stripe, then falls back to parity. It
        ''' returns False if any round could not be read or rebuilt.
        ''' </summary>
        Friend Overrides Function Transfer(ByVal address As Long, ByVal offset As Long, ByVal length As Long, ByRef buffer() As Byte, ByVal bufferOffset As Long, Optional ByVal allowCache As Boolean = True, Optional ByVal options As UInteger = 0UI) As Boolean
            ' Folds whole sectors of the byte offset into the address, e.g. address 10 with offset
            ' 1300 becomes address 12 with offset 276.
            address += offset \ 512
            offset = offset Mod 512

            If address < 0 Then
                AppInfo.FillUnreadable(buffer, CInt(bufferOffset), CInt(length))
                Return False
            End If

            Dim stripeIndex, blocksInTrack, blockLocationInDataBlock, wsmBytesInThisRound, wspSectorInBlock As Long
            Dim slot As Long = 0

            Dim ok As Boolean = True
            While length > 0

                ' Example: with ChunkSize 128, address 600 falls in chunk 4 at sector 88 within
                ' that chunk.
                Dim blockIndex = address \ ChunkSize
                blockLocationInDataBlock = address Mod ChunkSize

                '' identify the MODULO block, remaining div by num of disks = the stripe
                Dim cycle = blockIndex \ Me.GroupCount
                ' Chunks map to stripes round-robin. With 4 stripes, chunk 4 is stripe 0 of cycle
                ' 1.
                stripeIndex = blockIndex Mod Me.GroupCount

                '' if number of bytes is larger than whats remaining in a modulo cycle

                wsmBytesInThisRound = Math.Min(((Me.ChunkSize - blockLocationInDataBlock) * 512) - offset, length)
                Trace.Assert(stripeIndex < Me.Stripes.Count, StringTable.Lookup(-1732884706) & stripeIndex & StringTable.Lookup(-1732816061) & Me.Stripes.Count)

                Dim dataRead = False
                For i = 0 To Me.Stripes(CInt(stripeIndex)).DataSlots.Count - 1

                    ' With 3 children, StripeCount 2 and cycle 1, slot 4 gives drive 1 and row 1 +
                    ' 2 = 3, so the read starts at sector 3 × 128 + 88 = 472.
                    slot = Me.Stripes(CInt(stripeIndex)).DataSlots(i)

                    ''physical drive number
                    Dim driveIndex = slot Mod Me.Children.Count

                    ''divisor: dataDrives
                    Dim row = slot \ Me.Children.Count

                    ''sectorOffsetInMapAlikeStruct
                    row += Me.StripeCount * cycle

                    ''multiplicand: data blocks per modulo stripe
                    blocksInTrack = row * Me.ChunkSize

                    wspSectorInBlock = blocksInTrack + blockLocationInDataBlock

                    ' The first slot whose child reads successfully ends the search. Promote is
                    ' given the index of that slot.
                    If Me.Children(CInt(driveIndex)).Transfer(wspSectorInBlock, offset, wsmBytesInThisRound, buffer, bufferOffset, True, 0UI) Then
                        Me.Stripes(CInt(stripeIndex)).Promote(i)
                        dataRead = True
                        Exit For
                    End If
                Next

                ' When no data slot succeeds, the round is rebuilt only if the stripe lists parity
                ' slots. Otherwise it is filled as unreadable.
                If dataRead = False AndAlso Me.Stripes(CInt(stripeIndex)).ParitySlots.Count > 0 Then

                    ''MUST REBUILD

                    Array.Clear(buffer, CInt(bufferOffset), CInt(wsmBytesInThisRound))

                    ' Grows the scratch buffer to the round size. A larger buffer left from an
                    ' earlier call is reused as is.
                    If Me._parityBuffer.Length < wsmBytesInThisRound Then ReDim _parityBuffer(CInt(wsmBytesInThisRound - 1))

                    For paritySlotIndex = 0 To Me.Stripes(CInt(stripeIndex)).ParitySlots.Count - 1

                        slot = Me.Stripes(CInt(stripeIndex)).ParitySlots(paritySlotIndex)

                        ''physical drive number
                        Dim driveIndex = slot Mod Me.Children.Count
                        ''divisor: dataDrives
                        Dim row = slot \ Me.Children.Count
                        ''sectorOffsetInMapAlikeStruct
                        row += Me.StripeCount * cycle
                        ''multiplicand: data blocks per modulo stripe
                        blocksInTrack = row * Me.ChunkSize
                        wspSectorInBlock = blocksInTrack + blockLocationInDataBlock

                        ' One failed parity read marks the whole round unreadable and stops the
                        ' rebuild. The other rounds continue.
                        If Me.Children(CInt(driveIndex)).Transfer(wspSectorInBlock, offset, wsmBytesInThisRound, Me._parityBuffer, 0, True, 0UI) = False Then
                            AppInfo.FillUnreadable(buffer, CInt(bufferOffset), CInt(wsmBytesInThisRound))
                            ok = False
                            Exit For
                        End If

                        ' Each parity read is XOR-ed byte by byte into the caller's buffer at the
                        ' current buffer offset.
                        For i As Integer = 0 To CInt(wsmBytesInThisRound - 1)
                            buffer(CInt(bufferOffset + i)) = buffer(CInt(bufferOffset + i)) Xor Me._parityBuffer(i)
                        Next
                    Next
                ElseIf dataRead = False Then
                    ' No data slot read and there is no parity to rebuild from.
                    AppInfo.FillUnreadable(buffer, CInt(bufferOffset), CInt(wsmBytesInThisRound))
                    ok = False
                End If
                length -= wsmBytesInThisRound
                If length > 0 Then
                    ' Moves to the next round by computing the absolute byte position. Rounds end
                    ' on chunk boundaries, so this position must be sector-aligned, which the
                    ' assert checks, before it is turned back into a sector address.
                    address = address * 512 + offset + wsmBytesInThisRound
                    Trace.Assert((address And (512 - 1)) = 0)
                    address \= 512
                    offset = 0
                    bufferOffset += wsmBytesInThisRound
                End If
            End While
            ' True unless a round could be neither read nor rebuilt.
            Return ok
        End Function

        ''' <summary>
        ''' tries to read data from the device, then from the parity devices
        ''' </summary>
        Friend Overrides Function TryReadBlock(ByVal address As Long, ByRef block As SectorBuffer) As Boolean
            ' The block starts as the empty buffer, so every False return leaves it there.
            block = AppInfo.EmptyBuffer

            If address < 0 Then Return False

            ' Uses the same chunk, stripe, cycle and slot arithmetic as Transfer, but for a single
            ' sector.
            Dim blockIndex = address \ Me.ChunkSize
            Dim blockOffset = address Mod Me.ChunkSize

            Dim stripeIndex = blockIndex Mod Me.GroupCount
            Dim cycle = blockIndex \ Me.GroupCount

            Trace.Assert(stripeIndex < Me.Stripes.Count, StringTable.Lookup(-1732884706) & stripeIndex & StringTable.Lookup(-1732816061) & Me.Stripes.Count)

            Dim slot As Integer
            For slot = 0 To Me.Stripes(CInt(stripeIndex)).DataSlots.Count - 1
                Dim driveIndex = Me.Stripes(CInt(stripeIndex)).DataSlots(slot) Mod Me.Children.Count
                Dim row = Me.Stripes(CInt(stripeIndex)).DataSlots(slot) \ Me.Children.Count
                row += Me.StripeCount * cycle
                Dim sector = row * Me.ChunkSize + blockOffset

                If Me.Children(CInt(driveIndex)).TryReadBlock(sector, block) Then
                    Me.Stripes(CInt(stripeIndex)).Promote(slot)
                    Return True
                End If
            Next

            ' The rebuilt sector is the XOR of every parity slot's sector. Any failed parity read
            ' returns False at once.
            If Me.Stripes(CInt(stripeIndex)).ParitySlots.Count > 0 Then

                Dim rebuilt As SectorBuffer = AppInfo.NewSectorBuffer()

                For slot = 0 To Me.Stripes(CInt(stripeIndex)).ParitySlots.Count - 1

                    Dim driveIndex = Me.Stripes(CInt(stripeIndex)).ParitySlots(slot) Mod Me.Children.Count
                    Dim row = Me.Stripes(CInt(stripeIndex)).ParitySlots(slot) \ Me.Children.Count
                    row += Me.StripeCount * cycle
                    Dim sector = row * Me.ChunkSize + blockOffset
                    Dim parityBlock As SectorBuffer = Nothing

                    If Me.Children(CInt(driveIndex)).TryReadBlock(sector, parityBlock) = False Then
                        Return False
                    Else
                        For index As Integer = 0 To 511
                            rebuilt.Data(index) = rebuilt.Data(index) Xor parityBlock.Data(index)
                        Next
                    End If
                Next

                block = rebuilt
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Renders a text grid of StripeCount rows by child-count columns. Data cells show their
        ''' stripe index plus one; parity cells that hold no data are marked -1. Any slot row at or
        ''' beyond StripeCount would fall outside the array.
        ''' </summary>
        Friend Function RenderMap() As String

            Dim driveCount As Integer = Me.Children.Count
            Dim index, column As Integer
            Dim map(CInt(StripeCount) - 1, driveCount - 1) As Integer

            For index = 0 To CInt(Me.GroupCount) - 1
                For Each slot As Long In Me.Stripes(index).DataSlots
                    '' add one to determine the modulo cycle the disk sector was allocated in
                    map(CInt(slot \ Me.Children.Count), CInt(slot Mod Me.Children.Count)) = index + 1
                Next
            Next

            For index = 0 To CInt(Me.GroupCount) - 1
                For Each slot As Long In Me.Stripes(index).ParitySlots
                    ' Parity marks only fill empty cells, so a cell already claimed by data keeps
                    ' its stripe number.
                    If map(CInt(slot \ Me.Children.Count), CInt(slot Mod Me.Children.Count)) = 0 Then
                        'an unallocated parity sector
                        map(CInt(slot \ Me.Children.Count), CInt(slot Mod Me.Children.Count)) = -1
                    End If
                Next
            Next

            For index = 0 To CInt(StripeCount) - 1
                Dim unallocatedCount As Integer = 0
                For column = 0 To driveCount - 1
                    If map(index, column) = -1 Then unallocatedCount += 1
                Next

                ' A row keeps a -1 mark only if it holds exactly one unallocated parity cell. Rows
                ' with two or more are reset to 0.
                If unallocatedCount > 1 Then
                    For column = 0 To driveCount - 1
                        If map(index, column) = -1 Then map(index, column) = 0
                    Next
                End If
            Next

            ' The column width follows the largest value, plus 2 for spacing. For example, a
            ' largest value of 12 gives 2 + 2 = 4 characters.
            Dim width As Integer = 1
            For Each value As Integer In map
                If value > 9 Then width = 2
                If value > 99 Then width = 3
                If value > 999 Then width = 4
            Next
            width += 2

            Dim strOutput As String = String.Empty
            For index = 0 To CInt(StripeCount) - 1
                Dim strSector As String = String.Empty
                For column = 0 To driveCount - 1
                    Dim strTmp As String = String.Empty
                    If map(index, column) = -1 Then
                        strTmp = StringTable.Lookup(-1732884677)
                    ElseIf map(index, column) = -2 Then
                        strTmp = StringTable.Lookup(-1732884716)
                    ElseIf map(index, column) = 0 Then
                        strTmp = StringTable.Lookup(-1732797613)
                    Else
                        strTmp = CStr(map(index, column))
                    End If
                    Trace.Assert(strTmp <> String.Empty)

                    ' Each cell is left-padded to the common width so that the columns line up.
                    While strTmp.Length < width
                        strTmp = StringTable.Lookup(-1732836497) & strTmp
                    End While

                    strSector &= strTmp
                Next
                strOutput &= StringTable.Lookup(-1732817141) & strSector
            Next

            Return strOutput
        End Function

        ''' <summary>
        ''' Uses the smallest child times the child count, scaled by the share of slots the stripes
        ''' use. For example, 3 children of at least 1000 sectors, StripeCount 2 and 4 stripes give
        ''' 3000 × 4 \ 6 = 2000. At least one child is required, since Children(0) is read first.
        ''' </summary>
        Friend Overrides ReadOnly Property Capacity() As Long
            Get
                Dim smallest As Long = Me.Children(0).Capacity

                For Each child In Me.Children
                    Dim childSectors = child.Capacity
                    smallest = Math.Min(smallest, childSectors)
                Next

                Dim totalSectors As Long = smallest * Me.Children.Count

                Dim slotsPerCycle As Long = Me.Children.Count * Me.StripeCount
                Dim usedSlots As Long = Me.GroupCount

                Return totalSectors * usedSlots \ slotsPerCycle
            End Get
        End Property


        Friend Overrides Function TypeName() As String
            Return StringTable.Lookup(-1732884724)
        End Function

        ''' <summary>
        ''' serialization
        ''' </summary>
        Friend Overrides Sub WriteXml(ByVal writer As Xml.XmlWriter)
            writer.WriteStartElement(StringTable.Lookup(-1732884616))

            writer.WriteStartAttribute(StringTable.Lookup(-1732884629))
            writer.WriteValue(Me.ChunkSize)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.Lookup(-1732884645))
            writer.WriteValue(Me.StripeCount)
            writer.WriteEndAttribute()

            ''save the tracks
            Dim tracks As New System.Text.StringBuilder(1000)
            For i = 0 To Stripes.Count - 1
                If i <> 0 Then
                    tracks.Append(":"c)
                End If
                tracks.AppendFormat(StringTable.Lookup(-1732884659), Stripes(i))
            Next
            writer.WriteStartAttribute(StringTable.Lookup(-1732884546))
            writer.WriteValue(tracks.ToString)
            writer.WriteEndAttribute()

            ' The child elements are written inside this element, after its attributes and before
            ' the map comment.
            MyBase.WriteXml(writer)

            ' The comment combines a separator, the chunk size converted to bytes (ChunkSize ×
            ' 512), and the text map.
            Dim display As String = String.Format(StringTable.Lookup(-1732884562), StringTable.Lookup(-1732817141), AppState.FormatSize(Me.ChunkSize * 512), Me.RenderMap)

            writer.WriteComment(display)
            writer.WriteEndElement()

        End Sub

        ''' <summary>
        ''' Reports whether any stripe lists the slot as data or parity.
        ''' </summary>
        Friend Function ContainsBlock(ByVal slot As Long) As Boolean
            For Each entry As Stripe In Stripes
                If entry.DataSlots.Contains(slot) Then
                    Return True
                End If
                If entry.ParitySlots.Contains(slot) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Encodes the position the same way Transfer decodes it. For example, row 2 on drive 1
        ''' with 3 children is slot 7.
        ''' </summary>
        Friend Function ContainsBlock(ByVal row As Long, ByVal drive As Long) As Boolean
            Return ContainsBlock(row * Children.Count + drive)
        End Function

        Friend Function ExportGroup() As NamedReadPlan
            Trace.Assert(Me.IsSealed = True)

            ' The plan receives the chunk size and every child in order. The stripe table is not
            ' passed on.
            Dim plan As New NamedReadPlan(ChunkSize, StringTable.Lookup(-1732884602))

            For index As Integer = 0 To Me.Children.Count - 1
                plan.AddChild(Children(index))
            Next

            Return plan
        End Function

        ''' <summary>
        ''' Returns the index of every stripe with a slot in the given row. Each stripe is listed
        ''' once, because the inner loop stops after the first match.
        ''' </summary>
        Private Function FindStripesContaining(ByVal row As Long) As List(Of Long)
            Dim found As New List(Of Long)
            For index As Long = 0 To Stripes.Count - 1
                Dim tmp As New List(Of Long)
                tmp.AddRange(Stripes(CInt(index)).DataSlots)
                tmp.AddRange(Stripes(CInt(index)).ParitySlots)
                For Each slot In tmp
                    Dim offs = slot \ Children.Count
                    If offs = row Then
                        If Not found.Contains(index) Then
                            found.Add(index)
                            Exit For
                        End If
                    End If
                Next
            Next

            Return found
        End Function

        ''' <summary>
        ''' Tests whether the layout repeats every candidate rows. StripeCount must divide evenly by
        ''' the candidate. The stripes touching the first candidate rows, sorted, must be exactly
        ''' 0..n-1, so any stripe found in two rows fails the check. If it succeeds, the table is
        ''' cut to those stripes and StripeCount to the candidate.
        ''' </summary>
        Private Function TryCompact(ByVal candidate As Long) As Boolean
            If Me.StripeCount Mod candidate <> 0 Then Return False

            Dim stripeIndex, firstStripe As Long
            Dim cycles As New List(Of Long)

            For index As Integer = 0 To CInt(candidate - 1)
                cycles.AddRange(Me.FindStripesContaining(index))
            Next
            cycles.Sort()

            For mod_iteration = 0 To cycles.Count - 1
                If cycles(mod_iteration) <> mod_iteration Then Return False
            Next

            Dim cycleLength = cycles.Count

            ' Each later cycle must equal the first cycle shifted by candidate × child count
            ' slots. For example, with candidate 2 and 3 children, slot 7 in cycle 1 must match
            ' slot 1.
            Dim rowShift = candidate * Me.Children.Count
            For cycle As Long = 1 To Me.StripeCount \ candidate - 1
                firstStripe = cycle * cycleLength
                Dim reStartTrack = cycle * rowShift
                For stripeIndex = firstStripe To firstStripe + cycleLength - 1
                    If Me.Stripes(CInt(stripeIndex)).DataSlots.Count <> Me.Stripes(CInt(stripeIndex - firstStripe)).DataSlots.Count Then Return False
                    If Me.Stripes(CInt(stripeIndex)).ParitySlots.Count <> Me.Stripes(CInt(stripeIndex - firstStripe)).ParitySlots.Count Then Return False

                    For p = 0 To Me.Stripes(CInt(stripeIndex)).DataSlots.Count - 1
                        ' Comparing slot by slot by position assumes both lists are sorted, which
                        ' CheckLayout does before calling this.
                        If Me.Stripes(CInt(stripeIndex)).DataSlots(p) - reStartTrack <> Me.Stripes(CInt(stripeIndex - firstStripe)).DataSlots(p) Then
                            Return False
                        End If
                    Next

                    For p = 0 To Me.Stripes(CInt(stripeIndex)).ParitySlots.Count - 1
                        If Me.Stripes(CInt(stripeIndex)).ParitySlots(p) - reStartTrack <> Me.Stripes(CInt(stripeIndex - firstStripe)).ParitySlots(p) Then
                            Return False
                        End If
                    Next
                Next
            Next

            ' Only the first cycle's stripes remain, so Transfer's cycle arithmetic reproduces the
            ' removed ones.
            While Me.Stripes.Count > cycleLength
                Me.Stripes.RemoveAt(Me.Stripes.Count - 1)
            End While
            Me.StripeCount = candidate
            Return True
        End Function

        Friend Sub CheckLayout()
            DebugLog.WriteFormatted(StringTable.Lookup(-1732884500), Me.StripeCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            For Each entry In Me.Stripes
                ' Sorting is required so that TryCompact can compare slots by position.
                entry.ParitySlots.Sort()
                entry.DataSlots.Sort()
            Next

            ' Candidates are tried from 1 upward and the first success returns, so the shortest
            ' repeating period is kept. For StripeCount 8, candidates 1 through 5 are tried.
            For index As Integer = 1 To CInt(Me.StripeCount \ 2 + 1)
                If Me.TryCompact(index) Then
                    DebugLog.WriteFormatted(StringTable.Lookup(-1732884533), Me.StripeCount, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                    Return
                End If
            Next

            DebugLog.WriteLine(StringTable.Lookup(-1732885456))
        End Sub
    End Class

End Module
