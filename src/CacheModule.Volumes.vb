' Builds a tree of cache nodes that combine child nodes into virtual devices, and each read walks
' down through TryReadBlock calls. A striped volume spreads fixed-size chunks over groups of
' interchangeable children. A fallback group serves a read from whichever child succeeds. An
' offset segment exposes a window of one disk, and the XOR groups combine equal-offset sectors
' from several members. Each node remembers which child last served a read and tries that one
' first. State is saved and reloaded through LongIO, always base class first and then each node's
' own fields in a fixed order, and XML output writes a node's attributes before handing the
' element body to the base class.
Partial Module CacheModule
  Partial Friend NotInheritable Class SpanStore
    Inherits CacheNode

    ''' <summary>
    ''' Writes one element with the block size, the placement mode as text and the byte count as
    ''' attributes, then the base content, then closes it. The base call has to follow the
    ''' attributes because an XmlWriter accepts attributes only before an element's content.
    ''' </summary>
    Friend Overrides Sub WriteXml(ByVal other As System.Xml.XmlWriter)
      other.WriteStartElement(StringTable.Lookup(-1732885767))

      other.WriteStartAttribute(StringTable.Lookup(-1732884629))
      other.WriteValue(_blockSize)
      other.WriteEndAttribute()

      other.WriteStartAttribute(StringTable.Lookup(-1732885738))
      Select Case _mode
        Case PlacementMode.Near : other.WriteValue(StringTable.Lookup(-1732885749))
        Case PlacementMode.Promise : other.WriteValue(StringTable.Lookup(-1732885634))
        ' A mode other than the two handled trips the assertion, and the attribute is closed with
        ' no value written.
        Case Else : Trace.Assert(False, StringTable.Lookup(-1732885648))
      End Select
      other.WriteEndAttribute()

      other.WriteStartAttribute(StringTable.Lookup(-1732885584))
      other.WriteValue(_byteCount)
      other.WriteEndAttribute()

      MyBase.WriteXml(other)
      other.WriteEndElement()
    End Sub

    ''' <summary>
    ''' A label already set on the base takes priority. Otherwise one is built from the child count,
    ''' the block size in bytes (8 blocks pass 4096 to FormatSize), the mode name and GetSkew's
    ''' result.
    ''' </summary>
    Friend Overrides ReadOnly Property Label() As String
      Get
        If MyBase.Label <> String.Empty Then
          Return MyBase.Label
        End If
        Return String.Format(StringTable.Lookup(-1732885600), Children.Count, _
                             AppState.FormatSize(_blockSize * 512), _mode.ToString(), GetSkew())
      End Get
    End Property

    ''' <summary>
    ''' At depth zero this writes the full detail rows, ending with a row with an empty value. When
    ''' nested it writes one summary row. In both cases the base then lists the content one level
    ''' deeper.
    ''' </summary>
    Friend Overrides Sub FillListView(ByVal lstError As System.Windows.Forms.ListView, _
                                      Optional ByVal depth As Integer = 0)
      If depth <> 0 Then

        AddRow(lstError, StringTable.Lookup(-1732885767), Label, depth)

      Else
        AddRow(lstError, StringTable.Lookup(-1732885530), Label, depth)

        AddRow(lstError, StringTable.Lookup(-1732810944), Summary, depth)
        AddRow(lstError, StringTable.Lookup(-1732884828), CStr(Capacity), depth)
        AddRow(lstError, StringTable.Lookup(-1732884852), CStr(StatusValue()), depth)
        AddRow(lstError, StringTable.Lookup(-1732885030), AppState.FormatSize(GetBlockSize() * 512), depth)

        AddRow(lstError, StringTable.Lookup(-1732884745), String.Empty, depth)
      End If

      MyBase.FillListView(lstError, depth + 1)
    End Sub
  End Class

  ''' <summary>
  ''' Treats its children as consecutive groups of StripeWidth nodes; any node in a group can serve
  ''' that group's reads, and reads rotate across the groups in chunks of BlockCount blocks.
  ''' </summary>
  Friend NotInheritable Class PageVolume
    Inherits CacheNode
    ''' <summary>
    ''' Defaults of 1 keep the divisions in Capacity and the offset mapping away from zero when a
    ''' node is made with the parameterless constructor and not yet loaded.
    ''' </summary>
    Private _blockCount As Long = 1
    Private _stripeWidth As Long = 1
    Private _redundancy As Long = 1
    Private _firstIndex As Long = 0
    ''' <summary>
    ''' Maps a group index to the position, inside that group, of the child that last served a read,
    ''' so the next read there starts with that child.
    ''' </summary>
    Private _cursors As New Dictionary(Of Integer, Integer)()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A non-positive block count becomes 1. The asserts require raidDiskCount 1 and raid5Disk 0,
    ''' and the name joins the stored block count, stripe width, redundancy and first index in that
    ''' order.
    ''' </summary>
    Public Sub New(ByVal blockSizePhysicalPerLogical As Long, _
                   ByVal raid5DiskCount As Long, ByVal raidDiskCount As Long, _
                   ByVal raid5Disk As Long)
      If blockSizePhysicalPerLogical <= 0 Then blockSizePhysicalPerLogical = 1
      Trace.Assert(raidDiskCount = 1)
      Trace.Assert(raid5Disk = 0)
      _redundancy = raidDiskCount
      _firstIndex = raid5Disk
      _stripeWidth = raid5DiskCount
      _blockCount = blockSizePhysicalPerLogical
      Name = String.Concat(StringTable.Lookup(-1732823292), _
                           Me.BlockCount().ToString(), StringTable.Lookup(-1732884897), _
                           Me.StripeWidth(), StringTable.Lookup(-1732884897), _
                           Me.Redundancy(), StringTable.Lookup(-1732884897), Me.FirstIndex())
    End Sub

    ''' <summary>
    ''' The four longs follow the base state in a fixed order that LoadState reads back, so the two
    ''' methods must change together.
    ''' </summary>
    Friend Overrides Sub SaveState()
      MyBase.SaveState()

      LongIO.WriteLong(_blockCount)
      LongIO.WriteLong(_stripeWidth)
      LongIO.WriteLong(_redundancy)
      LongIO.WriteLong(_firstIndex)
    End Sub

    Friend Overrides Sub LoadState()
      MyBase.LoadState()

      _blockCount = LongIO.ReadLong()
      _stripeWidth = LongIO.ReadLong()
      _redundancy = LongIO.ReadLong()
      _firstIndex = LongIO.ReadLong()
    End Sub

    Friend Overrides ReadOnly Property Kind() As AppInfo.NodeKind
      Get
        ' The node is Missing as soon as one group has every child Missing, because that group's
        ' chunks have no readable copy. With StripeWidth 2 and four children, the groups are
        ' children 0–1 and 2–3, and Missing 2 and 3 alone are enough.
        Trace.Assert(Children.Count Mod StripeWidth() = 0)
        Dim goodStripCount As Integer = CInt(Children.Count() \ StripeWidth())
        For iStrip As Integer = 0 To goodStripCount - 1
          Dim needBad As Boolean = False
          For iDisk As Integer = 0 To StripeWidth() - 1
            ' needBad turns True when any child in the group is not Missing; a group that leaves
            ' it False ends the check.
            If Children(CInt(iStrip * StripeWidth() + iDisk)).Kind <> AppInfo.NodeKind.Missing Then
              needBad = True
            End If
          Next
          If Not needBad Then Return AppInfo.NodeKind.Missing
        Next
        ' With every group readable, a non-zero CountKindTwo gives RepairByRead, otherwise a
        ' non-zero CountKindZero gives Bad, else Excellent.
        If CountKindTwo() > 0 Then Return AppInfo.NodeKind.RepairByRead
        If CountKindZero() > 0 Then Return AppInfo.NodeKind.Bad
        Return AppInfo.NodeKind.Excellent
      End Get
    End Property

    ''' <summary>
    ''' Builds one line per group, and each inner step repeats the current id StripeWidth times.
    ''' Because i keeps counting across lines, 4 children with StripeWidth 2 give a first line of
    ''' ids 1,1,2,2 and a second of 3,3,4,4.
    ''' </summary>
    Friend Overrides Function DescribeLayout() As String
      Dim sReturn As String = String.Empty

      'Id numbers start from 1.
      Dim i As Integer = 1
      For iStrip As Integer = 0 To Children.Count \ StripeWidth() - 1
        Dim sStrip As String = String.Empty
        For iPhysicalInStrip As Integer = 0 To Children.Count \ StripeWidth() - 1
          For iLogical As Integer = 0 To StripeWidth() - 1
            sStrip &= CStr(i) & StringTable.Lookup(-1732811493)
          Next

          i += 1
        Next
        sReturn &= sStrip.Trim() & StringTable.Lookup(-1732817141)
      Next
      Return sReturn.Trim()
    End Function

    Friend Function BlockCount() As Long
      Return _blockCount
    End Function

    Friend Function StripeWidth() As Long
      Return _stripeWidth
    End Function

    Friend Function Redundancy() As Long
      Return _redundancy
    End Function

    Friend Function FirstIndex() As Long
      Return _firstIndex
    End Function

    ''' <summary>
    ''' Uses the same offset mapping as TryReadBlock. It describes the block at every child of the
    ''' chosen group instead of reading from one.
    ''' </summary>
    Friend Overrides Function DescribeAt(ByVal offset As Long, _
                                         ByVal bypass As AppInfo.SectorBuffer) As String
      Dim sReturn As String = String.Empty
      'If read from offset, which RAID set it will read, what will be the raid5 offset, and so on.
      Dim diskLoop As Integer

      ' Returning here keeps diskCount from being zero in the divisions below.
      If Children.Count = 0 Then Return StringTable.Lookup(-1732885048)

      ' A note stored for this offset replaces the computed description.
      If Me.GetNote(offset) <> String.Empty Then Return Me.GetNote(offset)

      Trace.Assert(Children.Count Mod StripeWidth() = 0)
      Dim diskCount As Long = Children.Count \ StripeWidth()
      ' With BlockCount 4 and six children of StripeWidth 2 (three groups), offset 13 is chunk 3,
      ' which goes to group 0 at child offset 1*4 + 13 mod 4 = 5.
      Dim iReadFrom As Long = offset \ BlockCount()

      Dim iDiskInSet As Long = iReadFrom Mod diskCount
      Dim singleDiskOffset As Long = iDiskInSet * StripeWidth()

      Dim iReadFromDiskOffset As Long = iReadFrom \ diskCount
      Dim iDataOffset As Long = iReadFromDiskOffset * BlockCount() + offset Mod BlockCount()

      For diskLoop = 0 To CInt(StripeWidth() - 1)
        sReturn &= StringTable.Lookup(-1732817141) & Children(CInt(singleDiskOffset + diskLoop)).DescribeAt(iDataOffset, bypass)
      Next
      Return sReturn.Trim()
    End Function

    ''' <summary>
    ''' Tries the group's remembered child first, then each other child of the group in order. The
    ''' first success becomes the new cursor; if all fail the cursor stays put.
    ''' </summary>
    Friend Overrides Function TryReadBlock(ByVal offset As Long, _
                                           ByRef bypass As AppInfo.SectorBuffer) As Boolean
      Dim diskLoop As Integer
      ' bypass holds the empty buffer on every early False return.
      bypass = AppInfo.EmptyBuffer
      ' An empty child list returns before diskCount can be zero.
      If Children.Count = 0 Then Return False
      Trace.Assert(Children.Count Mod StripeWidth() = 0)
      Dim diskCount As Long = Children.Count \ StripeWidth()
      If offset < 0 Then Return False
      If offset >= Me.Capacity Then Return False
      ' With BlockCount 8 and two groups, offsets 0–7 go to group 0, 8–15 to group 1, and 16–23
      ' back to group 0 at child offsets 8–15. So offset 21 reads child offset 13 in group 0.
      Dim readSet As Long = offset \ BlockCount()
      Dim readFromDiskOffset As Long = readSet \ diskCount
      Dim dataOffset As Long = readFromDiskOffset * BlockCount() + offset Mod BlockCount()
      Dim readDisk As Long = readSet Mod diskCount
      Dim singleDiskOffset As Long = readDisk * StripeWidth()

      ' A group read for the first time starts at its first child.
      If Not _cursors.ContainsKey(CInt(readDisk)) Then
        _cursors(CInt(readDisk)) = 0
      End If
      If Children(CInt(singleDiskOffset + _cursors(CInt(readDisk)))).TryReadBlock(dataOffset, bypass) Then Return True

      For diskLoop = 0 To CInt(StripeWidth() - 1)
        ' The remembered child already failed above, so it is skipped here.
        If _cursors(CInt(readDisk)) <> diskLoop Then
          If Children(CInt(singleDiskOffset + diskLoop)).TryReadBlock(dataOffset, bypass) Then
            _cursors(CInt(readDisk)) = diskLoop
            Return True
          End If
        End If
      Next
      Return False
    End Function

    ''' <summary>
    ''' Ignores zero capacities (a zero only survives if every child has one) and keeps the smallest
    ''' of the rest. It then multiplies by the child count and divides by StripeWidth and
    ''' Redundancy, so four children of 1000 with StripeWidth 2 and Redundancy 1 give 2000.
    ''' </summary>
    Friend Overrides ReadOnly Property Capacity() As Long
      Get
        Dim iReturn As Long = 0
        For iLoop As Integer = 0 To Children.Count - 1
          If iReturn = 0 Then
            iReturn = Children(iLoop).Capacity
            Continue For
          End If
          If Children(iLoop).Capacity > 0 Then

            iReturn = Math.Min(iReturn, Children(iLoop).Capacity)
          End If
        Next
        Return (iReturn * Children.Count) \ StripeWidth() \ Redundancy()
      End Get
    End Property

    ''' <summary>
    ''' Writes the block count, stripe width, redundancy and first index as attributes before the
    ''' base content.
    ''' </summary>
    Friend Overrides Sub WriteXml(ByVal other As System.Xml.XmlWriter)
      other.WriteStartElement(StringTable.Lookup(-1732823292))

      other.WriteStartAttribute(StringTable.Lookup(-1732884629))
      other.WriteValue(_blockCount)
      other.WriteEndAttribute()

      other.WriteStartAttribute(StringTable.Lookup(-1732885979))
      other.WriteValue(StripeWidth())
      other.WriteEndAttribute()

      other.WriteStartAttribute(StringTable.Lookup(-1732885998))
      other.WriteValue(Redundancy())
      other.WriteEndAttribute()

      other.WriteStartAttribute(StringTable.Lookup(-1732886014))
      other.WriteValue(FirstIndex())
      other.WriteEndAttribute()

      MyBase.WriteXml(other)
      other.WriteEndElement()
    End Sub

    Friend Overrides Function TypeName() As String
      Return String.Format(StringTable.Lookup(-1732885902), Children.Count, _blockCount, StripeWidth(), Redundancy(), FirstIndex())
    End Function

    ''' <summary>
    ''' The computed label shows the child count and the block size in bytes, _blockCount times 512.
    ''' </summary>
    Friend Overrides ReadOnly Property Label() As String
      Get
        If MyBase.Label <> String.Empty Then
          Return MyBase.Label
        End If
        Return String.Format(StringTable.Lookup(-1732885833), Children.Count, AppState.FormatSize(_blockCount * 512))
      End Get
    End Property

    ''' <summary>
    ''' Same row layout as SpanStore's, with the block size taken from BlockCount.
    ''' </summary>
    Friend Overrides Sub FillListView(ByVal lstError As System.Windows.Forms.ListView, _
                                      Optional ByVal depth As Integer = 0)
      If depth <> 0 Then

        AddRow(lstError, StringTable.Lookup(-1732823292), Label, depth)

      Else
        AddRow(lstError, StringTable.Lookup(-1732885875), Label, depth)

        AddRow(lstError, StringTable.Lookup(-1732810944), Summary, depth)
        AddRow(lstError, StringTable.Lookup(-1732884828), CStr(Capacity), depth)
        AddRow(lstError, StringTable.Lookup(-1732884852), CStr(StatusValue()), depth)
        AddRow(lstError, StringTable.Lookup(-1732885030), AppState.FormatSize(BlockCount() * 512), depth)

        AddRow(lstError, StringTable.Lookup(-1732884745), String.Empty, depth)
      End If

      MyBase.FillListView(lstError, depth + 1)
    End Sub
  End Class

  ''' <summary>
  ''' Treats children as alternative sources for the same offsets. A read goes to the first child
  ''' that succeeds, and capacity is the largest child's.
  ''' </summary>
  Friend NotInheritable Class FallbackGroup
    Inherits CacheNode
    ''' <summary>
    ''' Index of the child that last served a read; it is tried first next time.
    ''' </summary>
    Private _cursor As Integer = 0

    ''' <summary>
    ''' An empty title falls back to a fixed caption.
    ''' </summary>
    Public Sub New(Optional ByVal title As String = "")
      Name = StringTable.Lookup(-1732885301)

      Me.Caption = title
      If Me.Caption = String.Empty Then Me.Caption = StringTable.Lookup(-1732885190)
    End Sub

    Friend Overrides Sub WriteXml(ByVal other As System.Xml.XmlWriter)
      other.WriteStartElement(StringTable.Lookup(-1732836403))

      MyBase.WriteXml(other)
      other.WriteEndElement()
    End Sub

    Friend Overrides ReadOnly Property Kind() As AppInfo.NodeKind
      Get
        ' With no children both counts are zero, so an empty group reports Missing. Some
        ' kind-three children leave the rest to serve reads, hence RepairByRead.
        If CountKindThree() = Children.Count Then Return AppInfo.NodeKind.Missing
        If CountKindThree() > 0 Then Return AppInfo.NodeKind.RepairByRead
        If CountKindTwo() > 0 Then Return AppInfo.NodeKind.RepairByRead
        If CountKindZero() > 0 Then Return AppInfo.NodeKind.Bad
        Return AppInfo.NodeKind.Excellent
      End Get
    End Property


    ''' <summary>
    ''' An empty group yields 0, which makes TryReadBlock reject every offset.
    ''' </summary>
    Friend Overrides ReadOnly Property Capacity() As Long
      Get
        Dim iReturn As Long = 0
        For iLoop As Integer = 0 To Children.Count - 1
          iReturn = Math.Max(iReturn, Children(iLoop).Capacity)
        Next
        Return iReturn
      End Get
    End Property

    ''' <summary>
    ''' Describes the same offset in every child, because each child holds the same range.
    ''' </summary>
    Friend Overrides Function DescribeAt(ByVal offset As Long, _
                                         ByVal bypass As AppInfo.SectorBuffer) As String
      If Me.GetNote(offset) <> String.Empty Then Return Me.GetNote(offset)
      Dim sReturn As String = String.Empty
      For partitionIndex As Integer = 0 To Children.Count - 1
        sReturn &= Children(partitionIndex).DescribeAt(offset, bypass) & StringTable.Lookup(-1732817141)
      Next
      sReturn = sReturn.Trim()

      Return sReturn
    End Function

    Friend Overrides Function TryReadBlock(ByVal offset As Long, _
                                           ByRef bypass As AppInfo.SectorBuffer) As Boolean
      bypass = AppInfo.EmptyBuffer
      If offset < 0 Then Return False
      If offset >= Me.Capacity Then Return False
      If Children.Count = 0 Then Return False
      ' The bounds test guards against a cursor left past the end when the child list has shrunk.
      If _cursor < Children.Count AndAlso _
         Children(_cursor).TryReadBlock(offset, bypass) Then Return True

      For li As Integer = 0 To Children.Count - 1
        If li <> _cursor Then
          If Children(li).TryReadBlock(offset, bypass) Then
            _cursor = li
            Return True
          End If
        End If
      Next
      Return False
    End Function

    Friend Overrides Function TypeName() As String
      Return StringTable.Lookup(-1732837058)
    End Function

    ''' <summary>
    ''' Same rows as the other nodes, without a block-size row.
    ''' </summary>
    Friend Overrides Sub FillListView(ByVal lstError As System.Windows.Forms.ListView, _
                                      Optional ByVal depth As Integer = 0)
      If depth <> 0 Then

        AddRow(lstError, StringTable.Lookup(-1732823359), Label, depth)

      Else
        AddRow(lstError, StringTable.Lookup(-1732885212), Label, depth)

        AddRow(lstError, StringTable.Lookup(-1732810944), Summary, depth)
        AddRow(lstError, StringTable.Lookup(-1732884828), CStr(Capacity), depth)
        AddRow(lstError, StringTable.Lookup(-1732884852), CStr(StatusValue()), depth)

        AddRow(lstError, StringTable.Lookup(-1732884745), String.Empty, depth)
      End If

      MyBase.FillListView(lstError, depth + 1)
    End Sub
  End Class

  ''' <summary>
  ''' Exposes a window of _length blocks that starts at _startOffset on its single child disk.
  ''' Offsets are shifted by _startOffset on the way down, and segments sort by start offset.
  ''' </summary>
  Friend NotInheritable Class OffsetSegment
    Inherits CacheNode
    Implements IComparable(Of OffsetSegment)
    Private _startOffset As Long
    Private _length As Long

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The default caption shows the length in bytes (length times 512), the start offset and the
    ''' disk's label.
    ''' </summary>
    Public Sub New(ByVal offset As Long, ByVal length As Long, ByVal srcSourceBlock As AppInfo.Disk, Optional ByVal title As String = "")
      _startOffset = offset
      _length = length
      Children.Add(srcSourceBlock)
      Me.Caption = title
      If Me.Caption = String.Empty Then Me.Caption = String.Format(StringTable.Lookup(-1732883789), AppState.FormatSize(length * 512), offset, Children(0).Label)
    End Sub

    Friend Overrides Sub SaveState()
      MyBase.SaveState()

      LongIO.WriteLong(_startOffset)
      LongIO.WriteLong(_length)
    End Sub

    Friend Overrides Sub LoadState()
      MyBase.LoadState()

      _startOffset = LongIO.ReadLong()
      _length = LongIO.ReadLong()
    End Sub

    ''' <summary>
    ''' Returns fixed text for a Nothing child, a stored note if one exists, and otherwise the
    ''' disk's description at the shifted offset.
    ''' </summary>
    Friend Overrides Function DescribeAt(ByVal offset As Long, ByVal bypass As AppInfo.SectorBuffer) As String
      If Children(0) Is Nothing Then Return StringTable.Lookup(-1732883813)
      If Me.GetNote(offset) <> String.Empty Then Return Me.GetNote(offset)
      Return Children(0).DescribeAt(_startOffset + offset, bypass)
    End Function

    Friend Overrides Sub DumpTrace()
      Children(0).DumpTrace()
    End Sub
    Friend Overrides Function ToSummary() As String
      Return Children(0).Label
    End Function

    Friend Overrides ReadOnly Property Capacity() As Long
      Get
        Return _length
      End Get
    End Property

    ''' <summary>
    ''' For a segment starting at 2048 with length 100, offset 10 reads disk offset 2058, and offset
    ''' 100 is rejected here.
    ''' </summary>
    Friend Overrides Function TryReadBlock(ByVal offset As Long, ByRef bypass As AppInfo.SectorBuffer) As Boolean
      bypass = AppInfo.EmptyBuffer
      If offset < 0 Then Return False
      If offset >= Me.Capacity Then Return False
      If Children(0) Is Nothing Then Return False
      Return Children(0).TryReadBlock(offset + _startOffset, bypass)
    End Function

    Friend Function StartOffset() As Long
      Return _startOffset
    End Function

    ''' <summary>
    ''' Without a disk the text carries only start and length. A disk with empty config text makes
    ''' this segment's text empty too, and otherwise the disk's text is followed by start and
    ''' length.
    ''' </summary>
    Friend Overrides Function ToConfigText() As String
      If Children(0) Is Nothing Then Return StringTable.Lookup(-1732883719) & _startOffset.ToString() & StringTable.Lookup(-1732812626) & _length.ToString()

      If Children(0).ToConfigText() = String.Empty Then Return String.Empty
      Return Children(0).ToConfigText() & StringTable.Lookup(-1732812626) & _startOffset.ToString() & StringTable.Lookup(-1732812626) & _length.ToString()
    End Function

    ''' <summary>
    ''' Adds itself without descending, so segments are the units gathered by device collection.
    ''' </summary>
    Friend Overrides Sub CollectDevices(ByVal segments As List(Of OffsetSegment))
      segments.Add(Me)
    End Sub

    ''' <summary>
    ''' Describes the disk by its suffix, id and config text, plus start and length. No base content
    ''' is written inside this element.
    ''' </summary>
    Friend Overrides Sub WriteXml(ByVal other As System.Xml.XmlWriter)
      other.WriteStartElement(StringTable.Lookup(-1732812122))
      other.WriteStartAttribute(StringTable.Lookup(-1732812131))
      other.WriteValue(Children(0).Suffix())
      other.WriteEndAttribute()

      other.WriteStartAttribute(StringTable.Lookup(-1732883738))
      other.WriteValue(_startOffset)
      other.WriteEndAttribute()

      other.WriteStartAttribute(StringTable.Lookup(-1732812157))
      other.WriteValue(_length)
      other.WriteEndAttribute()

      other.WriteStartAttribute(StringTable.Lookup(-1732812048))
      other.WriteValue(Children(0).DeviceId())
      other.WriteEndAttribute()

      other.WriteStartAttribute(StringTable.Lookup(-1732812059))
      other.WriteValue(Children(0).ToConfigText())
      other.WriteEndAttribute()

      other.WriteEndElement()
    End Sub

    Friend Overrides Function TypeName() As String
      Return StringTable.Lookup(-1732823336)
    End Function

    ''' <summary>
    ''' A Nothing disk reports Missing here and Bad health below; otherwise both come straight from
    ''' the disk.
    ''' </summary>
    Friend Overrides ReadOnly Property Kind() As AppInfo.NodeKind
      Get
        If Children(0) Is Nothing Then Return AppInfo.NodeKind.Missing
        Return Children(0).Kind
      End Get
    End Property
    Friend Overrides ReadOnly Property Health() As AppInfo.HealthState
      Get
        If Children(0) Is Nothing Then Return AppInfo.HealthState.Bad
        Return Children(0).Health
      End Get
    End Property

    ''' <summary>
    ''' A nested segment shows one row combining its summary and start offset.
    ''' </summary>
    Friend Overrides Sub FillListView(ByVal lstError As System.Windows.Forms.ListView, _
                                      Optional ByVal depth As Integer = 0)
      If depth <> 0 Then
        AddRow(lstError, String.Format(StringTable.Lookup(-1732883749), Summary, Me.StartOffset()), _
                                                                                  String.Empty, depth)
      Else
        AddRow(lstError, StringTable.Lookup(-1732883664), Label, depth)

        AddRow(lstError, StringTable.Lookup(-1732810944), Summary, depth)
        AddRow(lstError, StringTable.Lookup(-1732883685), CStr(Me.StartOffset()), depth)
        AddRow(lstError, StringTable.Lookup(-1732884828), CStr(Capacity), depth)
        AddRow(lstError, StringTable.Lookup(-1732884852), CStr(StatusValue()), depth)
        AddRow(lstError, StringTable.Lookup(-1732787909), String.Empty, depth)
      End If

      MyBase.FillListView(lstError, depth + 1)

    End Sub


    ''' <summary>
    ''' Any rejected offset, missing disk or failed disk transfer overwrites the requested sectors
    ''' of dataBuffer with the unreadable fill before returning False.
    ''' </summary>
    Friend Overrides Function Transfer(ByVal offset As Long, ByVal beginSector As Long, ByVal numberOfSector As Long, ByRef dataBuffer() As Byte, ByVal startIndexInDataBuffer As Long, Optional ByVal showProgress As Boolean = True, Optional ByVal deadline As UInt32 = 0) As Boolean
      If offset < 0 OrElse offset >= Me.Capacity OrElse Children(0) Is Nothing Then
        AppInfo.FillUnreadable(dataBuffer, CInt(startIndexInDataBuffer), CInt(numberOfSector))
        Return False
      End If
      If Children(0).Transfer(offset + _startOffset, beginSector, numberOfSector, dataBuffer, _
                              startIndexInDataBuffer) Then
        Return True
      End If
      AppInfo.FillUnreadable(dataBuffer, CInt(startIndexInDataBuffer), CInt(numberOfSector))
      Return False
    End Function
    ''' <summary>
    ''' Orders by start offset alone, so two segments that start at the same offset compare as 0.
    ''' </summary>
    Public Function CompareTo(ByVal other As OffsetSegment) As Integer Implements System.IComparable(Of OffsetSegment).CompareTo
      Return Me.StartOffset().CompareTo(other.StartOffset())
    End Function

    ''' <summary>
    ''' Two segments are equal when they cover the same start and length of the same disk (the
    ''' same object, or one with the same config text).
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim other As OffsetSegment = TryCast(obj, OffsetSegment)
      If other Is Nothing OrElse other._startOffset <> _startOffset OrElse other._length <> _length Then Return False
      If Children(0) Is other.Children(0) Then Return True
      If Children(0) Is Nothing OrElse other.Children(0) Is Nothing Then Return False
      ' Empty config text never counts as a match, so two distinct disks that both lack config
      ' text stay unequal.
      Return Children(0).ToConfigText() <> String.Empty AndAlso Children(0).ToConfigText() = other.Children(0).ToConfigText()
    End Function

    ''' <summary>
    ''' Uses only the start and length, which equal segments always share, so it agrees with Equals.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return _startOffset.GetHashCode() Xor _length.GetHashCode()
    End Function

  End Class

  ''' <summary>
  ''' Base for nodes with six size and placement settings, which it saves and restores in a fixed
  ''' order, and a Kind rule that tolerates one kind-three child.
  ''' </summary>
  Friend MustInherit Class SizedNode
    Inherits CacheNode
    Protected _size As Long = 1
    Protected _stride As Long = 1
    Protected _copies As Long = 1
    Protected _offset As Long = 0
    Protected _extent As Long = 0
    Protected _loadMode As ReadMode = ReadMode.Async

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The read mode is stored as a long and cast back to ReadMode in LoadState.
    ''' </summary>
    Friend Overrides Sub SaveState()
      MyBase.SaveState()

      LongIO.WriteLong(_size)
      LongIO.WriteLong(_stride)
      LongIO.WriteLong(_copies)
      LongIO.WriteLong(_offset)
      LongIO.WriteLong(_extent)
      LongIO.WriteLong(CInt(_loadMode))
    End Sub

    Friend Overrides Sub LoadState()
      MyBase.LoadState()

      _size = LongIO.ReadLong()
      _stride = LongIO.ReadLong()
      _copies = LongIO.ReadLong()
      _offset = LongIO.ReadLong()
      _extent = LongIO.ReadLong()
      _loadMode = CType(LongIO.ReadLong(), ReadMode)
    End Sub

    Friend Overrides ReadOnly Property Kind() As AppInfo.NodeKind
      Get
        ' More than one kind-three child makes the node Missing, and exactly one only needs
        ' repair.
        If CountKindThree() > 1 Then Return AppInfo.NodeKind.Missing
        If CountKindThree() > 0 Then Return AppInfo.NodeKind.RepairByRead
        If CountKindTwo() > 0 Then Return AppInfo.NodeKind.RepairByRead
        If CountKindZero() > 0 Then Return AppInfo.NodeKind.Bad
        Return AppInfo.NodeKind.Excellent
      End Get
    End Property

    Friend Function Size() As Long
      Return _size
    End Function

    Friend Function Offset() As Long
      Return _offset
    End Function

    Friend Function Stride() As Long
      Return _stride
    End Function

    Friend Function Copies() As Long
      Return _copies
    End Function
    Friend Function Extent() As Long
      Return _extent
    End Function

    Friend Function LoadMode() As ReadMode
      Return _loadMode
    End Function

  End Class
  ''' <summary>
  ''' Reads the same shifted offset from every child and XORs the 512 bytes of all of them into one
  ''' result. Bytes 0x0F and 0xF0 give 0xFF.
  ''' </summary>
  Friend NotInheritable Class XorGroup
    Inherits CacheNode
    Friend _baseOffset As Long
    Public Sub New()
    End Sub
    Friend Overrides ReadOnly Property Kind() As AppInfo.NodeKind
      Get
        Trace.Assert(False)
      End Get
    End Property

    Friend Overrides Function TypeName() As String
      Trace.Assert(False)
    End Function
    Friend Overrides Function DescribeAt(ByVal offset As Long, ByVal bypass As AppInfo.SectorBuffer) As String
      Trace.Assert(False)
    End Function
    Friend Overrides Function TryReadBlock(ByVal offset As Long, ByRef srcBypass As AppInfo.SectorBuffer) As Boolean
      Dim iLoop As Integer

      ' Offsets arrive relative to the parent and are made relative to _baseOffset before reaching
      ' the children.
      offset -= _baseOffset
      ' One buffer per child, each preset to the empty buffer before the reads fill them.
      Dim srcBypasses(Children.Count - 1) As AppInfo.SectorBuffer
      For iLoop = LBound(srcBypasses) To UBound(srcBypasses)
        srcBypasses(iLoop) = AppInfo.EmptyBuffer
      Next

      For li As Integer = 0 To Me.Children.Count - 1
        ' Any single failed child read fails the whole block, because the XOR needs every member.
        If Me.Children(li).TryReadBlock(offset, srcBypasses(li)) = False Then Return False
      Next

      srcBypass = AppInfo.NewSectorBuffer()
      For partitionIndex As Integer = 0 To Children.Count - 1
        For xorIndex As Integer = 0 To 512 - 1
          srcBypass.Data(xorIndex) = srcBypass.Data(xorIndex) Xor srcBypasses(partitionIndex).Data(xorIndex)
        Next
      Next
      Return True
    End Function
    ''' <summary>
    ''' _baseOffset follows the base state, and LoadState reads it back in the same position.
    ''' </summary>
    Friend Overrides Sub SaveState()
      MyBase.SaveState()
      LongIO.WriteLong(_baseOffset)
    End Sub
    Friend Overrides Sub LoadState()
      MyBase.LoadState()
      _baseOffset = LongIO.ReadLong()
    End Sub
  End Class

  ''' <summary>
  ''' Holds members that may be Nothing and combines their sectors by XOR, leaving out one member
  ''' whose index depends on which _step-sized stripe the offset falls in.
  ''' </summary>
  Friend NotInheritable Class RingGroup
    Inherits CacheNode
    Friend _origin As Long
    Friend _step As Long
    Friend _members() As AppInfo.Disk
    Public Sub New()
    End Sub
    Friend Overrides ReadOnly Property Kind() As AppInfo.NodeKind
      Get
      End Get
    End Property
    Friend Overrides Function TypeName() As String
    End Function
    Friend Overrides Function DescribeAt(ByVal offset As Long, ByVal bypass As AppInfo.SectorBuffer) As String
    End Function
    Friend Overrides Function TryReadBlock(ByVal offset As Long, ByRef srcBypass As AppInfo.SectorBuffer) As Boolean
      Dim mi, iBase, li, biMax As Integer

      offset -= _origin

      Dim srcBypasses(_members.Length - 1) As AppInfo.SectorBuffer
      For mi = LBound(srcBypasses) To UBound(srcBypasses)
        srcBypasses(mi) = AppInfo.EmptyBuffer
      Next

      For mi = 0 To _members.Length - 1
        If (_members(mi) Is Nothing) Then
          Continue For
        End If
        ' Nothing members are skipped, but any present member that fails fails the read.
        If (_members(mi).TryReadBlock(offset, srcBypasses(mi)) = False) Then Return False
      Next
      srcBypass = AppInfo.NewSectorBuffer()
      biMax = _members.Length()
      ' Adding biMax keeps the dividend non-negative for the first two stripes. With 4 members and
      ' _step 16, offset 40 is stripe 2, so (2-2+4) mod 4 = 0, and the next line makes member 1
      ' the one left out. Offset 0 gives member 3.
      iBase = CInt((offset \ _step - 2 + biMax) Mod biMax)
      iBase = (iBase + 1) Mod biMax

      For mi = 0 To _members.Length - 1

        If (_members(mi) Is Nothing) Then
          Continue For
        End If

        ' Every present member except iBase is XORed into the result.
        If (mi <> iBase) Then
          For li = 0 To 512 - 1
            srcBypass.Data(li) = srcBypass.Data(li) Xor srcBypasses(mi).Data(li)
          Next
        End If
      Next
      Return True
    End Function
    Friend Overrides Sub SaveState()
      Dim miMirrorIndex As Integer
      MyBase.SaveState()
      LongIO.WriteLong(_origin)
      LongIO.WriteLong(_step)
      ' The member count is written before the members, so a reader knows how many follow. Each
      ' member is a presence flag, then its type and state, so an absent (Nothing) one is a flag.
      LongIO.WriteLong(_members.Length)
      For miMirrorIndex = 0 To _members.Length - 1
        LongIO.WriteBoolean(_members(miMirrorIndex) IsNot Nothing)
        If (_members(miMirrorIndex) IsNot Nothing) Then AppInfo.WriteDisk(_members(miMirrorIndex))
      Next
    End Sub
    ''' <summary>
    ''' Mirrors SaveState. The member array is sized from the stored count, and only flagged entries
    ''' are read, so the others stay Nothing.
    ''' </summary>
    Friend Overrides Sub LoadState()
      Dim mMaxIndex, miMirrorIndex As Integer
      MyBase.LoadState()
      _origin = LongIO.ReadLong()
      _step = LongIO.ReadLong()
      mMaxIndex = CInt(LongIO.ReadLong())
      ReDim _members(mMaxIndex - 1)
      For miMirrorIndex = 0 To mMaxIndex - 1
        If (LongIO.ReadBoolean()) Then _members(miMirrorIndex) = AppInfo.ReadDisk()
      Next
    End Sub
  End Class
  Partial Friend NotInheritable Class DefaultDevice
    Inherits CacheNode
    ''' <summary>
    ''' A placeholder node that describes nothing, has zero capacity, fails every read with an empty
    ''' buffer, writes an empty XML element and shows a single row.
    ''' </summary>
    Public Sub New()
      Name = StringTable.Lookup(-1732885240)
      Me.Caption = StringTable.Lookup(-1732885121)
    End Sub
    Friend Overrides Function DescribeDifference() As String
      Return String.Empty
    End Function

    Friend Overrides Function Describe() As String
      Return String.Empty
    End Function

    Friend Overrides Function DescribeAt(ByVal offset As Long, ByVal bypass As AppInfo.SectorBuffer) As String
      Return String.Empty
    End Function

    Friend Overrides Function ToSummary() As String
      Return String.Empty
    End Function

    Friend Overrides ReadOnly Property Capacity() As Long
      Get
        Return 0
      End Get
    End Property

    Friend Overrides Function TryReadBlock(ByVal offset As Long, ByRef bypass As AppInfo.SectorBuffer) As Boolean
      bypass = AppInfo.EmptyBuffer
      Return False
    End Function

    Friend Overrides Sub WriteXml(ByVal other As System.Xml.XmlWriter)
      other.WriteStartElement(StringTable.Lookup(-1732885240))
      other.WriteEndElement()
    End Sub

    Friend Overrides Function TypeName() As String
      Return StringTable.Lookup(-1732885240)
    End Function

    Friend Overrides Sub FillListView(ByVal lstError As System.Windows.Forms.ListView, _
                                      Optional ByVal depth As Integer = 0)
      AddRow(lstError, StringTable.Lookup(-1732811826), String.Empty, depth)
    End Sub
  End Class

End Module
