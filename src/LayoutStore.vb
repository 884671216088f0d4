' Maps logical block positions of storage groups onto their member devices, reads blocks through
' them, and reports their health, saved form and list-view rows. LayoutStore places each position
' by zone, stripe and segment according to its layout kind. When a member cannot be read, it falls
' back to another copy or to an XOR rebuild. CompositeStore joins its children end to end and
' addresses them by overall position or by part name, while SpanStore keeps two copies of each
' block on different children. Every read sets its ByRef block to AppInfo.EmptyBuffer first and
' then calls a child's TryReadBlock, so nested groups resolve recursively down to the disks.
Imports System.Text

Partial Friend Module CacheModule

    Partial Friend NotInheritable Class LayoutStore
        Inherits CacheNode

        ''' <summary>
        ''' Splits pos into a segment number (pos \ 512) and an offset inside that segment. Then,
        ''' per layout, it finds the zone, the stripe within the zone and the member column.
        ''' ChunkMap(zone) holds one encoded member value per column, where a negative value means
        ''' no member, and BlockLocator.Split turns that value into a child index and a zone slot.
        ''' Returns False for positions out of range, for zones missing from ChunkMap, and when no
        ''' copy or rebuild succeeds.
        ''' </summary>
        Friend Overrides Function TryReadBlock(pos As Int64, ByRef block As AppInfo.SectorBuffer) As Boolean
            ' block is set before any early return, so callers get this value whenever False is
            ' returned.
            block = AppInfo.EmptyBuffer

            If pos < 0 Then
                Return False
            End If

            ' Valid positions run from 0 to _capacityBytes - 1, so a pos equal to _capacityBytes
            ' is already past the end.
            If (pos >= _capacityBytes) Then
                Return False
            End If

            Select Case _layout
                Case AppInfo.NodeKind2.RAID0_x
                    ' Example: with _chunkCount 4 and pos 5000, the segment is 9 and the offset is
                    ' 392. The zone is 9 \ 4096 = 0, the stripe is (9 Mod 4096) \ 4 = 2, and the
                    ' column is 9 Mod 4 = 1.
                    Dim _count_of_zone_stripe As Int64 = pos \ 512
                    Dim _sec_idx_of_segment As Int64 = pos Mod 512

                    ' A zone spans 1024 stripes, each holding _chunkCount segments, so consecutive
                    ' segments fill one stripe across all columns before moving to the next
                    ' stripe.
                    Dim _zone_idx As Int64 = _count_of_zone_stripe \ (_chunkCount * 1024)
                    Dim _stripe_idx As Int64 = (_count_of_zone_stripe Mod (_chunkCount * 1024)) \ _chunkCount
                    Dim _seg_idx_of_stripe As Int64 = _count_of_zone_stripe Mod _chunkCount

                    If Not ChunkMap.ContainsKey(_zone_idx) Then
                        Return False
                    End If
                    ' The column index selects the member value for this zone; a negative value
                    ' means the column has no device, so the block cannot be read.
                    Dim _member_idx As Integer = ChunkMap(_zone_idx).Item(_seg_idx_of_stripe)

                    If _member_idx < 0 Then
                        Return False
                    End If

                    Dim _disk_drv_idx As Integer
                    Dim _disk_lba As Int64
                    BlockLocator.Split(_member_idx, _disk_drv_idx, _disk_lba)

                    ' The slot base is lba × 524288, which is 1024 stripes × 512 per segment and
                    ' matches the zone geometry above. To it are added the child's
                    ' DataStartSector, 512 per stripe and the offset in the segment. In the
                    ' example above this gives lba × 524288 + DataStartSector + 1024 + 392.
                    Dim _disk_pos As Int64 = _disk_lba * 524288 + Children(_disk_drv_idx).DataStartSector + 512 * _stripe_idx + _sec_idx_of_segment
                    Return Children(_disk_drv_idx).TryReadBlock(_disk_pos, block)

                Case AppInfo.NodeKind2.RAID1_x
                    ' Members are kept in pairs, so the column count must be even; data column c
                    ' uses members 2c and 2c + 1.
                    Diagnostics.Trace.Assert((_chunkCount And 1) = 0)

                    Dim _count_of_zone_stripe As Int64 = pos \ 512
                    Dim _sec_idx_of_segment As Int64 = pos Mod 512

                    Dim zone_unit_size As Int64 = _chunkCount \ 2  ' one hard disk in one group is mirror for parity group, so parity group has M_RAID1/2 member.

                    ' Example: with _chunkCount 4 there are 2 data columns, so segment 5 gives
                    ' zone 5 \ 2048 = 0, stripe 5 \ 2 = 2 and column 1, whose copies are members 2
                    ' and 3.
                    Dim _zone_idx As Int64 = _count_of_zone_stripe \ (zone_unit_size * 1024)
                    Dim _stripe_idx As Int64 = (_count_of_zone_stripe Mod (zone_unit_size * 1024)) \ zone_unit_size

                    Dim _seg_idx_of_stripe As Int64 = _count_of_zone_stripe Mod zone_unit_size

                    If Not ChunkMap.ContainsKey(_zone_idx) Then
                        Return False
                    End If

                    ' Tries at most both copies. _phase is not local and changes only after an
                    ' absent or failed copy, so the copy that failed is not tried first on the
                    ' next call, while a success leaves the order unchanged.
                    Dim _drive_idx As Integer = 0
                    While (_drive_idx < 2)

                        Dim _member_idx As Integer = _seg_idx_of_stripe * 2 + _phase

                        Dim _member_drv_idx As Integer = ChunkMap(_zone_idx).Item(_member_idx)

                        If _member_drv_idx >= 0 Then
                            Dim _disk_drive_idx As Integer
                            Dim _disk_lba As Int64
                            BlockLocator.Split(_member_drv_idx, _disk_drive_idx, _disk_lba)

                            Dim _disk_pos As Int64 = _disk_lba * 524288 + Children(_disk_drive_idx).DataStartSector + 512 * _stripe_idx + _sec_idx_of_segment
                            If Children(_disk_drive_idx).TryReadBlock(_disk_pos, block) Then
                                Return True
                            End If

                        End If

                        _phase = (_phase + 1) Mod 2
                        _drive_idx += 1
                    End While
                    ' Both copies were either absent or unreadable.
                    Return False

                Case AppInfo.NodeKind2.Raid3_e

                    ' Members are kept in triples, so the column count must be a multiple of 3;
                    ' data column c uses members 3c, 3c + 1 and 3c + 2.
                    Diagnostics.Trace.Assert((_chunkCount Mod 3) = 0)

                    Dim _count_of_zone_stripe As Int64 = pos \ 512
                    Dim _sec_idx_of_segment As Int64 = pos Mod 512

                    Dim zone_unit_size As Int64 = _chunkCount \ 3

                    Dim _zone_idx As Int64 = _count_of_zone_stripe \ (zone_unit_size * 1024)
                    Dim _stripe_idx As Int64 = (_count_of_zone_stripe Mod (zone_unit_size * 1024)) \ zone_unit_size

                    Dim _seg_idx_of_stripe As Int64 = _count_of_zone_stripe Mod zone_unit_size

                    If Not ChunkMap.ContainsKey(_zone_idx) Then
                        Return False
                    End If

                    Dim _drive_idx As Integer = 0
                    ' Same fallback as the paired layout, but over three copies. _phase cycles
                    ' through 0, 1 and 2 and is the same value the paired branch uses.
                    While (_drive_idx < 3)

                        Dim _member_idx As Integer = _seg_idx_of_stripe * 3 + _phase

                        Dim _member_drv_idx As Integer = ChunkMap(_zone_idx).Item(_member_idx)

                        If _member_drv_idx >= 0 Then

                            Dim _disk_drv_idx As Integer
                            Dim _disk_lba As Int64
                            BlockLocator.Split(_member_drv_idx, _disk_drv_idx, _disk_lba)

                            Dim _disk_pos As Int64 = _disk_lba * 524288 + Children(_disk_drv_idx).DataStartSector + 512 * _stripe_idx + _sec_idx_of_segment
                            If Children(_disk_drv_idx).TryReadBlock(_disk_pos, block) Then
                                Return True
                            End If

                        End If

                        _phase = (_phase + 1) Mod 3
                        _drive_idx += 1
                    End While
                    Return False

                Case AppInfo.NodeKind2.RAID5_x
                    Dim _count_of_zone_stripe As Int64 = pos \ 512
                    Dim _sec_idx_of_segment As Int64 = pos Mod 512

                    ' Each stripe carries _chunkCount - 1 data segments, because one column per
                    ' stripe is not data.
                    Dim _zone_idx As Int64 = _count_of_zone_stripe \ ((_chunkCount - 1) * 1024)

                    If Not ChunkMap.ContainsKey(_zone_idx) Then
                        Return False
                    End If

                    ' The rotation below needs ChunkCounts to hold an entry for every zone that
                    ' ChunkMap holds.
                    Diagnostics.Trace.Assert(ChunkCounts.ContainsKey(_zone_idx))

                    Dim _stripe_idx_of_zone As Int64 = (_count_of_zone_stripe Mod ((_chunkCount - 1) * 1024)) \ (_chunkCount - 1)
                    ' Only the quotient and remainder of _shift by _chunkCount - 1 are used below.
                    ' The quotient picks the rotation of the stripe and the remainder picks the
                    ' data column within it.
                    Dim _shift As Int64 = _count_of_zone_stripe Mod ((_chunkCount - 1) * 1024 * ChunkCounts(_zone_idx))

                    ' Each step of the quotient moves the parity slot down one column. Example
                    ' with _chunkCount 4: for _shift 0 to 2 the parity slot is 3 and the data
                    ' columns are 0, 1, 2. For _shift 4 the parity slot is (3 + 3) Mod 4 = 2 and
                    ' the data column is (2 + 1 + 1) Mod 4 = 0.
                    Dim _idx_of_first_parity_group_member_special As Int64 = (_chunkCount - 1 + (_chunkCount - 1) * (_shift \ (_chunkCount - 1))) Mod _chunkCount
                    Dim _idx_of_first_data_group_member_special As Int64 = (_idx_of_first_parity_group_member_special + 1 + (_shift Mod (_chunkCount - 1))) Mod _chunkCount

                    ' Direct path: if the target column has a member and that member reads, no
                    ' rebuild is needed.
                    If ChunkMap(_zone_idx).Item(_idx_of_first_data_group_member_special) >= 0 Then
                        Dim _member_idx As Integer = ChunkMap(_zone_idx).Item(_idx_of_first_data_group_member_special)

                        Dim _disk_drv_idx As Integer
                        Dim _disk_lba As Int64
                        BlockLocator.Split(_member_idx, _disk_drv_idx, _disk_lba)

                        Dim _disk_pos As Int64 = _disk_lba * 524288 + Children(_disk_drv_idx).DataStartSector + 512 * _stripe_idx_of_zone + _sec_idx_of_segment
                        If Children(_disk_drv_idx).TryReadBlock(_disk_pos, block) Then
                            Return True
                        End If
                    End If

                    ' Otherwise the block is rebuilt by XOR of every other column of the same
                    ' stripe, parity included, starting from the buffer that NewSectorBuffer
                    ' returns. Any further absent or unreadable column ends the read with False,
                    ' so this path tolerates exactly one lost column.
                    Dim _parity_group As AppInfo.SectorBuffer = AppInfo.NewSectorBuffer()
                    Dim _disk_group As AppInfo.SectorBuffer = Nothing
                    Dim _parity_idx As Integer
                    For _parity_idx = 0 To _chunkCount - 1
                        If _parity_idx <> _idx_of_first_data_group_member_special Then

                            Dim _member_idx As Integer = ChunkMap(_zone_idx).Item(_parity_idx)
                            If _member_idx < 0 Then
                                Return False
                            End If

                            Dim _disk_idx As Integer
                            Dim _disk_lba As Int64
                            BlockLocator.Split(_member_idx, _disk_idx, _disk_lba)

                            Dim _disk_pos As Int64 = _disk_lba * 524288 + Children(_disk_idx).DataStartSector + 512 * _stripe_idx_of_zone + _sec_idx_of_segment
                            If Not Children(_disk_idx).TryReadBlock(_disk_pos, _disk_group) Then
                                Return False
                            End If

                            Dim _idx As Integer

                            ' Only the first 512 bytes of Data are combined.
                            For _idx = 0 To 511
                                _parity_group.Data(_idx) = _disk_group.Data(_idx) Xor _parity_group.Data(_idx)
                            Next

                        End If
                    Next

                    block = _parity_group
                    Return True

                Case AppInfo.NodeKind2.RAID6_x
                    Dim _count_of_zone_stripe As Int64 = pos \ 512
                    Dim _sec_idx_of_segment As Int64 = pos Mod 512

                    ' Each stripe carries _chunkCount - 2 data segments, because two adjacent
                    ' slots per stripe are not data.
                    Dim _zone_idx As Int64 = _count_of_zone_stripe \ ((_chunkCount - 2) * 1024)

                    If Not ChunkMap.ContainsKey(_zone_idx) Then
                        Return False
                    End If

                    Diagnostics.Trace.Assert(ChunkCounts.ContainsKey(_zone_idx))
                    Dim _stripe_idx_of_zone As Int64 = (_count_of_zone_stripe Mod ((_chunkCount - 2) * 1024)) \ (_chunkCount - 2)
                    Dim _shift As Int64 = _count_of_zone_stripe Mod ((_chunkCount - 2) * 1024 * ChunkCounts(_zone_idx))

                    ' The first non-data slot moves down _chunkCount - 2 columns per step, and
                    ' data starts two slots after it. Example with _chunkCount 5: for _shift 0 to
                    ' 2 the first slot is 3, the second is 4, and the data columns are 0, 1, 2.
                    Dim _idx_of_first_parity_group_member_special As Int64 = (_chunkCount - 2 + (_chunkCount - 2) * (_shift \ (_chunkCount - 2))) Mod _chunkCount
                    Dim _idx_of_first_data_group_member_special As Int64 = (_idx_of_first_parity_group_member_special + 2 + (_shift Mod (_chunkCount - 2))) Mod _chunkCount

                    If Not ChunkMap.ContainsKey(_zone_idx) Then
                        Return False
                    End If

                    If ChunkMap(_zone_idx).Item(_idx_of_first_data_group_member_special) >= 0 Then
                        Dim _member_idx As Integer = ChunkMap(_zone_idx).Item(_idx_of_first_data_group_member_special)

                        Dim _disk_drv_idx As Integer
                        Dim _disk_lba As Int64
                        BlockLocator.Split(_member_idx, _disk_drv_idx, _disk_lba)

                        Dim _disk_pos As Int64 = _disk_lba * 524288 + Children(_disk_drv_idx).DataStartSector + 512 * _stripe_idx_of_zone + _sec_idx_of_segment
                        If Children(_disk_drv_idx).TryReadBlock(_disk_pos, block) Then
                            Return True
                        End If
                    End If

                    Dim _parity_group As AppInfo.SectorBuffer = AppInfo.NewSectorBuffer()
                    Dim _disk_group As AppInfo.SectorBuffer = Nothing
                    Dim _parity_idx As Integer
                    For _parity_idx = 0 To _chunkCount - 1
                        ' The rebuild skips the target column and the slot right after the first
                        ' non-data slot, and XORs the remaining _chunkCount - 2 members. With
                        ' _chunkCount 5 and target 0, it combines columns 1, 2 and 3.
                        If _parity_idx <> _idx_of_first_data_group_member_special AndAlso _
                            _parity_idx <> (_idx_of_first_parity_group_member_special + 1) Mod _chunkCount Then

                            Dim _member_idx As Integer = ChunkMap(_zone_idx).Item(_parity_idx)

                            If _member_idx < 0 Then
                                Return False
                            End If

                            Dim _drive_drv_idx As Integer
                            Dim _disk_lba As Int64
                            BlockLocator.Split(_member_idx, _drive_drv_idx, _disk_lba)

                            Dim _disk_pos As Int64 = _disk_lba * 524288 + Children(_drive_drv_idx).DataStartSector + 512 * _stripe_idx_of_zone + _sec_idx_of_segment
                            If Not Children(_drive_drv_idx).TryReadBlock(_disk_pos, _disk_group) Then
                                Return False
                            End If

                            Dim _idx As Integer
                            For _idx = 0 To 511
                                _parity_group.Data(_idx) = _disk_group.Data(_idx) Xor _parity_group.Data(_idx)
                            Next

                        End If
                    Next

                    block = _parity_group
                    Return True

                Case Else
                    ' Any other layout kind trips the assertion and reads nothing.
                    Diagnostics.Trace.Assert(False)
                    Return False
            End Select

        End Function

        Private Function RotateBytes(block As AppInfo.SectorBuffer) As Byte()
            Dim _buff(block.Data.Length - 1) As Byte
            Dim sep As Integer = 384

            Array.Copy(block.Data, sep, _buff, 0, block.Data.Length - sep)
            Array.Copy(block.Data, 0, _buff, block.Data.Length - sep, sep)

            Return _buff
        End Function

        ''' <summary>
        ''' Builds the text once and caches it in _cachedText; later calls return the cache, so
        ''' changes to ChunkMap or Children after the first call do not show. The text is the layout
        ''' as a byte, then each zone in ascending key order with its columns joined by ';', then
        ''' each child's ToConfigText.
        ''' </summary>
        Friend Overrides Function ToConfigText() As String
            If _cachedText <> String.Empty Then
                Return _cachedText
            End If

            ' The capacity is only a size estimate of about 20 characters per map entry plus a
            ' fixed margin; the StringBuilder still grows if the estimate is exceeded.
            Dim ret As StringBuilder = New StringBuilder(CInt(1000L + ChunkMap.Count * (_chunkCount + 1) * 20))

            Dim _key As Integer

            ' Keys are copied and sorted so that the output order does not depend on the
            ' dictionary's enumeration order.
            Dim _sorted_key(ChunkMap.Keys.Count - 1) As Integer
            ChunkMap.Keys.CopyTo(_sorted_key, 0)
            Array.Sort(_sorted_key)

            ret.Append(CType(_layout, Byte).ToString)
            ret.Append(StringTable.GetString(-1732884897))

            Dim _count As Integer
            For _count = 0 To _sorted_key.Length - 1
                _key = _sorted_key(_count)

                ret.Append(_key.ToString(StringTable.GetString(-1732810773)))
                ret.Append(StringTable.GetString(-1732884897))

                Dim _segment As Integer
                For _segment = 0 To _chunkCount - 1
                    ret.Append(ChunkMap(_key).Item(_segment).ToString(StringTable.GetString(-1732810773)))
                    If _segment <> _chunkCount - 1 Then
                        ret.Append(";"c)
                    End If
                Next
                ret.Append(StringTable.GetString(-1732884897))
            Next

            For Each _drive_drive As AppInfo.Disk In Children
                ret.Append(StringTable.GetString(-1732884248) & _drive_drive.ToConfigText)
            Next

            _cachedText = ret.ToString
            Return _cachedText
        End Function

        ''' <summary>
        ''' Writes one element carrying the column count and a layout name attribute, then the base
        ''' class content. It then writes one child element per zone, in ascending key order,
        ''' holding the key, that zone's ChunkCounts entry and its column map.
        ''' </summary>
        Friend Overrides Sub WriteXml(writer As System.Xml.XmlWriter)

            Dim _drive As Integer
            Dim _segment As Integer

            writer.WriteStartElement(StringTable.GetString(-1732884258))

            writer.WriteStartAttribute(StringTable.GetString(-1732884278))
            writer.WriteValue(_chunkCount)
            writer.WriteEndAttribute()

            writer.WriteStartAttribute(StringTable.GetString(-1732837209))

            Select Case _layout
                Case AppInfo.NodeKind2.RAID0_x
                    writer.WriteValue(StringTable.GetString(-1732884164))
                Case AppInfo.NodeKind2.RAID1_x
                    writer.WriteValue(StringTable.GetString(-1732836403))
                Case AppInfo.NodeKind2.Raid3_e
                    writer.WriteValue(StringTable.GetString(-1732884175))

                Case AppInfo.NodeKind2.RAID5_x
                    writer.WriteValue(StringTable.GetString(-1732886053))

                Case AppInfo.NodeKind2.RAID6_x
                    writer.WriteValue(StringTable.GetString(-1732884188))

                Case Else
                    Diagnostics.Trace.Assert(False)
            End Select

            writer.WriteEndAttribute()

            MyBase.WriteXml(writer)

            Dim _map As String

            Dim _sorted_key(ChunkMap.Keys.Count - 1) As Integer
            ChunkMap.Keys.CopyTo(_sorted_key, 0)
            Array.Sort(_sorted_key)

            For _drive = 0 To _sorted_key.Length - 1
                Dim _key As Integer = _sorted_key(_drive)

                _map = String.Empty

                For _segment = 0 To _chunkCount - 1
                    _map &= ChunkMap(_key).Item(_segment).ToString(StringTable.GetString(-1732810773))

                    If _segment <> _chunkCount - 1 Then
                        _map &= StringTable.GetString(-1732884205)
                    End If
                Next

                writer.WriteStartElement(StringTable.GetString(-1732884213))

                writer.WriteStartAttribute(StringTable.GetString(-1732884223))
                writer.WriteValue(_key.ToString(StringTable.GetString(-1732810773)))
                writer.WriteEndAttribute()

                writer.WriteStartAttribute(StringTable.GetString(-1732884107))
                writer.WriteValue(ChunkCounts.Item(_key.ToString))
                writer.WriteEndAttribute()

                writer.WriteStartAttribute(StringTable.GetString(-1732884122))
                writer.WriteValue(_map)
                writer.WriteEndAttribute()

                writer.WriteEndElement()
            Next

            ' Write the element is end
            writer.WriteEndElement()
        End Sub

        ''' <summary>
        ''' True when the child index is negative, lies beyond Children, or names an
        ''' AppInfo.EmptyDevice; ComputeStatus applies it to the child index decoded from each
        ''' member value.
        ''' </summary>
        Private Function IsMissingPart(member_count As Integer) As Boolean
            If member_count < 0 Then
                Return True
            End If

            If member_count >= Children.Count Then
                Return True
            End If

            Dim md As AppInfo.EmptyDevice = TryCast(Children(member_count), AppInfo.EmptyDevice)
            If md IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Function

        Friend Overrides ReadOnly Property Kind() As AppInfo.NodeKind
            Get
                ' ChunkState values other than the three handled below map to Unknow.
                Dim ret As ChunkState = ComputeStatus()
                Select Case ret
                    Case ChunkState.CurrentOK
                        Return AppInfo.NodeKind.OK
                    Case ChunkState.CurrentError
                        Return AppInfo.NodeKind.Error
                    Case ChunkState.CurrentWarning
                        Return AppInfo.NodeKind.Warning
                    Case Else
                        Return AppInfo.NodeKind.Unknow
                End Select
            End Get
        End Property

        ' Exam the raid group is ok?
        Friend Function ComputeStatus() As ChunkState
            ' A column counts as failed when its member value is negative or IsMissingPart holds
            ' for its decoded child. Zones are checked one by one: the first zone judged failed
            ' returns Error at once, and otherwise the result is Warning if any zone is degraded,
            ' else OK.
            Dim _drive_list_of_zone As List(Of Integer)
            Dim _drv_idx_of_member As Integer
            Dim _member_idx As Integer

            Dim _diskdrive_card As Integer
            Dim _disklba As Int64

            Dim _header_start As Integer = 0

            Dim _ret_status As ChunkState = ChunkState.CurrentOK

            Select Case _layout
                ' For these layouts, a zone with more than one failed column is Error. Exactly one
                ' failed column is Error for RAID0_x and Warning otherwise. For example, a RAID6_x
                ' zone with two failed columns gives Error under this count.
                Case AppInfo.NodeKind2.RAID0_x, AppInfo.NodeKind2.RAID5_x, AppInfo.NodeKind2.RAID6_x
                    ' The number of error disk
                    Dim _number_of_error_disk As Integer = Nothing
                    For Each _drive_drv_idx As Integer In ChunkMap.Keys

                        ' Get the list of this zone index
                        _drive_list_of_zone = ChunkMap(_drive_drv_idx)

                        ' The counter restarts for each zone, so failures never add up across
                        ' zones.
                        _number_of_error_disk = 0

                        For _drv_idx_of_member = 0 To GetChunkCount() - 1
                            _member_idx = _drive_list_of_zone.Item(_drv_idx_of_member)

                            If _member_idx < 0 Then
                                _number_of_error_disk += 1
                            Else
                                BlockLocator.Split(_drive_list_of_zone.Item(_drv_idx_of_member), _diskdrive_card, _disklba)

                                If IsMissingPart(_diskdrive_card) Then
                                    _number_of_error_disk += 1
                                End If
                            End If
                        Next

                        If _number_of_error_disk > 1 Then
                            Return ChunkState.CurrentError
                        Else
                            If _number_of_error_disk = 1 Then
                                If Me._layout = AppInfo.NodeKind2.RAID0_x Then Return ChunkState.CurrentError
                                _ret_status = ChunkState.CurrentWarning
                            End If
                        End If

                    Next

                ' For these layouts, members form consecutive groups of 2 or 3 copies. A group
                ' with no usable copy is Error, and any unusable copy only lowers the result to
                ' Warning.
                Case AppInfo.NodeKind2.RAID1_x, AppInfo.NodeKind2.Raid3_e
                    Dim _stripe_size As Integer = 2

                    If Me._layout = AppInfo.NodeKind2.Raid3_e Then
                        _stripe_size = 3
                    End If

                    Dim _is_ok As Boolean
                    For Each _drv_idx_of_zone As Integer In ChunkMap.Keys
                        ' Iterate for each raid1 zone
                        _header_start = 0
                        ' Example: with _chunkCount 6 in the paired layout, the groups are members
                        ' 0-1, 2-3 and 4-5, and each must have at least one usable copy.
                        While _header_start < GetChunkCount()
                            _is_ok = False

                            ' Iterate of each stripe
                            For _drv_idx_of_member = _header_start To _header_start + _stripe_size - 1
                                Diagnostics.Trace.Assert(_drv_idx_of_member < ChunkMap(_drv_idx_of_zone).Count, StringTable.GetString(-1732884133))

                                _member_idx = ChunkMap(_drv_idx_of_zone).Item(_drv_idx_of_member)
                                If _member_idx < 0 Then
                                    _ret_status = ChunkState.CurrentWarning
                                Else

                                    BlockLocator.Split(_member_idx, _diskdrive_card, _disklba)

                                    If IsMissingPart(_diskdrive_card) Then
                                        _ret_status = ChunkState.CurrentWarning
                                    Else
                                        _is_ok = True
                                    End If

                                End If
                            Next

                            If Not _is_ok Then
                                Return ChunkState.CurrentError
                            End If

                            _header_start += _stripe_size
                        End While
                    Next

                Case Else
                    Diagnostics.Trace.Assert(False)
            End Select

            Return _ret_status

        End Function

        ' The function will draw the information of this Raid group in a ListView
        Friend Overrides Sub FillListView(LV As ListView, Optional ByVal index As Integer = 0)
            ' At index 0 the group writes its full set of property rows and a header row, then
            ' lets the base class add nested rows at index + 1. At deeper levels it writes only a
            ' single label row.
            If index = 0 Then
                AddRow(LV, StringTable.GetString(-1732884036), Label, index)
                AddRow(LV, StringTable.GetString(-1732810944), Summary, index)
                AddRow(LV, StringTable.GetString(-1732884056), CStr(Capacity), index)
                AddRow(LV, StringTable.GetString(-1732884089), CStr(CountAvailable()), index)
                AddRow(LV, StringTable.GetString(-1732884852), CStr(StatusValue()), index)
                AddRow(LV, StringTable.GetString(-1732883995), GetLevelName(), index)
                AddRow(LV, StringTable.GetString(-1732884014), CStr(GetChunkCount()), index)
                AddRow(LV, StringTable.GetString(-1732787909), String.Empty, index)

                MyBase.FillListView(LV, index + 1)
            Else
                AddRow(LV, StringTable.GetString(-1732884144), Label, index)

                MyBase.FillListView(LV, index + 1)
            End If
        End Sub

    End Class


    ' A big space used to comput capacity of the joining hard disk and save the joining hard disk group
    Friend NotInheritable Class CompositeStore
        Inherits CompositeNode

        ''' <summary>
        ''' Saved and restored whole through LongIO.WriteLabels and ReadLabels.
        ''' </summary>
        Friend Labels As MergedDictionary(Of Long, String) = New MergedDictionary(Of Long, String)

        ''' <summary>
        ''' Maps a part name to one of Children; it is saved as the child's position, so every value
        ''' must be an element of Children to survive a save and reload.
        ''' </summary>
        Friend NamedParts As Dictionary(Of String, AppInfo.Disk) = New Dictionary(Of String, AppInfo.Disk)

        ''' <summary>
        ''' TryLocatePart reads PartNames(i) for Children(i), so the two lists must line up by
        ''' position.
        ''' </summary>
        Friend PartNames As Generic.List(Of String) = New Generic.List(Of String)

        ''' <summary>
        ''' When set, Kind reports Warning unless more than one child is in Error.
        ''' </summary>
        Friend IsFinal As Boolean = False

        Public Sub New()
            MyBase.New()

            Name = StringTable.GetString(-1732884908)
        End Sub

        ''' <summary>
        ''' An empty vol falls back to a default caption from the string table.
        ''' </summary>
        Public Sub New(Optional ByVal vol As String = "")
            MyBase.New()

            Name = StringTable.GetString(-1732884908)
            Caption = vol
            If Caption = String.Empty Then

                Caption = StringTable.GetString(-1732884922)

            End If
        End Sub

        ''' <summary>
        ''' The layout is the base state, then Labels, then the NamedParts count, then name and
        ''' child-position pairs, then the PartNames count and names, then IsFinal; LoadState reads
        ''' in the same order. A child is found by reference identity, a value not in Children is
        ''' written as -1, and if one disk appears twice the last position wins.
        ''' </summary>
        Friend Overrides Sub SaveState()
            MyBase.SaveState()

            LongIO.WriteLabels(Labels)

            LongIO.WriteLong(NamedParts.Count)
            Dim _item As KeyValuePair(Of String, AppInfo.Disk)
            Dim _parent As Integer
            Dim _child As Integer
            For Each _item In NamedParts
                LongIO.WriteString(_item.Key)

                _parent = -1
                For _child = 0 To Children.Count - 1
                    If Children(_child) Is _item.Value Then
                        _parent = _child
                    End If
                Next
                LongIO.WriteLong(_parent)
            Next

            LongIO.WriteLong(PartNames.Count)
            For _parent = 0 To PartNames.Count - 1
                LongIO.WriteString(PartNames(_parent))
            Next

            LongIO.WriteBoolean(IsFinal)
        End Sub

        ''' <summary>
        ''' MyBase.LoadState must restore Children first, because each saved position indexes into
        ''' it and must be a valid child. NamedParts and PartNames are appended to rather than
        ''' replaced, and NamedParts.Add throws on a duplicate name.
        ''' </summary>
        Friend Overrides Sub LoadState()
            MyBase.LoadState()

            Labels = LongIO.ReadLabels()

            Dim _count As Integer = LongIO.ReadLong()
            Dim _loop As Integer
            For _loop = 0 To _count - 1
                Dim _vol As String = LongIO.ReadString()
                Dim _idx As Integer = LongIO.ReadLong

                NamedParts.Add(_vol, Children(_idx))
            Next

            _count = LongIO.ReadLong
            For _loop = 0 To _count - 1
                PartNames.Add(LongIO.ReadString)
            Next
            IsFinal = LongIO.ReadBoolean()
        End Sub

        ''' <summary>
        ''' Children are laid end to end, so pos is reduced by each earlier child's capacity.
        ''' Example: with capacities 100 and 50, pos 120 is read from the second child at 20, and
        ''' pos 150 or more returns False.
        ''' </summary>
        Friend Overrides Function TryReadBlock(pos As Long, ByRef block As AppInfo.SectorBuffer) As Boolean
            block = AppInfo.EmptyBuffer
            If pos < 0 Then
                Return False
            End If

            Dim _idx As Integer
            For _idx = 0 To Children.Count - 1
                If pos < Children(_idx).Capacity Then
                    Return Children(_idx).TryReadBlock(pos, block)
                End If

                pos -= Children(_idx).Capacity
            Next

            Return False
        End Function

        ''' <summary>
        ''' Reads by part name instead of overall position; the sector is relative to the named
        ''' child, and an unknown name returns False.
        ''' </summary>
        Friend Overloads Function TryReadBlock(vol As String, sector As Long, ByRef block As AppInfo.SectorBuffer) As Boolean
            block = AppInfo.EmptyBuffer
            If sector < 0 Then
                Return False
            End If

            Dim _group As AppInfo.Disk = Nothing
            If Not NamedParts.TryGetValue(vol, _group) Then
                Return False
            End If

            Return _group.TryReadBlock(sector, block)
        End Function

        ' Query the Virtual Volume Index by position
        Friend Function TryLocatePart(pos As Long, ByRef vol As String, ByRef offset As Long) As Boolean
            ' Uses the same end-to-end walk as TryReadBlock, but returns the part name and the
            ' offset within that part instead of reading.
            Dim _loop As Integer
            For _loop = 0 To Children.Count - 1
                If pos < 0 Then
                    Return False
                End If

                If pos < Children(_loop).Capacity Then
                    vol = PartNames(_loop)
                    offset = pos

                    Return True
                End If

                pos -= Children(_loop).Capacity
            Next

            Return False
        End Function

        ' Return the raid group name
        Friend Overrides Function TypeName() As String
            ' The caption part appears only when Caption is non-empty; the child count is always
            ' included.
            Return If(Caption <> String.Empty, Caption & StringTable.GetString(-1732811493), String.Empty) & StringTable.GetString(-1732813309) & Children.Count & StringTable.GetString(-1732884811)
        End Function

        ''' <summary>
        ''' Always reports Group; the setter discards any assigned value.
        ''' </summary>
        Friend Overrides Property DeviceKind() As AppInfo.NodeKind3
            Get
                Return AppInfo.NodeKind3.Group
            End Get

            Set(value As AppInfo.NodeKind3)

            End Set
        End Property

        Friend Overrides Sub FillListView(LV As ListView, Optional ByVal index As Integer = 0)
            If index = 0 Then

                AddRow(LV, StringTable.GetString(-1732884922), Label, index)
                AddRow(LV, StringTable.GetString(-1732810944), Summary, index)
                AddRow(LV, StringTable.GetString(-1732884828), CStr(Capacity), index)
                AddRow(LV, StringTable.GetString(-1732884852), CStr(StatusValue()), index)
                AddRow(LV, StringTable.GetString(-1732884745), String.Empty, index)

                MyBase.FillListView(LV, index + 1)
            Else
                AddRow(LV, StringTable.GetString(-1732884922), Label, index)

                MyBase.FillListView(LV, index + 1)
            End If
        End Sub

        ' First the Health state of this raid then ,Accumulate the state of the raid group
        Friend Overrides ReadOnly Property Kind() As AppInfo.NodeKind
            Get
                ' More than one child in Error gives Error, and IsFinal then forces Warning.
                ' Otherwise, no failures and no warnings gives OK, and any warning gives Warning.
                ' A single failure with no warnings gives Error.
                Dim _count_of_fail As Integer = 0
                Dim _occur_of_warning As Boolean = False
                Dim _index As Integer

                For _index = 0 To Children.Count - 1
                    If Children(_index).Kind = AppInfo.NodeKind.Error Then
                        _count_of_fail += 1
                    End If

                    If Children(_index).Kind = AppInfo.NodeKind.Warning Then
                        _occur_of_warning = True
                    End If
                Next

                If _count_of_fail > 1 Then
                    Return AppInfo.NodeKind.Error
                Else

                    If IsFinal Then
                        Return AppInfo.NodeKind.Warning
                    End If

                    If _count_of_fail = 0 Then
                        If Not _occur_of_warning Then
                            Return AppInfo.NodeKind.OK
                        Else
                            Return AppInfo.NodeKind.Warning
                        End If
                    ElseIf _count_of_fail > 0 Then
                        If Not _occur_of_warning Then
                            Return AppInfo.NodeKind.Error
                        Else
                            Return AppInfo.NodeKind.Warning
                        End If
                    Else
                        Return AppInfo.NodeKind.Unknow
                    End If
                End If
            End Get
        End Property

    End Class

    Partial Friend NotInheritable Class SpanStore
        Inherits CacheNode

        ''' <summary>
        ''' Length of one copy unit in positions; the constructor keeps it at least 1, so
        ''' TryMapOffset never divides by zero.
        ''' </summary>
        Private _blockSize As Long = 1
        Private _mode As PlacementMode

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returned by GetSkew; in Promise mode it is the distance between the child holding the
        ''' first copy and the child holding the second.
        ''' </summary>
        Private _byteCount As Long = 0

        ''' <summary>
        ''' The Name is built from the block size, the _byteCount value and the mode, separated by a
        ''' string-table entry.
        ''' </summary>
        Public Sub New(ByVal number As Long, ByVal mode As PlacementMode, ByVal cap As Int64)
            If number <= 0 Then

                number = 1
            End If

            _blockSize = number
            _mode = mode
            _byteCount = cap
            Name = StringTable.GetString(-1732885767)
            Name &= _blockSize.ToString() + StringTable.GetString(-1732884897)
            Name &= _byteCount.ToString() + StringTable.GetString(-1732884897)
            Name &= _mode.ToString
        End Sub

        ''' <summary>
        ''' The order is block size, mode, then _byteCount, and LoadState must read them back in the
        ''' same order after the base state.
        ''' </summary>
        Friend Overrides Sub SaveState()
            MyBase.SaveState()

            LongIO.WriteLong(_blockSize)
            LongIO.WriteLong(_mode)
            LongIO.WriteLong(_byteCount)

        End Sub

        Friend Overrides Sub LoadState()
            MyBase.LoadState()

            _blockSize = LongIO.ReadLong()
            _mode = LongIO.ReadLong()
            _byteCount = LongIO.ReadLong()
        End Sub

        Friend Overrides ReadOnly Property Kind() As AppInfo.NodeKind
            Get
                ' No health rule exists for this layout, so it always reports Unknow.
                Return AppInfo.NodeKind.Unknow
            End Get
        End Property

        Friend Overrides Function TypeName() As String
            Return String.Format(StringTable.GetString(-1732885782), GetMode(), GetSkew(), Children.Count)
        End Function

        Friend Function GetBlockSize() As Long
            Return _blockSize
        End Function

        Friend Function GetMode() As PlacementMode
            Return _mode
        End Function

        Friend Function GetSkew() As Int64
            Return _byteCount
        End Function

        ''' <summary>
        ''' Needs at least two children. It takes the smallest positive child capacity, starting
        ''' from the largest one, and halves the total because every block is stored twice. Example:
        ''' capacities 1000, 800 and 0 give min 800, so 800 × 3 \ 2 = 1200.
        ''' </summary>
        Friend Overrides ReadOnly Property Capacity() As Long
            Get
                Dim _capacity = 0L
                If Children.Count <= 1 Then
                    Return 0
                End If

                Dim _count_stripe As Integer = Nothing
                For _count_stripe = 0 To Children.Count - 1
                    _capacity = Math.Max(_capacity, Children(_count_stripe).Capacity)
                Next

                For _count_stripe = 0 To Children.Count - 1
                    If Children(_count_stripe).Capacity > 0 Then
                        _capacity = Math.Min(_capacity, Children(_count_stripe).Capacity)

                    End If
                Next

                Return (_capacity * Children.Count) \ 2

            End Get
        End Property

        ''' <summary>
        ''' Builds two rows of block numbers starting at 1, one entry per child, and raises the
        ''' number after every second child. _start carries over between rows, so each number
        ''' appears on two adjacent children as in Near placement. With three children the rows are
        ''' 1 1 2 and 2 3 3.
        ''' </summary>
        Friend Overrides Function DescribeLayout() As String
            Diagnostics.Trace.Assert(GetMode() = PlacementMode.Near)

            Dim _layout = String.Empty
            Dim _space = 1
            Dim _start = False
            Dim _into_file_system As Integer
            For _into_file_system = 0 To 1
                Dim _disk_id As Integer
                For _disk_id = 0 To Children.Count - 1
                    _layout += _space & StringTable.GetString(-1732811493)
                    If _start Then
                        _space += 1
                        _start = False
                    Else
                        _start = True
                    End If

                Next

                _layout = _layout.Trim & StringTable.GetString(-1732817141)
            Next

            Return _layout.Trim()

        End Function

        ''' <summary>
        ''' Gives the child and child offset of both copies of the block holding pos. In Near mode,
        ''' block n goes to child 2n Mod N at row 2n \ N, and its second copy goes to the next
        ''' child, wrapping to child 0 on the next row. In Promise mode, the first copy goes to
        ''' child n Mod N at row (n \ N) × 2, and the second copy is GetSkew children further on at
        ''' the following row.
        ''' </summary>
        Private Function TryMapOffset(pos As Long, ByRef firstIndex As Long, ByRef secondIndex As Long, ByRef firstOffset As Long, ByRef secondOffset As Long) As Boolean
            If pos < 0 Then
                Return False
            End If

            If pos >= Capacity Then
                Return False
            End If

            Dim _num_stripe As Long = Children.Count

            If _num_stripe <= 1 Then
                Return False
            End If

            ' Near example: with 3 children and block size 8, pos 13 gives block 1 and sector 5.
            ' The first copy is on child 2 at offset 5, and the second wraps to child 0 at offset
            ' 13.
            Dim _natural_index As Long = pos \ GetBlockSize()
            Dim _natural_sector As Long = pos Mod GetBlockSize()

            Dim _count As Long

            Select Case GetMode()
                Case PlacementMode.Near
                    firstIndex = (_natural_index * 2) Mod _num_stripe
                    _count = (_natural_index * 2) \ _num_stripe

                Case PlacementMode.Promise

                    firstIndex = _natural_index Mod _num_stripe
                    _count = (_natural_index \ _num_stripe) * 2

                Case Else
                    Diagnostics.Trace.Assert(False)
            End Select

            ' Promise example: with 3 children, skew 1 and block size 8, pos 29 gives block 3. The
            ' first copy is on child 0 at offset 21, and the second is on child 1 at offset 29.
            firstOffset = (_count * GetBlockSize()) + _natural_sector

            Select Case GetMode()
                Case PlacementMode.Near
                    secondIndex = firstIndex + 1

                    If secondIndex >= _num_stripe Then

                        secondIndex = 0
                        _count += 1
                    End If

                Case PlacementMode.Promise

                    secondIndex = (firstIndex + GetSkew()) Mod _num_stripe
                    _count += 1

                Case Else
                    Diagnostics.Trace.Assert(False)
            End Select
            secondOffset = (_count * GetBlockSize()) + _natural_sector

            Return True

        End Function

        ''' <summary>
        ''' Returns the two child descriptions of both copies, joined by a separator, or a fixed
        ''' message when pos cannot be mapped.
        ''' </summary>
        Friend Overrides Function DescribeAt(pos As Long, block As AppInfo.SectorBuffer) As String
            ' A non-empty description from GetNote takes precedence over the mapped copies.
            If GetNote(pos) <> String.Empty Then
                Return GetNote(pos)
            End If

            Dim _directions_through_HD1 As Long = 0
            Dim _start_sector_in_HD1 As Long = 0
            Dim _direction_through_HD2 As Long = 0
            Dim _start_sector_in_HD2 As Long = 0

            If Not TryMapOffset(pos, _directions_through_HD1, _direction_through_HD2, _start_sector_in_HD1, _start_sector_in_HD2) Then
                Return StringTable.GetString(-1732885703)

            End If

            Dim _display As String

            _display = Children(_directions_through_HD1).DescribeAt(_start_sector_in_HD1, block)
            _display += StringTable.GetString(-1732817141) & Children(_direction_through_HD2).DescribeAt(_start_sector_in_HD2, block)
            Return _display.Trim

        End Function

        ''' <summary>
        ''' Reads the first copy and falls back to the second copy only if the first read fails.
        ''' </summary>
        Friend Overrides Function TryReadBlock(pos As Long, ByRef block As AppInfo.SectorBuffer) As Boolean
            block = AppInfo.EmptyBuffer

            Dim _direction_through_HD1 As Long = 0
            Dim _start_sector_in_HD1 As Long = 0
            Dim _direction_through_HD2 As Long = 0
            Dim _start_sector_in_HD2 As Long = 0

            If Not TryMapOffset(pos, _direction_through_HD1, _direction_through_HD2, _start_sector_in_HD1, _start_sector_in_HD2) Then
                Return False
            End If

            If Children(_direction_through_HD1).TryReadBlock(_start_sector_in_HD1, block) Then
                Return True
            End If

            If Children(_direction_through_HD2).TryReadBlock(_start_sector_in_HD2, block) Then
                Return True
            End If

            Return False
        End Function

    End Class

End Module
