' Recognises a UFS superblock in a scanned sector, checks it, finds a matching group header,
' queues the cylinder group positions and hands the record area to ReadInodeTable.
' ParseVolumeImage drives this in a fixed order. Cheap byte checks on the raw buffer come first.
' The sector is then marshalled into VolumeGeometry, and its IsGeometryValid gates every later
' step. VolumeHeader supplies the group index used to back off to the partition start. Fields are
' kept as stored and pass through the subclasses' Swap functions when read, so one layout serves
' either byte order. LabelTable turns a record's slots into sector runs.
Imports System.Runtime.InteropServices

Friend MustInherit Class UfsVolume
    Inherits DiskBase

    Protected _imageStream As AppState.ByteOrderMode
    Private m_vbrLength As Integer = 3

    ''' <summary>
    ''' Overwritten for each sector that passes the byte checks; the group header probe, the group
    ''' positions, the backup probe and the record read all take their numbers from it.
    ''' </summary>
    Protected _geometry As VolumeGeometry = Nothing
    ''' <summary>
    ''' Filled only when the primary header's total-sectors field is 0, to test for a second valid
    ''' superblock.
    ''' </summary>
    Protected _backupGeometry As VolumeGeometry = Nothing
    ''' <summary>
    ''' Refilled by each header probe; its total-sectors field is used below as the index of the
    ''' group the found superblock belongs to.
    ''' </summary>
    Protected _primaryHeader As VolumeHeader = Nothing
    ''' <summary>
    ''' Passed to ReadInodeTable as it stands.
    ''' </summary>
    Protected _labelTable As LabelTable = Nothing

    Protected MustOverride Function SwapInt64(ByVal value As Long) As Long
    Protected MustOverride Function SwapUInt16(ByVal value As UShort) As UShort

#Region "Constructors"
    Public Sub New()
        ' The type set here is the key ReportGeometry looks up in GlobalState.TypeHandlers, so it
        ' decides which root gets counted.
        SetFileSystemType(FileSystemDefs.FsType.UfsBE)
    End Sub
#End Region

    ''' <summary>Before the first sector: nothing is pending, each superblock found queues its groups.</summary>
    Friend Overrides Sub ReportVolume()
    End Sub

    ''' <summary>After the scan: the groups queued were all read, nothing is left to do.</summary>
    Friend Overrides Sub ReportHeader()
    End Sub

    ''' <summary>After the last sector: the files found under this driver's root go to the debug log.</summary>
    Friend Overrides Sub ReportGeometry()
        ' The lookup below only runs for a type that has a registered root.
        If Not GlobalState.TypeHandlers.ContainsKey(GetFileSystemType()) Then Return
        Dim count As Integer = 0
        ' count is passed ByRef and grows by one for each non-folder entry anywhere below the
        ' root; a root with two files and a folder holding three logs 5.
        SyncItem(count, GlobalState.TypeHandlers(GetFileSystemType()))
        DebugLog.WriteLine(GetFileSystemType().ToString() & " " & count.ToString())
    End Sub

