Imports System.Xml

Partial Friend Module CacheModule

    ''' <summary>How ParityVolume places data after the parity member.</summary>
    Friend Enum ReadMode
        ''' <summary>
        ''' ParseNode picks Sync only when the mode attribute equals one specific text; a missing or
        ''' different attribute leaves Async.
        ''' </summary>
        Async
        Sync
    End Enum

    ''' <summary>Where SpanStore puts the second copy of a block.</summary>
    Friend Enum PlacementMode
        ''' <summary>
        ''' ParseNode picks Promise only when the mode attribute matches one specific text;
        ''' otherwise it keeps Near.
        ''' </summary>
        Near
        Promise
    End Enum

    ''' <summary>State of a pool (LayoutStore.ComputeStatus).</summary>
    Friend Enum ChunkState
        ''' <summary>
        ''' Each value has two names, so converting a value back to text gives one of its two
        ''' aliases, and which one is not guaranteed.
        ''' </summary>
        CurrentOK = 0
        Strong_Shard = 0
        CurrentWarning = 1
        Weak_Array = 1
        CurrentError = 2
        Invalid_Array = 2
    End Enum

    ''' <summary>Name of a pool layout, the same text LayoutStore.WriteXml writes for it.</summary>
    Friend Function DescribeKind(ByVal kind As AppInfo.NodeKind2) As String
        ' Each named layout has its own text, and every other kind shares the Else text. ParseNode
        ' relies on this, matching a stored layout attribute against DescribeKind of each
        ' NodeKind2 value.
        Select Case kind
            Case AppInfo.NodeKind2.RAID0_x
                Return StringTable.GetString(-1732884164)
            Case AppInfo.NodeKind2.RAID1_x
                Return StringTable.GetString(-1732836403)
            Case AppInfo.NodeKind2.Raid3_e
                Return StringTable.GetString(-1732884175)
            Case AppInfo.NodeKind2.RAID5_x
                Return StringTable.GetString(-1732886053)
            Case Else
                Return StringTable.GetString(-1732884188)
        End Select
    End Function

    ''' <summary>
    ''' A pool chunk map entry packs the member index (low 16 bits) and the slab number on that
    ''' member (the bits above).
    ''' </summary>
    Friend NotInheritable Class BlockLocator
        Private Sub New()
        End Sub

        Friend Shared Sub Split(ByVal value As Integer, ByRef member As Integer, ByRef slab As Long)
            ' The low 16 bits give the member index; for example, &H00030002 gives member 2 and
            ' slab 3.
            member = value And &HFFFF
            ' This is an arithmetic shift on Integer, so a value with the top bit set gives a
            ' negative slab; for example, -1 gives member 65535 and slab -1.
            slab = value >> 16
        End Sub

    End Class

    ''' <summary>
    ''' RAID0: chunks of ChunkSize sectors dealt round-robin across the children.
    ''' </summary>
    Friend NotInheritable Class NamedReadPlan
        Inherits CacheNode
        ''' <summary>
        ''' Chunk length in sectors, the unit of positions; FillListView multiplies it by 512 to
        ''' show bytes. The constructor clamps it to at least 1, so Capacity and Locate never divide
        ''' by zero for values that come in that way.
        ''' </summary>
        Private _chunk As Long = 1

        Public Sub New()
        End Sub

        Public Sub New(ByVal chunk As Long, ByVal title As String)
            ' A zero or negative chunk, including the 0 that AttrLong returns for a missing
            ' attribute, becomes 1.
            If chunk <= 0 Then chunk = 1
            _chunk = chunk
            Me.Caption = title
            Name = StringTable.Lookup(-1732823347) & _chunk.ToString()
        End Sub

        Friend Overrides ReadOnly Property Capacity As Long
            Get
                ' With no children this returns 0 instead of letting Long.MaxValue through, and it
                ' makes Locate reject every position.
                If Children.Count = 0 Then Return 0
                Dim smallest As Long = Long.MaxValue
                For Each child As AppInfo.Disk In Children
                    smallest = Math.Min(smallest, child.Capacity)
                Next
                ' Only whole chunks of the smallest child are striped. For example, children of
                ' 1000 and 1050 sectors with chunk 64 give 15 * 64 * 2 = 1920, and each child's
                ' tail beyond 960 stays unused.
                Return (smallest \ _chunk) * _chunk * Children.Count
            End Get
        End Property

        Private Function Locate(ByVal position As Long, ByRef child As Integer, ByRef childOffset As Long) As Boolean
            ' Checking against Capacity also guarantees Children.Count > 0 before the Mod and
            ' division below.
            If position < 0 OrElse position >= Capacity Then Return False
            Dim chunkIndex As Long = position \ _chunk
            child = CInt(chunkIndex Mod Children.Count)
            ' Chunks go round-robin across the children. For example, with chunk 64, three
            ' children and position 200: chunk index 3 gives child 0 at offset (3 \ 3) * 64 + 8 =
            ' 72.
            childOffset = (chunkIndex \ Children.Count) * _chunk + position Mod _chunk
            Return True
        End Function

        Friend Overrides Function TryReadBlock(ByVal position As Long, ByRef block As AppInfo.SectorBuffer) As Boolean
            ' The block is reset before any early return, so a caller gets a defined value even
            ' when the read fails.
            block = AppInfo.EmptyBuffer
            Dim child As Integer, childOffset As Long
            If Not Locate(position, child, childOffset) Then Return False
            Return Children(child).TryReadBlock(childOffset, block)
        End Function

        Friend Overrides Function DescribeAt(ByVal position As Long, ByVal block As AppInfo.SectorBuffer) As String
            ' A note stored for this position on this node takes precedence over anything the
            ' child would say.
            If GetNote(position) <> String.Empty Then Return GetNote(position)
            Dim child As Integer, childOffset As Long
            ' A position outside the volume gets a fixed text instead of being passed to a child.
            If Not Locate(position, child, childOffset) Then Return StringTable.Lookup(-1732885182)
            Return Children(child).DescribeAt(childOffset, block)
        End Function

        Friend Overrides ReadOnly Property Kind As AppInfo.NodeKind
            Get
                ' Every child holds a share of each stripe, so one missing child loses the volume.
                If CountKindThree() > 0 Then Return AppInfo.NodeKind.Missing
                ' This is checked only after missing children, so a missing child outranks this
                ' state, and Bad applies only when no child is in a worse state.
                If CountKindTwo() > 0 Then Return AppInfo.NodeKind.RepairByRead
                If CountKindZero() > 0 Then Return AppInfo.NodeKind.Bad
                Return AppInfo.NodeKind.Excellent
            End Get
        End Property

        Friend Overrides Sub SaveState()
            ' The base state comes first and the chunk after it; LoadState must read them in the
            ' same order because LongIO is one sequential stream.
            MyBase.SaveState()
            LongIO.WriteLong(_chunk)
        End Sub

        Friend Overrides Sub LoadState()
            MyBase.LoadState()
            ' The value read here is taken as is, without the clamp the constructor applies.
            _chunk = LongIO.ReadLong()
        End Sub

        Friend Overrides Function TypeName() As String
            ' This is the same text as the XML element name, which is how ParseNode recognises
            ' this layout and rebuilds it.
            Return StringTable.Lookup(-1732823347)
        End Function

        Friend Overrides ReadOnly Property Label As String
            Get
                ' When the base class has no label, the type name is shown instead.
                If MyBase.Label <> String.Empty Then Return MyBase.Label
                Return TypeName()
            End Get
        End Property

        Friend Overrides Sub WriteXml(ByVal writer As XmlWriter)
            writer.WriteStartElement(StringTable.Lookup(-1732823347))
            ' The attribute has to be written before MyBase.WriteXml, because XmlWriter accepts
            ' attributes only before an element's content. ParseNode reads it back as the chunk.
            writer.WriteStartAttribute(StringTable.Lookup(-1732884629))
            writer.WriteValue(_chunk)
            writer.WriteEndAttribute()
            MyBase.WriteXml(writer)
            writer.WriteEndElement()
        End Sub

        Friend Overrides Sub FillListView(ByVal lv As ListView, Optional ByVal depth As Integer = 0)
            ' A nested node shows a single row. The top node shows its property rows, and in both
            ' cases its children are listed one level deeper.
            If depth <> 0 Then
                AddRow(lv, StringTable.Lookup(-1732823347), Label, depth)
            Else
                AddRow(lv, StringTable.Lookup(-1732885530), Label, depth)
                AddRow(lv, StringTable.Lookup(-1732810944), Summary, depth)
                AddRow(lv, StringTable.Lookup(-1732884828), CStr(Capacity), depth)
                AddRow(lv, StringTable.Lookup(-1732884852), CStr(StatusValue()), depth)
                AddRow(lv, StringTable.Lookup(-1732885030), AppState.FormatSize(_chunk * 512), depth)
                AddRow(lv, StringTable.Lookup(-1732884745), String.Empty, depth)
            End If
            MyBase.FillListView(lv, depth + 1)
        End Sub
    End Class

    ''' <summary>
    ''' Linear: the children laid end to end.
    ''' </summary>
    Friend Class CompositeNode
        Inherits CacheNode

        Public Sub New()
            ' Name is set here, so the titled constructor gets it through Me.New.
            Name = StringTable.Lookup(-1732823279)
        End Sub

        Public Sub New(ByVal title As String)
            Me.New()
            Me.Caption = title
        End Sub

        Friend Overrides ReadOnly Property Capacity As Long
            Get
                ' The children's capacities are summed, so a volume with no children has capacity
                ' 0.
                Dim total As Long = 0
                For Each child As AppInfo.Disk In Children
                    total += child.Capacity
                Next
                Return total
            End Get
        End Property

        Private Function Locate(ByVal position As Long, ByRef child As Integer, ByRef childOffset As Long) As Boolean
            If position < 0 Then Return False
            ' The children are walked in order, and each skipped child's capacity is subtracted.
            ' For example, with children of 100 and 50 sectors, position 130 lands in child 1 at
            ' offset 30. A position at or past the total returns False.
            For child = 0 To Children.Count - 1
                If position < Children(child).Capacity Then
                    childOffset = position
                    Return True
                End If
                position -= Children(child).Capacity
            Next
            Return False
        End Function

        Friend Overrides Function TryReadBlock(ByVal position As Long, ByRef block As AppInfo.SectorBuffer) As Boolean
            block = AppInfo.EmptyBuffer
            Dim child As Integer, childOffset As Long
            If Not Locate(position, child, childOffset) Then Return False
            Return Children(child).TryReadBlock(childOffset, block)
        End Function

        Friend Overrides Function DescribeAt(ByVal position As Long, ByVal block As AppInfo.SectorBuffer) As String
            If GetNote(position) <> String.Empty Then Return GetNote(position)
            Dim child As Integer, childOffset As Long
            If Not Locate(position, child, childOffset) Then Return StringTable.Lookup(-1732885182)
            Return Children(child).DescribeAt(childOffset, block)
        End Function

        Friend Overrides ReadOnly Property Kind As AppInfo.NodeKind
            Get
                ' The volume counts as missing only when it has no children or when every child is
                ' missing.
                If Children.Count = 0 OrElse CountKindThree() = Children.Count Then Return AppInfo.NodeKind.Missing
                ' Unlike the striped layout, a partial loss drops only to RepairByRead, because
                ' data on the remaining children can still be reached.
                If CountKindThree() > 0 OrElse CountKindTwo() > 0 Then Return AppInfo.NodeKind.RepairByRead
                If CountKindZero() > 0 Then Return AppInfo.NodeKind.Bad
                Return AppInfo.NodeKind.Excellent
            End Get
        End Property

        Friend Overrides Function TypeName() As String
            Return StringTable.Lookup(-1732823279)
        End Function

        Friend Overrides ReadOnly Property Label As String
            Get
                If MyBase.Label <> String.Empty Then Return MyBase.Label
                Return TypeName()
            End Get
        End Property

        Friend Overrides Sub WriteXml(ByVal writer As XmlWriter)
            ' Only the element name and the children are written; the layout has no attributes.
            writer.WriteStartElement(StringTable.Lookup(-1732823279))
            MyBase.WriteXml(writer)
            writer.WriteEndElement()
        End Sub

        Friend Overrides Sub FillListView(ByVal lv As ListView, Optional ByVal depth As Integer = 0)
            If depth <> 0 Then
                AddRow(lv, StringTable.Lookup(-1732823279), Label, depth)
            Else
                AddRow(lv, StringTable.Lookup(-1732885530), Label, depth)
                AddRow(lv, StringTable.Lookup(-1732810944), Summary, depth)
                AddRow(lv, StringTable.Lookup(-1732884828), CStr(Capacity), depth)
                AddRow(lv, StringTable.Lookup(-1732884852), CStr(StatusValue()), depth)
                ' The rows are the same as NamedReadPlan's, minus the chunk size row.
                AddRow(lv, StringTable.Lookup(-1732884745), String.Empty, depth)
            End If
            MyBase.FillListView(lv, depth + 1)
        End Sub
    End Class

    Partial Friend NotInheritable Class ParityGroup
        ''' <summary>
        ''' One chunk of a cycle: read from any data slot, or rebuilt as the XOR of the parity
        ''' slots. A slot is row * children + drive within the cycle.
        ''' </summary>
        Friend NotInheritable Class Stripe
            ''' <summary>
            ''' The order of the data slots is the order they are tried in, which Promote
            ''' rearranges.
            ''' </summary>
            Friend DataSlots As New List(Of Long)
            ''' <summary>
            ''' The XOR of these slots rebuilds the chunk when no data slot can be read.
            ''' </summary>
            Friend ParitySlots As New List(Of Long)

            ''' <summary>Moves a data slot that read well to the front, so it is tried first.</summary>
            Friend Sub Promote(ByVal index As Integer)
                ' Out-of-range indexes, and index 0 (already first), leave the list unchanged. For
                ' example, [5,9,2] with Promote(2) becomes [2,5,9].
                If index <= 0 OrElse index >= DataSlots.Count Then Return
                Dim slot As Long = DataSlots(index)
                DataSlots.RemoveAt(index)
                DataSlots.Insert(0, slot)
            End Sub

            Friend Sub Save()
                ' The layout is a count followed by the values, data first and then parity; Load
                ' reads it back in exactly this order.
                LongIO.WriteLong(DataSlots.Count)
                For Each slot As Long In DataSlots
                    LongIO.WriteLong(slot)
                Next
                LongIO.WriteLong(ParitySlots.Count)
                For Each slot As Long In ParitySlots
                    LongIO.WriteLong(slot)
                Next
            End Sub

            Friend Shared Function Load() As Stripe
                Dim result As New Stripe
                ' A VB For evaluates its bound once, so the count is read before the loop body
                ' reads that many values. A count of 0 reads nothing more.
                For i As Long = 1 To LongIO.ReadLong()
                    result.DataSlots.Add(LongIO.ReadLong())
                Next
                For i As Long = 1 To LongIO.ReadLong()
                    result.ParitySlots.Add(LongIO.ReadLong())
                Next
                Return result
            End Function

            ''' <summary>Data slots, then "/", then parity slots, each list joined by ",".</summary>
            Public Overrides Function ToString() As String
                ' For example, data [3,7] and parity [1] give "3,7/1", and two empty lists give
                ' "/".
                Return String.Join(",", DataSlots) & "/" & String.Join(",", ParitySlots)
            End Function

            ''' <summary>Reads back ToString's text; Nothing when it is not in that form.</summary>
            Friend Shared Function Parse(ByVal text As String) As Stripe
                Dim halves() As String = text.Split("/"c)
                ' Text with no "/" or with more than one "/" is rejected as a whole.
                If halves.Length <> 2 Then Return Nothing
                Dim result As New Stripe
                Dim value As Long
                ' Empty entries are dropped, so "/" parses to an empty stripe and "3,,7/1" is
                ' accepted. Any part that is not a number rejects the whole text.
                For Each part As String In halves(0).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    If Not Long.TryParse(part, value) Then Return Nothing
                    result.DataSlots.Add(value)
                Next
                For Each part As String In halves(1).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    If Not Long.TryParse(part, value) Then Return Nothing
                    result.ParitySlots.Add(value)
                Next
                Return result
            End Function
        End Class
    End Class

    Private Function Attr(ByVal node As XmlNode, ByVal id As Integer) As String
        ' Callers pass element nodes; a missing attribute yields an empty string, not Nothing.
        Dim attribute As XmlAttribute = node.Attributes(StringTable.Lookup(id))
        If attribute Is Nothing Then Return String.Empty
        Return attribute.Value
    End Function

    Private Function AttrLong(ByVal node As XmlNode, ByVal id As Integer) As Long
        Dim value As Long
        ' TryParse leaves 0 on failure, so a missing or non-numeric attribute reads as 0.
        Long.TryParse(Attr(node, id), value)
        Return value
    End Function

    ''' <summary>
    ''' The disk a segment element names: the source with the same config text, else the same
    ''' device id; a placeholder for a missing member when none is open.
    ''' </summary>
    Private Function FindDisk(ByVal configText As String, ByVal deviceId As String) As AppInfo.Disk
        ' A match on config text anywhere in either list wins over a device id match. An empty
        ' criterion never matches, and Items is searched before PendingItems.
        For Each disk As AppInfo.Disk In ScanState.Items.Concat(ScanState.PendingItems)
            If configText <> String.Empty AndAlso disk.ToConfigText() = configText Then Return disk
        Next
        For Each disk As AppInfo.Disk In ScanState.Items.Concat(ScanState.PendingItems)
            If deviceId <> String.Empty AndAlso disk.DeviceId() = deviceId Then Return disk
        Next
        Return AppInfo.MissingDisk
    End Function

    ''' <summary>
    ''' Builds the layout one WriteXml element describes, children included; Nothing for any
    ''' other node.
    ''' </summary>
    Friend Function ParseNode(ByVal node As XmlNode) As AppInfo.Disk
        ' Text, whitespace and comment nodes yield Nothing, so the recursive child loop below
        ' skips them.
        If node.NodeType <> XmlNodeType.Element Then Return Nothing
        Dim result As CacheNode = Nothing
        Dim name As String = node.Name

        If name = StringTable.Lookup(-1732812122) Then
            ' The segment is a leaf: it returns directly, and any child elements under it are not
            ' parsed.
            Return New OffsetSegment(AttrLong(node, -1732883738), AttrLong(node, -1732812157), _
                                     FindDisk(Attr(node, -1732812059), Attr(node, -1732812048)))
        ElseIf name = StringTable.Lookup(-1732823255) Then
            Dim mode As ReadMode = ReadMode.Async
            If Attr(node, -1732885738) = StringTable.Lookup(-1732886032) Then mode = ReadMode.Sync
            result = New ParityVolume(AttrLong(node, -1732884629), AttrLong(node, -1732886053), AttrLong(node, -1732886068), _
                                      mode, AttrLong(node, -1732882881), AttrLong(node, -1732882893))
        ElseIf name = StringTable.Lookup(-1732823292) Then
            result = New PageVolume(AttrLong(node, -1732884629), AttrLong(node, -1732885979), AttrLong(node, -1732885998), AttrLong(node, -1732886014))
        ElseIf name = StringTable.Lookup(-1732836403) Then
            result = New FallbackGroup(String.Empty)
        ElseIf name = StringTable.Lookup(-1732885767) Then
            Dim mode As PlacementMode = PlacementMode.Near
            If Attr(node, -1732885738) = StringTable.Lookup(-1732885634) Then mode = PlacementMode.Promise
            result = New SpanStore(AttrLong(node, -1732884629), mode, AttrLong(node, -1732885584))
        ElseIf name = StringTable.Lookup(-1732884616) Then
            Dim stripes As New List(Of ParityGroup.Stripe)
            ' The attribute holds Stripe.ToString texts joined by ":". Entries that fail Parse are
            ' dropped silently, and a missing attribute yields an empty list.
            For Each text As String In Attr(node, -1732884546).Split(":"c)
                Dim entry As ParityGroup.Stripe = ParityGroup.Stripe.Parse(text)
                If entry IsNot Nothing Then stripes.Add(entry)
            Next
            result = New ParityGroup(AttrLong(node, -1732884629), AttrLong(node, -1732884645), stripes)
        ElseIf name = StringTable.Lookup(-1732884258) Then
            Dim layout As AppInfo.NodeKind2 = AppInfo.NodeKind2.RAID0_x
            ' Every match overwrites layout, so when several kinds map to the same text, such as
            ' the Else text, the last one in enum order wins. No match keeps RAID0_x.
            For Each kind As AppInfo.NodeKind2 In [Enum].GetValues(GetType(AppInfo.NodeKind2))
                If Attr(node, -1732837209) = DescribeKind(kind) Then layout = kind
            Next
            ' The value is read as Long and narrowed with CInt, which raises OverflowException
            ' beyond the Integer range.
            Dim store As New LayoutStore(CInt(AttrLong(node, -1732884278)), layout)
            For Each zone As XmlNode In node.ChildNodes
                If zone.NodeType <> XmlNodeType.Element OrElse zone.Name <> StringTable.Lookup(-1732884213) Then Continue For
                Dim key As Long, count As Integer, value As Integer
                ' A zone whose key does not parse is skipped entirely. An unparsable count stays 0
                ' and still applies.
                If Not Long.TryParse(Attr(zone, -1732884223), key) Then Continue For
                Integer.TryParse(Attr(zone, -1732884107), count)
                ' StringSplitOptions.None keeps empty fields, so each value stays at its slot
                ' index. A value that does not parse skips only its own slot, and slots past
                ' GetChunkCount are ignored.
                Dim values() As String = Attr(zone, -1732884122).Split(New String() {StringTable.Lookup(-1732884205)}, StringSplitOptions.None)
                For slot As Integer = 0 To Math.Min(values.Length, store.GetChunkCount()) - 1
                    If Integer.TryParse(values(slot), value) Then store.SetChunk(key, slot, value, count)
                Next
            Next
            result = store
        ElseIf name = StringTable.Lookup(-1732823347) Then
            result = New NamedReadPlan(AttrLong(node, -1732884629), String.Empty)
        ElseIf name = StringTable.Lookup(-1732823279) Then
            result = New CompositeNode()
        ElseIf name = StringTable.Lookup(-1732885240) Then
            ' The default device returns directly, with no children parsed.
            Return New DefaultDevice()
        Else
            Return Nothing
        End If

        ' Every branch that does not set result has already returned, so result is never Nothing
        ' here. Child elements are parsed recursively, and unrecognised ones are skipped.
        For Each child As XmlNode In node.ChildNodes
            Dim disk As AppInfo.Disk = ParseNode(child)
            If disk IsNot Nothing Then result.AddChild(disk)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The stream that SaveState writes to and LoadState reads from: longs, strings and booleans
    ''' in order. Begin a save or a load with BeginWrite or BeginRead.
    ''' </summary>
    Friend NotInheritable Class LongIO
        ''' <summary>
        ''' The reader and writer are shared state: only one save or load can run at a time, and
        ''' BeginWrite or BeginRead must come before any other call.
        ''' </summary>
        Private Shared _writer As IO.BinaryWriter
        Private Shared _reader As IO.BinaryReader

        Private Sub New()
        End Sub

        Friend Shared Sub BeginWrite(ByVal stream As IO.Stream)
            ' leaveOpen is True, so the writer never closes the caller's stream.
            _writer = New IO.BinaryWriter(stream, System.Text.Encoding.UTF8, True)
        End Sub

        Friend Shared Sub BeginRead(ByVal stream As IO.Stream)
            _reader = New IO.BinaryReader(stream, System.Text.Encoding.UTF8, True)
        End Sub

        Friend Shared Sub WriteLong(ByVal value As Long)
            _writer.Write(value)
            ' Every value is flushed immediately, so the stream holds everything written so far.
            _writer.Flush()
        End Sub

        Friend Shared Function ReadLong() As Long
            Return _reader.ReadInt64()
        End Function

        Friend Shared Sub WriteString(ByVal value As String)
            ' Nothing is written as an empty string, so it reads back as empty rather than
            ' Nothing. BinaryWriter length-prefixes the text, which ReadString expects.
            _writer.Write(If(value, String.Empty))
            _writer.Flush()
        End Sub

        Friend Shared Function ReadString() As String
            Return _reader.ReadString()
        End Function

        Friend Shared Sub WriteBoolean(ByVal value As Boolean)
            ' A boolean is stored as an 8-byte long, and any nonzero value reads back as True.
            WriteLong(If(value, 1L, 0L))
        End Sub

        Friend Shared Function ReadBoolean() As Boolean
            Return ReadLong() <> 0
        End Function

        ''' <summary>Writes a sector-label map: count, then each key and text.</summary>
        Friend Shared Sub WriteLabels(ByVal labels As MergedDictionary(Of Long, String))
            ' The entries are copied into a list first, so the count written matches the entries
            ' that follow.
            Dim entries As New List(Of KeyValuePair(Of Long, String))(labels)
            WriteLong(entries.Count)
            For Each entry As KeyValuePair(Of Long, String) In entries
                WriteLong(entry.Key)
                WriteString(entry.Value)
            Next
        End Sub

        Friend Shared Function ReadLabels() As MergedDictionary(Of Long, String)
            Dim result As New MergedDictionary(Of Long, String)
            ' The bound is read once, then that many key and text pairs follow, with the key read
            ' before its text as WriteLabels wrote them.
            For i As Long = 1 To ReadLong()
                Dim key As Long = ReadLong()
                result.Add(key, ReadString())
            Next
            Return result
        End Function
    End Class

    ''' <summary>Status messages of the scans and the start page's removal notes.</summary>
    Friend NotInheritable Class ListViewHelper
        Private Sub New()
        End Sub

        Friend Shared Sub ShowStatus(ByVal format As String, Optional ByVal arg0 As Object = Nothing, Optional ByVal arg1 As Object = Nothing, Optional ByVal arg2 As Object = Nothing, Optional ByVal arg3 As Object = Nothing, Optional ByVal arg4 As Object = Nothing, Optional ByVal arg5 As Object = Nothing, Optional ByVal arg6 As Object = Nothing, Optional ByVal arg7 As Object = Nothing, Optional ByVal arg8 As Object = Nothing)
            ' Up to nine arguments go to the debug log, padded with three Nothing values; no
            ' control on screen is updated.
            DebugLog.WriteFormatted(format, arg0, arg1, arg2, arg3, arg4, arg5, arg6, arg7, arg8, Nothing, Nothing, Nothing)
        End Sub

        ''' <summary>A notice for something found but not supported.</summary>
        Friend Shared Sub ShowNotice(ByVal text As String)
            DebugLog.WriteLine(text)
        End Sub

        ''' <summary>Notes why an entry leaves the list (the caller removes it).</summary>
        Friend Shared Sub MarkRemoved(ByVal item As ListViewItem, ByVal view As ListView, ByVal reason As String, ByVal log As Boolean)
            ' Only the log is written, and only when log is True; the list itself is left to the
            ' caller.
            If log Then DebugLog.WriteLine(item.Text & " " & reason)
        End Sub

        Friend Shared Sub ResizeColumns(ByVal view As ListView)
            ' A view with no columns is left as it is.
            If view.Columns.Count > 0 Then view.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)
        End Sub
    End Class
End Module
