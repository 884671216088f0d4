' Recognises a big-endian volume from its header in the first 4000 sectors, then reads B-tree leaf
' nodes found elsewhere on the disk to rebuild folders, files and each file's data-fork extents.
' ScanSectors is the entry point. A valid header sets the first data sector and sectors per
' cluster, then marks the header's two extent tables as blank ranges. Any other sector goes
' through GetBlocksForSector to ReadInvalidSector, which splits each leaf record into key and data
' and passes it to the catalog reader or the extents-overflow reader. Overflow extents seen before
' their file's catalog record wait in pendingExtents until that record arrives, and Reset clears
' both per-scan maps.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices

Module DiskLayout

    ''' <summary>
    ''' Copies Marshal.SizeOf(table) bytes, 12 for this layout, from data at offset into a new
    ''' table. Every extent read in this module goes through this function, whether from a raw
    ''' record, a sector buffer or a reserved byte array.
    ''' </summary>
    Private Function ReadRangeTable(ByVal data As Byte(), ByVal offset As Integer) As ClusterRangeTable
        Dim table As New ClusterRangeTable
        AppState.ReadStruct(data, CUInt(offset), CUInt(Marshal.SizeOf(table)), table)
        Return table
    End Function


    ''' <summary>
    ''' The scanner keeps state across calls to ScanSectors: the geometry set by a valid header, and
    ''' the two maps that join catalog records with overflow extents arriving in any order.
    ''' </summary>
    Friend NotInheritable Class SectorScanner
        Inherits ScanBase

        ''' <summary>
        ''' Scratch layouts that are overwritten by every record read; no value in them outlives the
        ''' record being handled.
        ''' </summary>
        Private nodeRecord As New CheckRecord
        Private masterRecord As New BootRecord
        Private header As New VolumeHeader
        ''' <summary>
        ''' Maps a file id to its CacheKey, so a file named by several records gets one key and one
        ''' run list.
        ''' </summary>
        Private fileKeys As New Dictionary(Of Long, CacheKey)
        ''' <summary>
        ''' Holds overflow extents whose file id has no key yet, each as {first file block, start
        ''' block, length}, until the file's catalog record claims them.
        ''' </summary>
        Private pendingExtents As New Dictionary(Of Long, List(Of Long()))
        Private Shared ReadOnly MacRoman As System.Text.Encoding = System.Text.Encoding.GetEncoding(10000)

        Public Sub New()
            SetFileSystemType(FileSystemDefs.FsType.Hfs)

            Dim i As Long
            Dim counts As List(Of Long)
            ' Candidate cluster counts lie between a fifth and five times the disk size, divided
            ' by 65536 and clamped to 1..32768. For example, a size of 6,553,600 gives 1,310,720 /
            ' 65536 = 20 and 32,768,000 / 65536 = 500, so counts 20 through 500 are set.
            Dim minSize As Double = GlobalState.Geometry.GetDiskSize() / 5.0
            Dim maxSize As Double = GlobalState.Geometry.GetDiskSize() * 5.0
            Dim lowestCount As Long = CLng(Math.Floor(minSize / 65536.0))
            Dim highestCount As Long = CLng(Math.Ceiling(maxSize / 65536.0))
            counts = New List(Of Long)
            For i = Math.Max(1L, lowestCount) To CLng(Math.Min(32768.0, CDbl(highestCount)))
                counts.Add(i)
            Next
            GuessSpec.SetClusterCounts(counts)
        End Sub


        ''' <summary>
        ''' One extent of a file's data fork: length allocation blocks from block offset, holding the
        ''' file's blocks from block position on. Runs stay in file order; one already known is skipped.
        ''' </summary>
        Private Sub ReadRawSector(ByVal key As CacheKey, ByVal offset As UInteger, ByVal length As UInteger, ByVal position As Long)
            ' Sums the lengths of the known runs in blocks (run sectors divided by
            ' SectorsPerCluster) until reaching position. With 4 sectors per block and runs of 8
            ' and 12 sectors, the total is 5 blocks: position 5 appends, position 2 stops inside
            ' the list and is ignored as known, and position 7 is ignored as a gap.
            Dim runs As List(Of Long()) = key.DataLocation.Runs
            Dim index As Integer = 0
            Dim block As Long = 0
            While index < runs.Count AndAlso block < position
                block += runs(index)(1) \ SectorsPerCluster()
                index += 1
            End While
            ' A run is added only when it starts exactly where the known runs end, so the run list
            ' always stays contiguous and in file order.
            If block <> position OrElse index < runs.Count Then Return
            key.DataLocation.AddRun(FindStartSectorOf(offset), length * SectorsPerCluster())
        End Sub

        ''' <summary>
        ''' A catalog leaf record: data1 is the key (length, reserved, parent folder id, name as a
        ''' length byte and Mac Roman text), data2 the record, position its byte offset on the disk.
        ''' </summary>
        Private Sub ReadRawSector(ByVal data1() As Byte, ByVal data2() As Byte, ByVal position As Long)
            ' The key must hold the 7 fixed bytes plus the name length given in byte 6; a shorter
            ' key is dropped before any field is read.
            If data1.Length < 7 OrElse 7 + data1(6) > data1.Length Then Return
            Dim parentId As Long = AppState.SwapUInt32(BitConverter.ToUInt32(data1, 2))
            Dim name As String = AppState.DecodeText(data1, 7, data1(6), MacRoman)
            ' The volume's root folder (id 2, parent 1) is this driver's root (id 0).
            If parentId = 2 Then parentId = 0
            ' Byte 0 of the record picks the kind: 1 is read as a folder record and 2 as a file
            ' record, and any other value is ignored.
            Select Case data2(0)
                Case 1
                    If data2.Length < 70 Then Return
                    AppState.ReadStruct(data2, 0UI, CUInt(Marshal.SizeOf(nodeRecord)), nodeRecord)
                    ' A folder id of 0, 1 or 2 is rejected, so the folder cannot collide with the
                    ' driver's root (0) or the ids mapped onto it.
                    If Not nodeRecord.HasValidCounts() OrElse nodeRecord.GetRecordSize() <= 2 Then Return
                    Dim folder As FoundFolders.ExplorerItem = GetFolder(nodeRecord.GetRecordSize())
                    folder.SetDisplayName(name)
                    folder.SetParentFolder(GetFolder(parentId))
                Case 2
                    If data2.Length < 102 Then Return
                    AppState.ReadStruct(data2, 0UI, CUInt(Marshal.SizeOf(masterRecord)), masterRecord)
                    If Not masterRecord.IsValid() Then Return
                    ' The file id comes from offset 20 of the record. It is the key into fileKeys
                    ' and pendingExtents, and it must match the file id in overflow keys for their
                    ' extents to join this file.
                    Dim fileId As Long = masterRecord.GetSectorCount()
                    Dim key As CacheKey = Nothing
                    ' The first record for an id creates the key with an empty run list and
                    ' registers one found file system; a later record for the same id only updates
                    ' the key's name, size, times and parent.
                    If Not fileKeys.TryGetValue(fileId, key) Then
                        key = New CacheKey(FileSystemDefs.FsType.Hfs)
                        key.DataLocation = New SectorRuns.SectorRequest()
                        fileKeys.Add(fileId, key)
                        FsRegistry.AddFound(FileSystemDefs.FsType.Hfs)
                    End If
                    key.SetDisplayName(name)
                    key.SetSize(masterRecord.GetPartitionSize())
                    ' Dates count seconds from 1 January 1904.
                    key.CreationTime = New ItemTimes.ClusterRange(New Date(1904, 1, 1).AddSeconds(masterRecord.GetFreeCount()), position)
                    key.LastWriteTime = New ItemTimes.ClusterRange(New Date(1904, 1, 1).AddSeconds(masterRecord.GetTotalCount()), position)
                    key.SetParentFolder(GetFolder(parentId))
                    ' The first three extents of the data fork, then those the extents file held.
                    Dim table As ClusterRangeTable = ReadRangeTable(data2, 74)
                    ' fileBlock counts file blocks already covered, so each inline extent is added
                    ' at the position where the previous one ended.
                    Dim fileBlock As Long = 0
                    For i As Integer = 0 To ClusterRangeTable.GetEntryCount() - 1
                        If table.GetLength(i) <> 0 Then
                            ReadRawSector(key, CUInt(table.GetStartCluster(i)), CUInt(table.GetLength(i)), fileBlock)
                            fileBlock += table.GetLength(i)
                        End If
                    Next
                    Dim pending As List(Of Long()) = Nothing
                    If pendingExtents.TryGetValue(fileId, pending) Then
                        pendingExtents.Remove(fileId)
                        ' Pending extents are sorted by first file block, because ReadRawSector
                        ' drops any run that does not continue the list exactly.
                        pending.Sort(Function(a, b) a(0).CompareTo(b(0)))
                        For Each extent As Long() In pending
                            ReadRawSector(key, CUInt(extent(1)), CUInt(extent(2)), extent(0))
                        Next
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' An extents-overflow record: data1 is the key (length, fork type, file id, first file
        ''' block), data2 three extents. Data-fork extents go to the file, or wait for its record.
        ''' </summary>
        Private Sub ReadFoundSector(ByVal data1() As Byte, ByVal data2() As Byte)
            ' The key needs 8 bytes and a zero fork type in byte 1; the record needs room for
            ' three 4-byte extents.
            If data1.Length < 8 OrElse data1(1) <> 0 OrElse data2.Length < 12 Then Return
            Dim fileId As Long = AppState.SwapUInt32(BitConverter.ToUInt32(data1, 2))
            ' The first file block is a 16-bit big-endian value; it places the first extent of
            ' this record, and each later extent follows the one before it.
            Dim fileBlock As Long = AppState.SwapUInt16(BitConverter.ToUInt16(data1, 6))
            Dim table As ClusterRangeTable = ReadRangeTable(data2, 0)
            Dim key As CacheKey = Nothing
            ' When the file has no key yet, key stays Nothing and every extent of this record is
            ' queued instead of added.
            fileKeys.TryGetValue(fileId, key)
            For i As Integer = 0 To ClusterRangeTable.GetEntryCount() - 1
                If table.GetLength(i) <> 0 Then
                    If key IsNot Nothing Then
                        ReadRawSector(key, CUInt(table.GetStartCluster(i)), CUInt(table.GetLength(i)), fileBlock)
                    Else
                        ' Queued entries keep their computed file block, so the catalog reader can
                        ' sort them and append them in order.
                        If Not pendingExtents.ContainsKey(fileId) Then pendingExtents.Add(fileId, New List(Of Long()))
                        pendingExtents(fileId).Add(New Long() {fileBlock, table.GetStartCluster(i), table.GetLength(i)})
                    End If
                    fileBlock += table.GetLength(i)
                End If
            Next
        End Sub

        ''' <summary>
        ''' One B-tree node, checked by GetBlocksForSector; only a leaf (kind FF, height 1) is read.
        ''' Each record is split into key and data (the data starts on an even offset) and read as an
        ''' extents-overflow record (localval: the node holds some) or a catalog record.
        ''' </summary>
        Private Sub ReadInvalidSector(ByVal data As Byte(), ByVal localval As Boolean, ByVal position As Long)
            ' Byte 8 must be FF and byte 9 must be 1; any other node is left unread.
            If data(8) <> &HFF OrElse data(9) <> 1 Then Return
            Dim count As Integer = AppState.SwapUInt16(BitConverter.ToUInt16(data, 10))
            ' The offset table at the end of the node is read backwards and holds count + 1
            ' entries, where the last entry marks the end of the final record, so record i spans
            ' offsets(i) to offsets(i + 1).
            Dim offsets(count) As Integer
            For i As Integer = 0 To count
                offsets(i) = AppState.SwapUInt16(BitConverter.ToUInt16(data, data.Length - 2 * (i + 1)))
            Next
            For i As Integer = 0 To count - 1
                Dim start As Integer = offsets(i)
                Dim length As Integer = offsets(i + 1) - start
                ' The key length byte does not count itself, so 1 is added. The data then starts
                ' after the key rounded up to even length: a length byte of 6 gives keyLength 7
                ' and data at start + 8, and a length byte of 7 gives keyLength 8 and data also at
                ' start + 8.
                Dim keyLength As Integer = data(start) + 1
                Dim dataStart As Integer = start + ((keyLength + 1) And Not 1)
                If keyLength < 2 OrElse dataStart >= start + length Then Continue For
                Dim key(keyLength - 1) As Byte
                Array.Copy(data, start, key, 0, keyLength)
                Dim record(start + length - dataStart - 1) As Byte
                Array.Copy(data, dataStart, record, 0, record.Length)
                ' Only nodes flagged by GetBlocksForSector try the overflow test; every other
                ' record, and any record failing that test, is read as a catalog record at its
                ' byte position on the disk.
                If localval AndAlso IsAddHintData(data, start, length) Then
                    ReadFoundSector(key, record)
                Else
                    ReadRawSector(key, record, position + start)
                End If
            Next
        End Sub

        ''' <summary>Also forgets the files and waiting extents of the last scan.</summary>
        Friend Overrides Sub Reset()
            MyBase.Reset()
            fileKeys.Clear()
            pendingExtents.Clear()
        End Sub

        Friend Overrides Sub ScanSectors(ByVal sect As Long, ByVal sector As AppInfo.SectorBuffer)
            ' currentVolume holds the sector buffer for this whole call, and both the header
            ' checks and the extent tables read from it.
            currentVolume = sector

            Dim i As Integer
            Dim j As Integer
            Dim k As Long
            Dim lbas As List(Of Byte())
            Dim blk As Long
            Dim cnt As Long
            Dim treeBlk As Long
            Dim treeCnt As Long

            ' Only the first 4000 sectors are tried as a volume header; every later sector goes
            ' straight to the node path below.
            If sect < 4000 Then
                AppState.ReadStruct(currentVolume.Data, 0UI, CUInt(Marshal.SizeOf(header)), header)
                If header.IsValidVolume(currentVolume) Then

                    FileDiagnostics.ReportObject(FileEnums.FileType.AnyObject, sect)

                    DebugLog.WriteFormatted(StringTable.GetString(-1732789940), header.GetTotalSectors(), sect, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

                    ' The first data sector and sectors per cluster are set before any
                    ' FindStartSectorOf call in the loops below.
                    SetFirstDataSector(header.ConvertClusterToSector(sect))
                    SetSectorsPerCluster(header.GetTotalSectors())
                    ' A valid header ends the call after its extent tables are recorded, so a
                    ' header sector is never also read as a node.
                    scanComplete = True

                    ' Each non-empty extent of the table at offset 150 becomes a blank range of
                    ' its length times GetBlockCount sectors.
                    For i = 0 To ClusterRangeTable.GetEntryCount() - 1
                        If header.GetFatTable(currentVolume).GetLength(i) <> 0 Then
                            blk = FindStartSectorOf(header.GetFatTable(currentVolume).GetStartCluster(i))
                            cnt = header.GetFatTable(currentVolume).GetLength(i) * GetBlockCount()
                            DebugLog.WriteFormatted(StringTable.GetString(-1732789838), blk, cnt, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            BlockWriter.AddBlankRange(blk, cnt)
                        End If
                    Next

                    ' The table at offset 134 is treated the same way as the one at offset 150.
                    For j = 0 To ClusterRangeTable.GetEntryCount() - 1
                        If header.GetRootTable(currentVolume).GetLength(j) <> 0 Then
                            treeBlk = FindStartSectorOf(header.GetRootTable(currentVolume).GetStartCluster(j))
                            treeCnt = header.GetRootTable(currentVolume).GetLength(j) * GetBlockCount()
                            DebugLog.WriteFormatted(StringTable.GetString(-1732789870), treeBlk, treeCnt, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                            BlockWriter.AddBlankRange(treeBlk, treeCnt)
                        End If
                    Next

                    ' Finish is called once, after both tables have been added.
                    BlockWriter.Finish()
                    Return
                End If
            End If

            '
            ' Is it an internal HFS+ file structure?
            '
            runOffsets.Clear()

            Dim isFragmented As Boolean
            ' runOffsets is cleared just before this call and receives one byte offset for each
            ' block returned.
            lbas = GetBlocksForSector(sect, isFragmented, runOffsets)
            If lbas IsNot Nothing Then
                FileDiagnostics.ReportObject(FileEnums.FileType.AnyObject, sect)
                For k = 0 To lbas.Count - 1
                    ' The position passed on is the block's byte offset on disk: its run offset
                    ' plus sect times 512.
                    ReadInvalidSector(lbas(CInt(k)), isFragmented, runOffsets(CInt(k)) + sect * 512)
                Next
            End If
        End Sub


        ''' <summary>
        ''' An extents-overflow record is exactly 20 bytes, with a key length byte of 7: that is 8
        ''' key bytes (even, so no padding) plus 12 bytes for three extents, which matches the
        ''' minimum sizes ReadFoundSector checks.
        ''' </summary>
        Protected Overrides Function IsAddHintData(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean
            If data(offset) <> 7 Then Return False
            If length <> 20 Then Return False

            Return True
        End Function

        ''' <summary>
        ''' A file record of 102 bytes, laid out at fixed offsets with every multi-byte field
        ''' big-endian; the getters byte-swap the fields they return.
        ''' </summary>
        <StructLayout(LayoutKind.Explicit, CharSet:=CharSet.Ansi, Pack:=1, Size:=102)> _
        Friend NotInheritable Class BootRecord
            '
            ' Note this structure uses big endian (opposite of other little endian filesystems)
            '
            ' References:
            ' FTP://ftp.apple.com/developer/Technical_Publications/Mac_OS_Tech_Pubs/MacOS8.1/Technotes/tn/tn1106.html
            '
            <FieldOffset(0)> _
            Private Signature As Byte
            <FieldOffset(1)> _
            Private Signature2 As Byte
            <FieldOffset(2)> _
            Private SignatureMagic As Byte
            <FieldOffset(3)> _
            Private SignatureMagic2 As Byte
            <FieldOffset(20)> _
            Private CreationTime As UInt32
            <FieldOffset(24)> _
            Private ForkDataSize As UInt16
            <FieldOffset(26)> _
            Private TotalBlocks As UInt32
            <FieldOffset(30)> _
            Private NextAllocation As UInt32
            <FieldOffset(34)> _
            Private TotalExtentRecords As UInt16
            <FieldOffset(36)> _
            Private FreeBlocks As UInt32
            <FieldOffset(40)> _
            Private EndOfFile As UInt32
            <FieldOffset(44)> _
            Private ClumpSize As UInt32
            <FieldOffset(48)> _
            Private CatalogClumpSize As UInt32
            <FieldOffset(52)> _
            Private ExtentTreeClumpSize As UInt32
            <FieldOffset(72)> _
            <MarshalAs(UnmanagedType.ByValArray, ArraySubType:=UnmanagedType.U1, SizeConst:=26)> _
            Private Reserved(25) As Byte

            ''' <summary>
            ''' The getter names do not match the fields they read: the file id comes from
            ''' CreationTime at offset 20, the size from TotalBlocks at 26, and the two times from
            ''' ClumpSize at 44 and CatalogClumpSize at 48.
            ''' </summary>
            Friend Function GetSectorCount() As Long
                Return AppState.SwapUInt32(CreationTime)
            End Function
            Friend Function GetPartitionSize() As Long
                Return AppState.SwapUInt32(TotalBlocks)
            End Function
            Friend Function GetFreeCount() As UInteger
                Return AppState.SwapUInt32(ClumpSize)
            End Function
            Friend Function GetTotalCount() As UInteger
                Return AppState.SwapUInt32(CatalogClumpSize)
            End Function
            Friend Function GetLargerCount() As UInteger
                Return Math.Max(GetFreeCount(), GetTotalCount())
            End Function

            ''' <summary>
            ''' Reserved starts at offset 72, so these tables sit at record offsets 74 and 86.
            ''' </summary>
            Private Function GetFirstTable() As ClusterRangeTable
                Return ReadRangeTable(Reserved, 2)
            End Function
            Private Function GetSecondTable() As ClusterRangeTable
                Return ReadRangeTable(Reserved, 14)
            End Function

            ''' <summary>
            ''' Rejects a record with a zero value at offset 20, a non-zero byte 3, a TotalBlocks
            ''' value above the value at offset 30, either time field between 1 and 99, or an
            ''' inconsistent first extent table.
            ''' </summary>
            Friend Function IsValid() As Boolean
                '
                ' Check to see if date has any meaning
                '
                If CreationTime = 0 Then Return False

                '
                ' Check Reserved
                '
                If SignatureMagic2 <> 0 Then Return False

                '
                ' Check next allocation
                '
                If GetPartitionSize() > AppState.SwapUInt32(NextAllocation) Then Return False
                '
                ' Check min clump sizes
                '
                If GetTotalCount() <> 0 And GetTotalCount() < 100 Then
                    Return False
                End If
                If GetFreeCount() <> 0 And GetFreeCount() < 100 Then
                    Return False
                End If

                '
                ' Check extents
                '
                If GetFirstTable().IsConsistent() = False Then
                    Return False
                End If

                Return True
            End Function
        End Class
        ''' <summary>
        ''' A folder record whose fields are big-endian; only the values at offsets 6, 10, 14 and 18
        ''' are used.
        ''' </summary>
        <StructLayout(LayoutKind.Explicit, CharSet:=CharSet.Ansi, Pack:=1)> _
        Friend NotInheritable Class CheckRecord
            '
            ' Note this structure uses big endian (opposite of other little endian filesystems)
            '
            ' References:
            ' FTP://ftp.apple.com/developer/Technical_Publications/Mac_OS_Tech_Pubs/MacOS8.1/Technotes/tn/tn1150.html
            '
            <FieldOffset(0)> _
            Private Signature As Byte
            <FieldOffset(1)> _
            Private Signature2 As Byte
            <FieldOffset(2)> _
            Private ReservedWord As UInt16
            <FieldOffset(4)> _
            Private NodeSize As UInt16
            <FieldOffset(6)> _
            Private TotalNodes As UInt32
            <FieldOffset(10)> _
            Private FreeNodes As UInt32
            <FieldOffset(14)> _
            Private ClumpSize As UInt32
            <FieldOffset(18)> _
            Private DepthNodeSize As UInt32

            ''' <summary>
            ''' The values at offsets 10, 14 and 18 must each be 0 or at least 100.
            ''' </summary>
            Friend Function HasValidCounts() As Boolean
                If AppState.SwapUInt32(FreeNodes) < 100 And AppState.SwapUInt32(FreeNodes) <> 0 Then Return False
                If AppState.SwapUInt32(ClumpSize) < 100 And AppState.SwapUInt32(ClumpSize) <> 0 Then Return False
                If AppState.SwapUInt32(DepthNodeSize) < 100 And AppState.SwapUInt32(DepthNodeSize) <> 0 Then Return False
                Return True
            End Function

            ''' <summary>
            ''' This value is used as the folder's id and must be above 2.
            ''' </summary>
            Friend Function GetRecordSize() As Long
                Return AppState.SwapUInt32(TotalNodes)
            End Function

        End Class

    End Class
    ''' <summary>
    ''' The volume header is read from the start of a sector buffer. Its extent tables are not
    ''' fields of this class and are read from the buffer itself at offsets 134 and 150.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, CharSet:=CharSet.Ansi, Pack:=1)> _
    Private NotInheritable Class VolumeHeader
        '
        ' Note this structure uses big endian (opposite of other little endian filesystems)
        '
        ' References:
        ' FTP://ftp.apple.com/developer/Technical_Publications/Mac_OS_Tech_Pubs/MacOS8.1/Technotes/tn/tn1150.html
        '
        <FieldOffset(0)> _
        Private Signature As UInt16
        <FieldOffset(2)> _
        Private CreationTime As Integer
        <FieldOffset(6)> _
        Private ModificationTime As Integer

        <FieldOffset(10)> _
        Private VolumeAttributes As UInt16
        <FieldOffset(12)> _
        Private ReservedWORD6 As UInt16
        <FieldOffset(14)> _
        Private WhereNextAllocationBlock As UInt16
        <FieldOffset(16)> _
        Private TotalAllocationBlocksForFS As UInt16
        <FieldOffset(18)> _
        Private AllocationBlockSize As UInt16

        <FieldOffset(20)> _
        Private ClumpSize As UInt32
        <FieldOffset(24)> _
        Private StartingBlockOfVolumeBitMap As Integer
        <FieldOffset(28)> _
        Private NextCatalogNodeID As UInt16
        <FieldOffset(30)> _
        Private TotalFilesUsedInFS As Integer
        <FieldOffset(34)> _
        Private TotalFoldersUsedInFS As UInt16

        <FieldOffset(64)> _
        Private FinderInfo_directoryIDOfExecutable As Integer
        <FieldOffset(68)> _
        Private FinderInfo_directoryIDOfParent As UInt16
        <FieldOffset(70)> _
        Private FinderInfo_bootFileCreator As Integer
        <FieldOffset(74)> _
        Private FinderInfo_directoryIDOfOSX As Integer
        <FieldOffset(78)> _
        Private FinderInfo_directoryIDOfOSX9 As Integer
        <FieldOffset(82)> _
        Private ReservedNForFinderUsage1 As UInt16

        <FieldOffset(84)> _
        Private TotalVolumeSizeNotIncludingDriverSpace As UInt32
        <FieldOffset(88)> _
        Private VolumeBackupDate As UInt32

        <FieldOffset(124)> _
        Private FinderInfo_directoryIDOfFinder As UInt16
        <FieldOffset(126)> _
        Private FinderInfo_directoryIDOfFontPic As UInt16
        <FieldOffset(128)> _
        Private FinderInfo_directoryIDOfScrap As UInt16

        Private Function GetSizeOfUsableSpaceWithoutExtTree() As Long
            Return AppState.SwapUInt16(WhereNextAllocationBlock)
        End Function
        ''' <summary>
        ''' Rounds a bit count up to bytes and then to 512-byte sectors: 10000 bits give 1250 bytes,
        ''' and 1250 / 512 is 2 with a remainder, so the result is 3 sectors.
        ''' </summary>
        Private Function GetVolumeBitmapAllocationBlockCount() As Long
            Dim _TotalBitsUsed As Long = AppState.SwapUInt16(AllocationBlockSize)
            Dim _TotalBytesUsed As Long = _TotalBitsUsed \ 8
            If _TotalBitsUsed Mod 8 <> 0 Then _TotalBytesUsed += 1
            Dim _TotalSectorsUsed As Long = _TotalBytesUsed \ 512
            If _TotalBytesUsed Mod 512 <> 0 Then _TotalSectorsUsed += 1

            Return _TotalSectorsUsed
        End Function
        ''' <summary>
        ''' Shifts by -2, adds the swapped value at offset 14 and adds the sector count above. For
        ''' sector 100, with 3 at offset 14 and 3 bitmap sectors, the result is 100 - 2 + 3 + 3 =
        ''' 104.
        ''' </summary>
        Friend Function ConvertClusterToSector(ByVal pSector As Long) As Long
            Return pSector - 2 + GetSizeOfUsableSpaceWithoutExtTree() + GetVolumeBitmapAllocationBlockCount()
        End Function
        Private Function GetVolumeSizeInBytes() As Long
            Return AppState.SwapUInt32(ClumpSize)
        End Function
        ''' <summary>
        ''' The value at offset 20, swapped, is divided by 512. IsValidVolume requires it to be a
        ''' non-zero multiple of 512.
        ''' </summary>
        Friend Function GetTotalSectors() As Long
            Return GetVolumeSizeInBytes() \ 512
        End Function
        Friend Function GetFatTable(ByVal sector As AppInfo.SectorBuffer) As ClusterRangeTable
            Return ReadRangeTable(sector.Data, 150)
        End Function
        Friend Function GetRootTable(ByVal sector As AppInfo.SectorBuffer) As ClusterRangeTable
            Return ReadRangeTable(sector.Data, 134)
        End Function

        ''' <summary>
        ''' Each check returns False at its first failure, and the table at offset 150 is checked
        ''' last, after all the field checks have passed.
        ''' </summary>
        Friend Function IsValidVolume(ByVal sector As AppInfo.SectorBuffer) As Boolean
            ' The signature is compared without a byte swap, unlike the other fields of this
            ' class.
            If Signature <> &H4442 Then Return False
            If WhereNextAllocationBlock = 0 Then Return False

            '
            ' Check size of file header
            '
            If AppState.SwapUInt16(WhereNextAllocationBlock) > GlobalState.Geometry.GetDiskSize() * 1.1 Then Return False
            If AppState.SwapUInt16(AllocationBlockSize) < 10 Then Return False
            '
            ' Check size of file system
            '
            If GetTotalSectors() = 0 Then Return False
            If GetVolumeSizeInBytes() Mod 512 <> 0 Then Return False
            If AppState.SwapUInt16(ReservedNForFinderUsage1) > AppState.SwapUInt32(VolumeBackupDate) Then Return False
            If AppState.SwapUInt32(TotalVolumeSizeNotIncludingDriverSpace) > 65536.0 Then Return False
            '
            ' Check file extents
            '
            If GetFatTable(sector).IsConsistent() = False Then Return False

            Return True
        End Function

    End Class

    ''' <summary>
    ''' Three extents stored as six big-endian 16-bit words, one start block and one length per
    ''' entry, 12 bytes in all.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, CharSet:=CharSet.Ansi, Pack:=1, Size:=12)> _
    Private NotInheritable Class ClusterRangeTable
        '
        ' Note this structure uses big endian (opposite of other little endian filesystems)
        '
        <FieldOffset(0)> _
        <MarshalAs(UnmanagedType.ByValArray, ArraySubType:=UnmanagedType.U2, SizeConst:=6)> _
        Private Files(5) As UInt16

        ''' <summary>
        ''' Every loop over extents in this module runs from 0 to this count minus 1.
        ''' </summary>
        Friend Shared Function GetEntryCount() As Integer
            Return 3
        End Function
        Friend Function GetStartCluster(ByVal pNo As Integer) As Long
            Trace.Assert(pNo >= 0)
            Trace.Assert(pNo < GetEntryCount())

            Return AppState.SwapUInt16(Files(pNo * 2))
        End Function
        Friend Function GetLength(ByVal pNo As Integer) As Long
            Trace.Assert(pNo >= 0)
            Trace.Assert(pNo < GetEntryCount())

            Return AppState.SwapUInt16(Files(pNo * 2 + 1))
        End Function
        ''' <summary>
        ''' Besides the range checks, the used entries must come first: starts of (5, 0, 9) fail
        ''' because entry 2 is set after an empty entry 1, while (5, 7, 0) pass.
        ''' </summary>
        Friend Function IsConsistent() As Boolean
            '
            ' Check joint file sizes
            '
            For i As Integer = 0 To GetEntryCount() - 1
                ' A start and length must be both zero or both non-zero. Their sum must also stay
                ' within 1.1 times the disk size.
                If GetStartCluster(i) = 0 Xor GetLength(i) = 0 Then Return False
                If GetStartCluster(i) + GetLength(i) > GlobalState.Geometry.GetDiskSize() * 1.1 Then Return False
            Next
            '
            ' Check arrangement
            '
            If GetStartCluster(0) = 0 Then
                If GetStartCluster(1) <> 0 Then Return False
                If GetStartCluster(2) <> 0 Then Return False
            Else
                If GetStartCluster(1) = 0 Then
                    If GetStartCluster(2) <> 0 Then Return False
                End If
            End If

            Return True
        End Function
    End Class

End Module