#Region "Syncronization"
    ''' <summary>
    ''' Adds the files in item and in the folders below it to value; True when item holds any.
    ''' </summary>
    Private Function SyncItem(ByRef value As Integer, ByVal item As FoundFolders.ExplorerItem) As Boolean
        ' before records the count on entry, so the result tells whether this call or any folder
        ' below it added a file.
        Dim before As Integer = value
        For Each entry As CacheKey In item.GetMatches()
            ' Folders are walked depth first into the same ByRef counter, so the recursive call's
            ' return value is not needed; any other CacheKey counts as one file.
            If TypeOf entry Is FoundFolders.ExplorerItem Then
                SyncItem(value, DirectCast(entry, FoundFolders.ExplorerItem))
            Else
                value += 1
            End If
        Next
        Return value > before
    End Function
#End Region

    Friend Overrides Sub ParseVolumeImage(ByVal offset As Long, ByVal buffer As AppInfo.SectorBuffer)

#Region "The initial sync"
        ' A four-byte field whose first and last bytes are both nonzero has a nonzero low byte in
        ' either byte order, so it could never pass the multiple-of-512 checks below; this rejects
        ' it before any swapping.
        If buffer.Data(52) <> 0 And buffer.Data(55) <> 0 Then
            Return
        End If
        If buffer.Data(48) <> 0 And buffer.Data(51) <> 0 Then
            Return
        End If
#End Region

#Region "Check a bunch of variables"
        ' Offsets 52, 48, 56, 44 and 184 are the ones VolumeGeometry maps as chunk bytes, block
        ' bytes, chunk count, group count and min blocks, so go by the offsets rather than the
        ' local names. This region screens the raw sector with the same rules before it is
        ' marshalled.
        Dim sectorsPerTrack As UInteger = SwapUInt32(BitConverter.ToUInt32(buffer.Data, 52))
        If sectorsPerTrack = 0UL Then
            Return
        End If
        ' A multiple of 512 keeps the later \ 512 conversion to ChunkBlocks exact.
        If sectorsPerTrack Mod 512 <> 0 Then
            Return
        End If

        Dim sectorsPerCylinder As UInteger = SwapUInt32(BitConverter.ToUInt32(buffer.Data, 48))
        If sectorsPerCylinder = 0UL Then
            Return
        End If
        If sectorsPerCylinder Mod 512 <> 0 Then
            Return
        End If

        Dim cylindersPerPartition As UInteger = SwapUInt32(BitConverter.ToUInt32(buffer.Data, 56))
        ' These two caps hold the product below to at most 1,048,576 × 1024 = 2^30, inside
        ' UInteger range; the Try still turns any failure of the multiplication into a rejection.
        If sectorsPerTrack > (1024 * 1024) Then
            Return
        End If
        If cylindersPerPartition > 1024 Then
            Return
        End If

        Try
            ' Same rule as the chunk check in IsGeometryValid: chunk count 8 times chunk bytes
            ' 1024 gives 8192, so 8192 at offset 48 passes and 16384 fails.
            If sectorsPerCylinder <> (cylindersPerPartition * sectorsPerTrack) Then
                Return
            End If
        Catch
            Return
        End Try

        Dim groupsPerPartition As UInteger = SwapUInt32(BitConverter.ToUInt32(buffer.Data, 44))
        ' Group count and min blocks below 2 are rejected here, as IsGeometryValid would reject
        ' them after marshalling.
        If groupsPerPartition < 2 Then
            Return
        End If

        Dim numberOfPartitions As UInteger = SwapUInt32(BitConverter.ToUInt32(buffer.Data, 184))
        If numberOfPartitions < 2 Then
            Return
        End If
#End Region

        ' 2048 bytes are read because the geometry layout reaches offset 1372, past a single
        ' 512-byte sector.
        Dim bootData As Byte() = GlobalState.ActiveHost.ReadBytes(offset, 0, 2048, buffer)
        AppState.ReadStruct(bootData, 0UI, CUInt(Marshal.SizeOf(_geometry)), _geometry)

        If _geometry.IsGeometryValid Then
            DebugLog.WriteLine(StringTable.GetString(-1732795377))
            DebugLog.WriteLine(StringTable.GetString(-1732795298) & _geometry.StartSector)
            DebugLog.WriteLine(StringTable.GetString(-1732795323) & _geometry.GetCylinders())
            DebugLog.WriteLine(StringTable.GetString(-1732795221) & _geometry.GetTracksPerCylinder().ToString(StringTable.GetString(-1732795245)))
            DebugLog.WriteLine(StringTable.GetString(-1732795256) & _geometry.GetBytesPerBlock())
            DebugLog.WriteLine(StringTable.GetString(-1732795156) & _geometry.GetHeadCount())
            DebugLog.WriteLine(StringTable.GetString(-1732795178) & _geometry.GetSectorsPerTrack())
            DebugLog.WriteLine(StringTable.GetString(-1732795197) & _geometry.GroupCount)
            DebugLog.WriteLine(StringTable.GetString(-1732795095) & _geometry.GetMaxSize())
            DebugLog.WriteLine(StringTable.GetString(-1732795116) & _geometry.TotalBlocks)
            DebugLog.WriteLine(StringTable.GetString(-1732795133) & _geometry.GetChunkCount())
            DebugLog.WriteLine(StringTable.GetString(-1732795032) & _geometry.GetAlignment())
            DebugLog.WriteLine(StringTable.GetString(-1732795058) & _geometry.MaxSectors)
            DebugLog.WriteLine(StringTable.GetString(-1732794954) & _geometry.MinBlocks)
            ' The size shown is GetMaxSize × TotalBlocks × 512, the larger size field times the
            ' block bytes: 1000 with 8192-byte blocks (TotalBlocks 16) shows 8,192,000 bytes.
            ListViewHelper.ShowStatus(StringTable.GetString(-1732794980), offset, AppState.FormatSize(_geometry.GetMaxSize() * _geometry.TotalBlocks * 512L), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

#Region "Label coordinates"
            ' Both positions are the field at 12 (or 16) minus StartSector, scaled by ChunkBlocks
            ' and added to offset. With StartSector 16, GetCylinders 24 and ChunkBlocks 2,
            ' labelOffset is offset + 16.
            Dim labelOffset As Long = (0 - _geometry.StartSector + _geometry.GetCylinders()) * _geometry.ChunkBlocks + offset
            Dim dataOffset As Long = (0 - _geometry.StartSector + _geometry.GetHeadCount()) * _geometry.ChunkBlocks + offset
#End Region

            ' One buffer is reused for every probe, and ReadStruct refills _primaryHeader from its
            ' start each time.
            Dim partitionSectorBuff As AppInfo.SectorBuffer = AppInfo.EmptyBuffer
            GlobalState.ActiveHost.TryReadBlock(labelOffset, partitionSectorBuff)
            AppState.ReadStruct(partitionSectorBuff.Data, 0UI, CUInt(Marshal.SizeOf(_primaryHeader)), _primaryHeader)

#Region "Is this a group header?"
            ' Three places are tried in order: labelOffset, then offset + GetBytesPerBlock, then
            ' offset + GetCylinders × TotalBlocks. The first whose swapped magic matches is kept;
            ' if none matches, the candidate is dropped before anything is reported or queued.
            If Not _primaryHeader.IsValidMagic() Then
                GlobalState.ActiveHost.TryReadBlock(offset + _geometry.GetBytesPerBlock(), partitionSectorBuff)
                AppState.ReadStruct(partitionSectorBuff.Data, 0UI, CUInt(Marshal.SizeOf(_primaryHeader)), _primaryHeader)
                If Not _primaryHeader.IsValidMagic() Then
                    GlobalState.ActiveHost.TryReadBlock(offset + _geometry.GetCylinders() * _geometry.TotalBlocks, partitionSectorBuff)
                    AppState.ReadStruct(partitionSectorBuff.Data, 0UI, CUInt(Marshal.SizeOf(_primaryHeader)), _primaryHeader)
                    If Not _primaryHeader.IsValidMagic() Then
                        Return
                    End If
                End If
            End If
#End Region

            FileDiagnostics.ReportObject(FileEnums.FileType.AnyObject, offset)
            Dim partitionStart As Long = 0

#Region "Cylinder groups"
            ' For this format, group g sits at sector Stride × g + (g And Not mask) ×
            ' GetBytesPerBlock + StartSector, with GetTracksPerCylinder as the mask. Putting the
            ' header's total-sectors value in for g and subtracting that group's position from
            ' offset gives partitionStart.
            If _geometry.GetFormatCode() = 72020UI Then
                ' Clears the mask bits of the group index: with a mask of 15, group 37 gives 32.
                Dim groupCycle As Long = _primaryHeader.GetTotalSectors() And Not _geometry.GetTracksPerCylinder()
                partitionStart = offset - _geometry.ChunkBlocks * (_geometry.GetStride() * _primaryHeader.GetTotalSectors() + _geometry.GetBytesPerBlock() * groupCycle + _geometry.StartSector)
                DebugLog.WriteFormatted(StringTable.GetString(-1732794884), _primaryHeader.GetTotalSectors(), offset, partitionStart, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                For group As Long = 0 To _geometry.GroupCount - 1
                    Dim groupBase As Long = _geometry.GetStride() * group
                    Dim cycle As Long = group And Not _geometry.GetTracksPerCylinder()
                    ' With Stride 2048, mask 7, GetBytesPerBlock 32, StartSector 16 and group 9:
                    ' 18432 + 8 × 32 + 16 = 18704 sectors, placed at 37408 + partitionStart once
                    ' scaled by ChunkBlocks 2.
                    Dim groupSector As Long = groupBase + cycle * _geometry.GetBytesPerBlock() + _geometry.StartSector
                    Dim groupPosition As Long = groupSector * _geometry.ChunkBlocks + partitionStart
                    ' Positions grow with the group number, so the first one past the host
                    ' capacity ends the loop.
                    If groupPosition > GlobalState.ActiveHost.Capacity Then
                        Exit For
                    End If
                    BlockWriter.QueueSector(groupPosition)
                Next
                ' Called only after the loop, so all of this candidate's group positions are
                ' queued before they are released.
                CommitBlocks()
            ElseIf _geometry.GetFormatCode() = 424935705UI Then
                ' This format has no shifted term: with Stride 4096, StartSector 32, ChunkBlocks 4
                ' and header index 3, partitionStart is offset − 4 × (12288 + 32). Every group is
                ' queued, with no capacity check.
                partitionStart = offset - _geometry.ChunkBlocks * (_geometry.GetStride() * _primaryHeader.GetTotalSectors() + _geometry.StartSector)
                DebugLog.WriteFormatted(StringTable.GetString(-1732794884), _primaryHeader.GetTotalSectors(), offset, partitionStart, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                For group As Long = 0 To _geometry.GroupCount - 1
                    Dim groupBase As Long = _geometry.GetStride() * group
                    Dim groupSector As Long = groupBase + _geometry.StartSector
                    Dim groupPosition As Long = groupSector * _geometry.ChunkBlocks + partitionStart
                    BlockWriter.QueueSector(groupPosition)
                Next
                CommitBlocks()
            End If
#End Region

#Region "Backup superblock"
            ' Only a header taken as group 0 triggers this probe at offset − 16 + StartSector ×
            ' ChunkBlocks. If that sector also marshals into a valid geometry, this candidate
            ' stops before its record area is read.
            If _primaryHeader.GetTotalSectors() = 0 Then
                Dim backupBase As Long = offset - 16
                Dim backupOffset As Long = backupBase + _geometry.StartSector * _geometry.ChunkBlocks
                Dim backupLabelSectorBuffer As Byte() = GlobalState.ActiveHost.ReadBytes(backupOffset, 0, 2048, buffer)
                AppState.ReadStruct(backupLabelSectorBuffer, 0UI, CUInt(Marshal.SizeOf(_backupGeometry)), _backupGeometry)
                If _backupGeometry.IsGeometryValid Then
                    Return
                End If
            End If
#End Region

            ' The record area is MinBlocks entries of BlockLength bytes (128 or 256 by format
            ' code), for example 4096 × 128 = 524,288 bytes. MinBlocks above 1,048,576 is
            ' rejected, which keeps the CInt below within range: 1,048,576 × 256 = 268,435,456.
            Dim VBRSize As Long = _geometry.MinBlocks * _geometry.BlockLength
            Dim maxVBRSize As Long = _geometry.BlockLength * 1024 * 1024
            If VBRSize > maxVBRSize Then
                Return
            End If
            Dim buff As Byte() = GlobalState.ActiveHost.ReadBytes(dataOffset, 0, CInt(VBRSize), Nothing)
            ' The group index from the header and partitionStart go along with the area, the same
            ' values the group positions above were built from.
            ReadInodeTable(dataOffset, buff, _labelTable, _geometry, CInt(_primaryHeader.GetTotalSectors()), partitionStart)
        End If
    End Sub

    Protected Overrides ReadOnly Property BaseOffset As Long
        Get
            Return 0L
        End Get
    End Property

    ''' <summary>Reset: the overlays are refilled for every candidate, so nothing is kept between scans.</summary>
    Protected Overrides Sub ReportLabel()
    End Sub

    ''' <summary>Lets the scan read the group positions just queued, lowest first.</summary>
    Private Sub CommitBlocks()
        BlockWriter.Finish()
    End Sub

#Region "UFS"
#Region "Group header"
    ''' <summary>
    ''' Maps the first 120 bytes of a group header by explicit offsets. Fields hold the bytes as
    ''' stored, and only the magic, total-sectors and block-size values are exposed, each through
    ''' the subclass's SwapUInt32.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Protected MustInherit Class VolumeHeader

#Region "Magic values"
        <FieldOffset(0)> Private magic1 As Integer
        <FieldOffset(4)> Private magicSignature_ As UInteger
        <FieldOffset(8)> Private magic2 As Integer
        <FieldOffset(12)> Private totalSectors_ As UInteger
#End Region

        <FieldOffset(16)> Private diskType As Short
        <FieldOffset(18)> Private volumeName_ As Short

        <FieldOffset(20)> Private partitionLabel As Integer
#Region "Disk size"
        <FieldOffset(32)> Private blockSize_ As UInteger
        <FieldOffset(40)> Private volumeSize_ As Integer
        <FieldOffset(44)> Private trackSize As Integer
        <FieldOffset(48)> Private cylinderSize As Integer
#End Region

#Region "Min and max partition"
        <FieldOffset(84)> Private minimumPartitionSize As Integer
        <FieldOffset(88)> Private maximumPartitionSize As Integer
#End Region

#Region "Partition table length/offset"
        <FieldOffset(92)> Private boot0OffsetTable As Integer
        <FieldOffset(96)> Private boot1OffsetTable As Integer

        <FieldOffset(100)> Private sectorOffsetBoot0Table As Integer
        <FieldOffset(104)> Private sectorOffsetBoot1Table As Integer

        <FieldOffset(108)> Private trackOffsetOfBoot10Table As Integer
        <FieldOffset(112)> Private trackOffsetOfBoot1Table As Integer
        <FieldOffset(116)> Private numberOfTracks As Integer
#End Region

#Region "Endianness"
        Protected MustOverride Function SwapUInt32(ByVal value As UInteger) As UInteger
#End Region

#Region "Constructors"
        Protected Sub New()
        End Sub
#End Region

#Region "Signature checking"
        Private Function GetMagic() As UInteger
            Return SwapUInt32(magicSignature_)
        End Function

        Friend Function GetTotalSectors() As Long
            Return SwapUInt32(totalSectors_)
        End Function

        Friend Function GetBlockSize() As UInteger
            Return SwapUInt32(blockSize_)
        End Function

        Friend Function IsValidMagic() As Boolean
            ' The comparison is made after swapping, so the subclass's byte order decides which
            ' stored byte order matches.
            If GetMagic() <> 590421UL Then
                Return False
            End If
            Return True
        End Function
#End Region
    End Class
#End Region

#Region "UFS Superblock"
    ''' <summary>
    ''' Maps a superblock up to offset 1376 by explicit offsets; each getter swaps its raw field
    ''' through the subclass, so the same layout reads either byte order.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Protected MustInherit Class VolumeGeometry
        Inherits IVolumeGeometry

        <FieldOffset(8)> Private startSector_ As UInteger
        <FieldOffset(12)> Private cylinders_ As UInteger
        <FieldOffset(16)> Private headCount_ As UInteger
        <FieldOffset(20)> Private sectorsPerTrack_ As UInteger
        <FieldOffset(24)> Private bytesPerBlock_ As UInteger
        <FieldOffset(28)> Private tracksPerCylinder_ As UInteger
        <FieldOffset(36)> Private legacySize_ As UInteger
        <FieldOffset(40)> Private dataSize_ As UInteger
        <FieldOffset(44)> Private groupCount_ As UInteger
        <FieldOffset(48)> Private blockBytes_ As UInteger
        <FieldOffset(52)> Private chunkBytes_ As UInteger
        <FieldOffset(56)> Private chunkCount_ As UInteger
        <FieldOffset(160)> Private maxSectors_ As UInteger
        <FieldOffset(184)> Private minBlocks_ As UInteger
        <FieldOffset(188)> Private stride_ As UInteger
        <FieldOffset(1080)> Private fullSize_ As Long
        <FieldOffset(1324)> Private alignment_ As Integer
        <FieldOffset(1372)> Private formatCode_ As UInteger

        Protected MustOverride Function SwapUInt16(ByVal value As UShort) As UShort
        Protected MustOverride Function SwapUInt32(ByVal value As UInteger) As UInteger
        Protected MustOverride Function SwapUInt64(ByVal value As ULong) As ULong
        Protected MustOverride Function SwapInt32(ByVal value As Integer) As Integer
        Protected MustOverride Function SwapInt64(ByVal value As Long) As Long

        Protected Sub New()
        End Sub

        Friend Overrides ReadOnly Property BlockLength As Integer
            Get
                ' Serves as the entry size for the record area read in ParseVolumeImage. Unknown
                ' format codes fall back to 128, though IsGeometryValid has already refused them
                ' by then.
                If GetFormatCode() = 72020UI Then
                    Return 128
                End If
                If GetFormatCode() = 424935705UI Then
                    Return 256
                End If
                Return 128
            End Get
        End Property

        Friend Overrides ReadOnly Property StartSector As Long
            Get
                Return SwapUInt32(startSector_)
            End Get
        End Property

        Friend Function GetCylinders() As UInteger
            Return SwapUInt32(cylinders_)
        End Function

        Friend Function GetHeadCount() As UInteger
            Return SwapUInt32(headCount_)
        End Function

        Friend Function GetSectorsPerTrack() As UInteger
            Return SwapUInt32(sectorsPerTrack_)
        End Function

        Friend Function GetBytesPerBlock() As UInteger
            Return SwapUInt32(bytesPerBlock_)
        End Function

        Friend Function GetTracksPerCylinder() As UInteger
            Return SwapUInt32(tracksPerCylinder_)
        End Function

        Private Function GetLegacySize() As Long
            Return SwapUInt32(legacySize_)
        End Function

        Private Function GetDataSize() As UInteger
            Return SwapUInt32(dataSize_)
        End Function

        Friend Overrides ReadOnly Property GroupCount As Long
            Get
                Return SwapUInt32(groupCount_)
            End Get
        End Property

        Private Function GetBlockBytes() As UInteger
            Return SwapUInt32(blockBytes_)
        End Function

        Friend Overrides ReadOnly Property TotalBlocks As Long
            Get
                ' Sectors per block: 8192 block bytes give 16. Any remainder would be dropped,
                ' which is why the block bytes must be a multiple of 512.
                Return GetBlockBytes() \ 512
            End Get
        End Property

        Protected Function GetChunkBytes() As UInteger
            Return SwapUInt32(chunkBytes_)
        End Function

        Friend Overrides ReadOnly Property ChunkBlocks As Long
            Get
                ' Sectors per chunk, the unit in which group positions and slot numbers are
                ' scaled: 1024 chunk bytes give 2.
                Return GetChunkBytes() \ 512
            End Get
        End Property

        Friend Function GetChunkCount() As UInteger
            Return SwapUInt32(chunkCount_)
        End Function

        Friend Overrides ReadOnly Property MaxSectors As Long
            Get
                Return SwapUInt32(maxSectors_)
            End Get
        End Property

        Friend Overrides ReadOnly Property MinBlocks As Long
            Get
                Return SwapUInt32(minBlocks_)
            End Get
        End Property

        Friend Function GetStride() As Long
            Return SwapUInt32(stride_)
        End Function

        Private Function GetFullSize() As Long
            Return SwapInt64(fullSize_)
        End Function

        Friend Function GetAlignment() As Integer
            Return SwapInt32(alignment_)
        End Function

        Friend Function GetFormatCode() As UInteger
            Return SwapUInt32(formatCode_)
        End Function

        Friend Function GetMaxSize() As Long
            ' Either size field may be the larger one, so the log and the status size use
            ' whichever is bigger.
            Return Math.Max(GetLegacySize(), GetFullSize())
        End Function

        Friend Overrides ReadOnly Property IsGeometryValid As Boolean
            Get
                Try
                    ' Only the two known format codes are accepted; every later step branches on
                    ' them.
                    If GetFormatCode() <> 72020UI And GetFormatCode() <> 424935705UI Then
                        Return False
                    End If
                    ' A zero chunk size skips this test. A product too big for UInteger, such as
                    ' 65536 × 65536, throws and is caught below as False.
                    If GetChunkBytes() > 0 AndAlso GetChunkBytes() * GetChunkCount() <> GetBlockBytes() Then
                        Return False
                    End If
                    If GetBlockBytes() Mod 512 <> 0 Then
                        Return False
                    End If
                    If GroupCount < 2 Then
                        Return False
                    End If
                    If MinBlocks < 2 Then
                        Return False
                    End If
                    ' At least one of the two size fields must be set.
                    If GetLegacySize() = 0 And GetFullSize() = 0 Then
                        Return False
                    End If
                    ' When both are set and the legacy value is under 2^30, they must agree: 1000
                    ' and 1000 pass, 1000 and 2000 fail. From 2^30 up they may differ.
                    If GetLegacySize() > 0 And GetFullSize() > 0 And GetLegacySize() < 1073741824D And GetFullSize() <> GetLegacySize() Then
                        Return False
                    End If
                    ' Only 2 and −1 are accepted after swapping.
                    If GetAlignment() <> 2 And GetAlignment() <> -1 Then
                        Return False
                    End If
                    Return True
                Catch
                    Return False
                End Try
            End Get
        End Property
    End Class
#End Region

#Region "Label table"
    ''' <summary>
    ''' One on-disk record, laid out by explicit offsets: flags, a size, a timestamp, 12 direct
    ''' slots at 40 and 3 indirect slots at 88. IsLabelValid screens a record, and ProcessSector
    ''' turns its slots into sector runs.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Friend MustInherit Class LabelTable
        Inherits ILabelDescriptor

        <FieldOffset(0)> Private flags_ As UShort
        <FieldOffset(2)> Private extraFlags_ As UShort
        <FieldOffset(8)> Private totalSize_ As Long
        <FieldOffset(104)> Private serialNumber_ As ULong
        <FieldOffset(24)> Private timestamp_ As Integer
        <FieldOffset(28)> Private reserved_ As UInteger
        <FieldOffset(40)> <MarshalAs(UnmanagedType.ByValArray, SizeConst:=12, ArraySubType:=UnmanagedType.U4)> Private primarySlots_ As UInteger()
        <FieldOffset(88)> <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3, ArraySubType:=UnmanagedType.U4)> Private secondarySlots_ As UInteger()

        Protected MustOverride Function SwapUInt16(ByVal value As UShort) As UShort
        Protected MustOverride Function SwapInt32(ByVal value As Integer) As Integer
        Protected MustOverride Function SwapInt64(ByVal value As Long) As Long
        Protected MustOverride Function SwapUInt64(ByVal value As ULong) As ULong

        Protected Sub New()
            ' Allocates the arrays with the same lengths as the MarshalAs SizeConst values, so the
            ' slot getters have 12 and 3 entries to index.
            primarySlots_ = New UInteger(11) {}
            secondarySlots_ = New UInteger(2) {}
        End Sub

        Private Function GetFlags() As UShort
            Return SwapUInt16(flags_)
        End Function

        Friend Overrides ReadOnly Property IsBootable As Boolean
            Get
                ' Tests bit 0x4000 of the swapped flags.
                Return (GetFlags() And 16384) <> 0
            End Get
        End Property

        Private Function GetExtraFlags() As UShort
            Return SwapUInt16(extraFlags_)
        End Function

        Friend Overrides ReadOnly Property HasNoExtraFlags As Boolean
            Get
                Return GetExtraFlags() = 0
            End Get
        End Property

        Friend Overrides ReadOnly Property TotalSize As Long
            Get
                Return SwapInt64(totalSize_)
            End Get
        End Property

        Friend Function GetSerialNumber() As ULong
            Return SwapUInt64(serialNumber_)
        End Function

        Friend Overrides ReadOnly Property Timestamp As DateTime
            Get
                ' The stored value is read as signed 32-bit seconds since the Unix epoch and then
                ' shown in local time.
                Return AppState.UtcToLocal(AppState.FromUnixTime(SwapInt32(timestamp_)))
            End Get
        End Property

        Friend Overrides ReadOnly Property CreatedTime As DateTime
            Get
                ' The record has one time field, so the created and modified times both return it.
                Return Timestamp
            End Get
        End Property

        Friend Overrides ReadOnly Property ModifiedTime As DateTime
            Get
                Return Timestamp
            End Get
        End Property

        Friend Overrides ReadOnly Property GetPrimarySlot(ByVal index As Integer) As Long
            Get
                ' Out-of-range indexes fail the asserts before the array access.
                Trace.Assert(index >= 0)
                Trace.Assert(index <= UBound(primarySlots_))
                Return SwapUInt32(primarySlots_(index))
            End Get
        End Property

        Friend Overrides ReadOnly Property GetSecondarySlot(ByVal index As Integer) As Long
            Get
                Trace.Assert(index >= 0)
                Trace.Assert(index <= UBound(secondarySlots_))
                Return SwapUInt32(secondarySlots_(index))
            End Get
        End Property

        Friend Overrides ReadOnly Property SlotCount As UInteger
            Get
                ' Drives the direct-slot loops. The three indirect slots are counted by fixed
                ' loops instead.
                Return 12UI
            End Get
        End Property

        Friend Overrides ReadOnly Property IsLabelValid As Boolean
            Get
                ' The size must lie in 1 .. 2^46 bytes.
                If TotalSize <= 0 Then
                    Return False
                End If
                If TotalSize > 70368744177664L Then
                    Return False
                End If
                ' Slots must be filled from the front: 5, 0, 7 fails at i = 1, because a nonzero
                ' slot follows an empty one.
                For i As Integer = 0 To CInt(SlotCount - 2)
                    If GetPrimarySlot(i) = 0 And GetPrimarySlot(i + 1) <> 0 Then
                        Return False
                    End If
                Next
                For j As Integer = 0 To 1
                    If GetSecondarySlot(j) = 0 And GetSecondarySlot(j + 1) <> 0 Then
                        Return False
                    End If
                Next
                ' An indirect slot may only be set once all 12 direct slots are set.
                If GetPrimarySlot(CInt(SlotCount - 1)) = 0 And GetSecondarySlot(0) <> 0 Then
                    Return False
                End If
                For k As Integer = 0 To CInt(SlotCount - 1)
                    ' Slots may exceed the host capacity by up to 10%: with a capacity of
                    ' 1,000,000, a slot of 1,100,000 passes and 1,100,001 fails.
                    If GetPrimarySlot(k) > GlobalState.ActiveHost.Capacity * 1.1 Then
                        Return False
                    End If
                Next
                For m As Integer = 0 To 2
                    If GetSecondarySlot(m) > GlobalState.ActiveHost.Capacity * 1.1 Then
                        Return False
                    End If
                Next
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The record's blocks into descriptor, in file order: the 12 direct slots, then the single,
        ''' double and triple indirect blocks. A slot counts fragments from the partition start at
        ''' position and names one whole block; the first empty slot ends the list.
        ''' </summary>
        Friend Overrides Sub ProcessSector(ByVal descriptor As SectorDescriptor, ByVal position As Long)
            ' Rounds the size up to whole blocks: with 8192-byte blocks (TotalBlocks 16), a size
            ' of 20000 gives (20000 + 8191) \ 8192 = 3.
            Dim remaining As Long = (TotalSize + descriptor.Geometry.TotalBlocks * 512 - 1) \ (descriptor.Geometry.TotalBlocks * 512)
            For i As Integer = 0 To CInt(SlotCount - 1)
                If Not AddBlocks(descriptor, position, GetPrimarySlot(i), 0, remaining) Then Return
            Next
            For level As Integer = 1 To 3
                If Not AddBlocks(descriptor, position, GetSecondarySlot(level - 1), level, remaining) Then Return
            Next
        End Sub

        ''' <summary>
        ''' Adds a block (level 0) or the blocks an indirect block of this level names, while the
        ''' file has blocks left. False once the list ends.
        ''' </summary>
        Private Function AddBlocks(ByVal descriptor As SectorDescriptor, ByVal position As Long, ByVal block As Long, ByVal level As Integer, ByRef remaining As Long) As Boolean
            ' Ending on a zero block or on no blocks left is what stops ProcessSector once the
            ' file is covered.
            If remaining <= 0 OrElse block = 0 Then Return False
            Dim blockSectors As Long = descriptor.Geometry.TotalBlocks
            ' Slot numbers count chunks: block 100 with ChunkBlocks 2 and position 5000 is sector
            ' 5200.
            Dim sector As Long = position + block * descriptor.Geometry.ChunkBlocks
            If level = 0 Then
                remaining -= 1
                Dim runs As List(Of Long()) = descriptor.Runs
                ' Each run is {start, length} in sectors. A block that starts where the last run
                ' ends extends it, so (1000, 16) followed by sector 1016 becomes (1000, 32).
                If runs.Count > 0 AndAlso runs(runs.Count - 1)(0) + runs(runs.Count - 1)(1) = sector Then
                    runs(runs.Count - 1)(1) += blockSectors
                Else
                    descriptor.AddRun(sector, blockSectors)
                End If
                Return True
            End If
            ' An indirect block is read whole and taken as swapped UInt32 entries, each one level
            ' lower: 8192 bytes hold 2048 entries.
            Dim slots As Byte() = GlobalState.ActiveHost.ReadBytes(sector, 0, CInt(blockSectors * 512), Nothing)
            For i As Integer = 0 To slots.Length \ 4 - 1
                ' A False from any depth propagates up, so the first empty entry or the last
                ' needed block ends every level and ProcessSector.
                If Not AddBlocks(descriptor, position, SwapUInt32(BitConverter.ToUInt32(slots, i * 4)), level - 1, remaining) Then Return False
            Next
            Return True
        End Function
    End Class
#End Region
#End Region
End Class
