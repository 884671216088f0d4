''' <summary>
''' Recovers folders and files from a FAT volume by examining disk sectors one at a time.
''' OnSectorRead filters each sector, tries sectors below 100 as a boot sector to fix where cluster
''' 0 lies and how many sectors a cluster has, and then parses the sector as a possible 16-slot
''' directory table. Until the geometry is fixed, ProcessBlock and the votes HandleDotEntry collects
''' can also fix it; whichever succeeds first sets the Located state, and the others then leave it
''' alone. Initialize rebuilds the shared cluster sizes and folder attribute set from each
''' VolumeReader constructor.
''' </summary>
Friend Module FatVolumeHelper
    Public Declare Function GetOemCodePage Lib "kernel32.dll" Alias "GetOEMCP" () As Integer

    ''' <summary>
    ''' Candidate sectors per cluster, filled by Initialize and shared by all VolumeReader
    ''' instances; a cluster size is accepted anywhere only if it is in this list.
    ''' </summary>
    Private _candidateOffsets As New List(Of Long)
    ''' <summary>
    ''' Attribute bytes IsFileEntry accepts: the 16 values from 0 to 63 with bit 0x10 set and bit
    ''' 0x08 clear, so 0x11 is in and 0x18 is out.
    ''' </summary>
    Private _fileAttributes As New AppState.ByteSet(Of Byte)

    Friend Sub Initialize()
        ' Cluster sizes a FAT volume may have, in sectors: 1, 2, 4 ... 128.
        _candidateOffsets.Clear()
        For size = 0 To 7
            _candidateOffsets.Add(1L << size)
        Next
        ' Attribute bytes of a folder entry: the directory bit 0x10 with any of read-only,
        ' hidden, system and archive, never the volume-label bit 0x08.
        _fileAttributes.Clear()
        For value = 0 To 63
            If (value And &H10) <> 0 AndAlso (value And &H8) = 0 Then
                _fileAttributes.Add(CByte(value))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Bits 0-4 hold the day and bits 5-8 the month. Zero passes as an unset date; otherwise the
    ''' day must be nonzero and the month 1 to 12, so 32 (day 0) fails and 33 (day 1, month 1)
    ''' passes. The year bits are not checked.
    ''' </summary>
    Private Function IsValidFatDate(ByVal value As UShort) As Boolean
        If value = 0 Then _
            Return True

        'day
        If value Mod 32 = 0 Then _
            Return False

        'month
        Dim iSpot = value \ 32 Mod 16

        If iSpot = 0 Then _
            Return False

        If iSpot > 12 Then _
            Return False

        Return True
    End Function

    ''' <summary>
    ''' Bits 0-4 hold two-second units, 5-10 minutes and 11-15 hours. For 23:59:58, 23*2048 + 59*32
    ''' + 29 = 49021 passes, while hour 24 starts at 49152 and fails.
    ''' </summary>
    Private Function IsValidFatTime(ByVal value As UShort) As Boolean
        If value = 0 Then _
            Return True

        Dim iSeconds = value Mod 32

        If iSeconds = 31 Then _
            Return False

        Dim iMin = value \ 32 Mod 64

        If iMin > 59 Then _
            Return False

        Dim iHour = value \ 2048

        If iHour > 23 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Short names are decoded with the OEM code page.
    ''' </summary>
    Private Function DecodeName(ByRef bytes As Byte(), ByVal start As Integer, ByVal count As Integer) As String
        Return AppState.DecodeText(bytes, start, count, Encodings.Oem)
    End Function

    ''' <summary>
    ''' One 512-byte directory sector as 16 slots of 32 bytes, each kept twice: marshalled as a
    ''' short-name DirectoryEntry and as raw bytes in a ShortNameRecord, so a slot can be read
    ''' either way.
    ''' </summary>
    <System.Reflection.DefaultMember("Entry")> _
    Friend NotInheritable Class DirectorySector
        Private _entries(15) As DirectoryEntry
        Friend _shortNameEntries(15) As ShortNameRecord

        ''' <summary>
        ''' Both arrays get fresh objects here because LoadFrom copies into the existing ones rather
        ''' than creating them.
        ''' </summary>
        Public Sub New()
            For n = LBound(_entries) To UBound(_entries)
                _entries(n) = New DirectoryEntry
                _shortNameEntries(n) = New ShortNameRecord
            Next
        End Sub

        Friend Shared Function GetCapacity() As Integer
            Return 16
        End Function

        Friend Function GetEntry(ByVal index As Integer) As DirectoryEntry
            Diagnostics.Trace.Assert(index >= LBound(_entries))
            Diagnostics.Trace.Assert(index <= UBound(_entries))

            Return _entries(index)
        End Function

        Friend Sub SetEntry(ByVal index As Integer, ByVal entry As DirectoryEntry)
            Diagnostics.Trace.Assert(index >= LBound(_entries))
            Diagnostics.Trace.Assert(index <= UBound(_entries))

            _entries(index) = entry
        End Sub

        ''' <summary>
        ''' Slot n occupies bytes n*32 to n*32+31, so slot 3 is bytes 96 to 127; each slot is copied
        ''' raw into its record and also marshalled into its entry.
        ''' </summary>
        Public Sub LoadFrom(ByVal sector As AppInfo.SectorBuffer)
            For n = LBound(_entries) To UBound(_entries)
                Array.Copy(sector.Data, n * DirectoryEntry.GetEntrySize(), _shortNameEntries(n)._rawBytes, 0, DirectoryEntry.GetEntrySize())
                sector.ReadStruct(n * DirectoryEntry.GetEntrySize(), DirectoryEntry.GetEntrySize(), _entries(n))
            Next
        End Sub

        Public Sub LoadFrom(ByVal data As Byte())
            For n = LBound(_entries) To UBound(_entries)
                Array.Copy(data, n * DirectoryEntry.GetEntrySize(), _shortNameEntries(n)._rawBytes, 0, DirectoryEntry.GetEntrySize())
                AppState.ReadStruct(data, CUInt(n * 32), 32UI, _entries(n))
            Next
        End Sub

        ''' <summary>
        ''' A table passes only if every slot is valid, at most one is a volume label, no used slot
        ''' follows an empty one, and at least one slot is used. Slots [folder, empty, file] fail,
        ''' and so does an all-empty table.
        ''' </summary>
        Friend Function IsWellFormed() As Boolean
            Dim volumeLabelCount As Integer = 0
            Dim emptySeen = False

            Dim hasEntry = False
            For i = LBound(_entries) To UBound(_entries)
                If Not _entries(i).IsValid() Then _
                    Return False
                If _entries(i).IsVolumeLabel() Then
                    volumeLabelCount += 1
                End If
                If _entries(i).IsEmpty() Then
                    emptySeen = True
                Else
                    If emptySeen Then _
                        Return False
                    hasEntry = True
                End If
            Next
            If volumeLabelCount > 1 Then _
                Return False
            Return hasEntry
        End Function

        ''' <summary>
        ''' True when the first slot starts with 0 or 0xE5 and all 16 slots are empty fills.
        ''' </summary>
        Friend Function IsFreeTable() As Boolean
            Dim firstByte As Byte = _entries(0)._nameBytes(0)
            If firstByte <> 0 And firstByte <> &HE5 Then _
                Return False
            For n = LBound(_entries) To UBound(_entries)
                If Not _entries(n).IsEmpty() Then _
                    Return False
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The fields of a FAT boot sector at their fixed byte offsets, marshalled from the first 512
    ''' bytes of a sector.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit, Pack:=1, Size:=512)> _
    Private NotInheritable Class BootSector
        <System.Runtime.InteropServices.FieldOffset(0), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=11, ArraySubType:=System.Runtime.InteropServices.UnmanagedType.U1)> Friend _oemName(10) As Byte
        <System.Runtime.InteropServices.FieldOffset(11)> Friend _bytesPerSector As UInt16
        <System.Runtime.InteropServices.FieldOffset(13)> Friend _sectorsPerCluster As Byte
        <System.Runtime.InteropServices.FieldOffset(14)> Friend _reservedSectors As UInt16
        <System.Runtime.InteropServices.FieldOffset(16)> Friend _fatCount As Byte
        <System.Runtime.InteropServices.FieldOffset(17)> Friend _rootEntryCount As UInt16
        <System.Runtime.InteropServices.FieldOffset(19)> Friend _totalSectors16 As UInt16
        <System.Runtime.InteropServices.FieldOffset(21)> Friend _mediaType As Byte
        <System.Runtime.InteropServices.FieldOffset(22)> Friend _sectorsPerFat As UInt16
        <System.Runtime.InteropServices.FieldOffset(24)> Friend _sectorsPerTrack As UInt16
        <System.Runtime.InteropServices.FieldOffset(26)> Friend _headCount As UInt16
        <System.Runtime.InteropServices.FieldOffset(28)> Friend _hiddenSectors As UInt32
        <System.Runtime.InteropServices.FieldOffset(32)> Friend _totalSectors32 As UInt32
        <System.Runtime.InteropServices.FieldOffset(36)> Friend _sectorsPerFat32 As UInt32
        <System.Runtime.InteropServices.FieldOffset(44)> Friend _volumeId As UInt32
        <System.Runtime.InteropServices.FieldOffset(510)> Friend _signature As UInt16
    End Class

    Public NotInheritable Partial Class VolumeReader
        Inherits DistanceTables.DistanceTable

        ''' <summary>
        ''' How far the geometry of the volume is known. Ordered: a later step never undoes it.
        ''' </summary>
        Private Enum ScanState
            None
            Located
        End Enum

        ''' <summary>
        ''' Once Located, ProcessBlock, InspectEarlySector and HandleDotEntry leave the geometry
        ''' alone; NotifyAdded resets it to None.
        ''' </summary>
        Private _state As ScanState = ScanState.None
        Private _startSector As Long = 0
        Private _endSector As Long = 0
        ''' <summary>
        ''' Collects the cluster-0 candidates HandleDotEntry votes for; NotifyAdded replaces it so
        ''' votes do not carry over between scans.
        ''' </summary>
        Private _primaryCache As SectorCache = New SectorCache(StringTable.GetString(-1732788937), 50, 3)
        Private _secondaryCache As SectorCache = New SectorCache(StringTable.GetString(-1732788953), 50, 3)
        ''' <summary>
        ''' Reused for every sector ScanDirectory examines, so its contents hold only until the next
        ''' call.
        ''' </summary>
        Private _directory As DirectorySector = New DirectorySector()
        Private _firstEntry As DirectoryEntry = New DirectoryEntry()
        Private _currentSector As AppInfo.SectorBuffer = AppInfo.EmptyBuffer
        ''' <summary>
        ''' One flag per byte value, cleared and refilled by OnSectorRead to count distinct bytes.
        ''' </summary>
        Private _seenBytes(255) As Boolean

        ''' <summary>
        ''' Initialize runs before GuessSpec.SetClusterCounts, so the list handed over already holds
        ''' the eight sizes.
        ''' </summary>
        Public Sub New()
            SetFileSystemType(FileSystemDefs.FsType.FAT)
            FatVolumeHelper.Initialize()
            GuessSpec.SetClusterCounts(_candidateOffsets)
        End Sub

        Friend Overrides Sub NotifyAdded()
            ' A new scan looks for the volume afresh.
            _state = ScanState.None
            _primaryCache = New SectorCache(StringTable.GetString(-1732788937), 50, 3)
            MyBase.NotifyAdded()
        End Sub

        Friend Overrides Sub NotifyRemoved()
            ' The last sector of the scan is no longer needed.
            _currentSector = AppInfo.EmptyBuffer
            MyBase.NotifyRemoved()
        End Sub

        ''' <summary>
        ''' Takes the lower of the two positions as the start of the first FAT. With two FATs of
        ''' fatSize sectors and 128 entries per FAT sector, the rest of the disk is split over
        ''' 128*fatSize - 2 clusters. Example: fatSize 100, start 32, capacity 102617 gives
        ''' round(102384 / 12798) = 8 and cluster 0 at 32 + 200 - 16 = 216.
        ''' </summary>
        Protected Overrides Sub ProcessBlock(ByVal first As Long, ByVal second As Long, ByVal fatSize As Long)
            Dim fatLength, clusterEstimate As Long
            Dim start As Long = Math.Min(first, second)
            fatLength = fatSize
            Dim lastSector As Long = GlobalState.ActiveHost.Capacity - 1
            Dim span As Long = 128 * fatLength
            clusterEstimate = CLng(Math.Round((lastSector - start - 2 * fatLength) / (span - 2)))
            Dim dataStart As Long = start + 2 * fatLength - 2 * clusterEstimate
            DebugLog.WriteLine(StringTable.GetString(-1732788969) & clusterEstimate.ToString() & StringTable.GetString(-1732788986) & dataStart.ToString())
            ' The estimate is kept only if it is a candidate size, so 3 or 5 is rejected, and only
            ' while the volume is not yet located.
            If _candidateOffsets.Contains(clusterEstimate) AndAlso _state < ScanState.Located Then
                SetFirstDataSector(dataStart)
                SetSectorsPerCluster(clusterEstimate)
                _state = ScanState.Located
            End If
        End Sub

        ''' <summary>
        ''' Tries a sector as a FAT boot sector and, if every check passes, places cluster 0 and the
        ''' cluster size from its fields.
        ''' </summary>
        Private Sub InspectEarlySector(ByVal sectorNumber As Long, ByVal sector As AppInfo.SectorBuffer)
            ' The first boot sector that passes places the volume, as in ProcessBlock.
            If _state >= ScanState.Located Then
                Return
            End If
            Dim boot As New BootSector()
            sector.ReadStruct(0, 512, boot)
            If boot._signature <> &HAA55 OrElse boot._bytesPerSector <> 512 Then
                Return
            End If
            If Not _candidateOffsets.Contains(boot._sectorsPerCluster) Then
                Return
            End If
            If boot._reservedSectors = 0 OrElse boot._fatCount = 0 OrElse boot._fatCount > 2 Then
                Return
            End If
            If boot._mediaType <> &HF0 AndAlso boot._mediaType < &HF8 Then
                Return
            End If
            ' FAT32 keeps the FAT length in a 32-bit field and has no fixed root folder area.
            Dim fatLength As Long = boot._sectorsPerFat
            If fatLength = 0 Then
                fatLength = boot._sectorsPerFat32
            End If
            Dim totalSectors As Long = boot._totalSectors16
            If totalSectors = 0 Then
                totalSectors = boot._totalSectors32
            End If
            If fatLength = 0 OrElse totalSectors = 0 Then
                Return
            End If
            ' The volume starts at its boot sector (the hidden sectors place it on the whole disk,
            ' not in what is scanned). Cluster 2 follows the reserved sectors, the FAT copies and
            ' the root folder area; cluster 0 lies two clusters before.
            Dim rootLength As Long = (CLng(boot._rootEntryCount) * 32 + 511) \ 512
            _startSector = sectorNumber
            ' Example: boot sector 63, 1 reserved sector, 2 FATs of 200 and 32 root sectors put
            ' cluster 2 at 496; with 4 sectors per cluster, cluster 0 is at 488.
            Dim dataStart As Long = _startSector + boot._reservedSectors + boot._fatCount * fatLength + rootLength
            SetFirstDataSector(dataStart - 2L * boot._sectorsPerCluster)
            SetSectorsPerCluster(CLng(boot._sectorsPerCluster))
            _state = ScanState.Located
            ' The FAT is handed on for the tables, unless it is FAT12 (under 4085 clusters), whose
            ' 12-bit entries they do not read.
            If (totalSectors - (dataStart - _startSector)) \ boot._sectorsPerCluster >= 4085 Then
                bootFatStart = _startSector + boot._reservedSectors
                bootFatLength = fatLength
                ' True exactly when the FAT length came from the 32-bit field.
                bootFatWide = boot._sectorsPerFat = 0
            End If
        End Sub

        Private Sub ScanDirectory(ByVal sectorNumber As Long, ByVal sector As AppInfo.SectorBuffer)
            Dim entryIndex As Long
            Dim item As FoundFolders.ExplorerItem
            Dim longName As String = String.Empty
            ' A first byte of 0 ends the list at the first slot, so there is nothing to record.
            If sector.Data(0) = 0 Then
                Return
            End If
            Dim parentCluster As Long
            Dim i As Integer
            Dim subDirectory As DirectorySector
            Dim parentItem As FoundFolders.ExplorerItem
            Dim entryOffset, grandParentCluster As Long

            ' The attribute byte of every slot (offset 11) must have bits 0x40 and 0x80 clear.
            For i = 0 To DirectorySector.GetCapacity() - 1
                If (sector.Data(i * DirectoryEntry.GetEntrySize() + 11) And 192) <> 0 Then
                    Return
                End If
            Next
            ' The first slot is checked on its own before the whole sector is marshalled.
            sector.ReadStruct(0, DirectoryEntry.GetEntrySize(), _firstEntry)
            If Not _firstEntry.IsValid() Then
                Return
            End If
            _directory.LoadFrom(sector)
            If Not _directory.IsWellFormed() Then
                Return
            End If
            FileDiagnostics.ReportObject(FileEnums.FileType.AnyObject, sectorNumber)
            BuildTables()
            parentCluster = FindRoot(ClusterOfSector(sectorNumber))
            grandParentCluster = FindParent(ClusterOfSector(sectorNumber))
            ' Only a parent cluster above 2 is passed to QueueCluster.
            If grandParentCluster > 2 Then
                QueueCluster(grandParentCluster)
            End If
            ' Cluster numbers 0 and 1 are not data clusters, so a parent below 2 is filed under 0.
            If parentCluster < 2 Then
                parentCluster = 0
            End If
            ' If the first sector of cluster 2 reads as a well-formed table whose first slot lacks
            ' the name slot 0 is compared against in the loop below, the parent is filed under 0;
            ' if the read fails, the parent stays 2.
            If parentCluster = 2 Then
                Dim rootSector As Long = FindStartSectorOf(2)
                Dim rootBuffer As AppInfo.SectorBuffer = AppInfo.EmptyBuffer
                If GlobalState.ActiveHost.TryReadBlock(rootSector, rootBuffer) Then
                    subDirectory = New DirectorySector()
                    subDirectory.LoadFrom(rootBuffer)
                    If subDirectory.IsWellFormed() AndAlso subDirectory.GetEntry(0).GetBaseName() <> StringTable.GetString(-1732819553) Then
                        parentCluster = 0
                    End If
                End If
            End If
            parentItem = GetFolder(parentCluster)

            For entryIndex = 0 To DirectorySector.GetCapacity() - 1
                Dim entry As DirectoryEntry = _directory.GetEntry(CInt(entryIndex))
                If entry.IsEmpty() Then
                    Exit For
                End If
                If entry.IsVolumeLabel() Then
                    Continue For
                End If
                ' Long-name slots precede their short entry in reverse order: the slot whose
                ' sequence byte is above 64 holds the tail and restarts longName, and each
                ' following slot prepends its part, so the text reads in order when the short
                ' entry arrives.
                If entry.IsLongNameEntry() Then
                    If _directory._shortNameEntries(CInt(entryIndex)).IsLongName() Then
                        longName = _directory._shortNameEntries(CInt(entryIndex)).GetName()
                    Else
                        longName = _directory._shortNameEntries(CInt(entryIndex)).GetName() & longName
                    End If
                Else
                    Try
                        ' Absolute byte position of the entry: sector 1000, slot 3 gives 512000 +
                        ' 96 = 512096.
                        entryOffset = sectorNumber * 512 + entryIndex * DirectoryEntry.GetEntrySize()
                        ' IsFileEntry accepts only attribute bytes with the folder bit, so this
                        ' branch handles subfolders and the two special slots.
                        If entry.IsFileEntry() Then
                            ' Apart from the name checked in slot 0 and the one checked in slot 1,
                            ' every folder entry is a subfolder, and its cluster is queued so its
                            ' own table gets read.
                            If (entryIndex <> 0 Or entry.GetBaseName() <> StringTable.GetString(-1732819553)) And (entryIndex <> 1 Or entry.GetBaseName() <> StringTable.GetString(-1732804838)) Then
                                item = GetFolder(entry.GetFirstCluster())
                                item.SetDeleted(entry.IsDeleted())
                                item.SetDisplayName(entry.GetFullName())
                                item.CreationTime = New ItemTimes.ClusterRange()
                                item.CreationTime.Timestamp = AppState.FromFatDateTime(entry.CreateDate, entry.CreateTime)
                                item.CreationTime.RecordOffset = entryOffset
                                item.LastWriteTime = New ItemTimes.ClusterRange()
                                item.LastWriteTime.Timestamp = AppState.FromFatDateTime(entry.WriteDate, entry.WriteTime)
                                item.LastWriteTime.RecordOffset = entryOffset
                                If longName <> String.Empty Then
                                    item.SetDisplayName(longName)
                                End If
                                item.SetParentFolder(parentItem)
                                QueueCluster(entry.GetFirstCluster())
                            ElseIf entryIndex = 0 And entry.GetBaseName() = StringTable.GetString(-1732819553) Then
                                HandleDotEntry(entry, sectorNumber)
                            ElseIf entryIndex = 1 And entry.GetBaseName() = StringTable.GetString(-1732804838) Then
                                Dim grandParentItem As FoundFolders.ExplorerItem = GetFolder(entry.GetFirstCluster())
                                parentItem.SetParentFolder(grandParentItem)
                            End If
                        ElseIf entry.FileSize > 0 Then
                            AddFileEntry(entry, parentItem, longName, entryOffset)
                        End If
                    Finally
                        ' Cleared after every short entry, even when recording throws, so a long
                        ' name never attaches to a later entry.
                        longName = String.Empty
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Records a file; a long name, when present, replaces the short name, and both timestamps
        ''' carry the entry's byte offset.
        ''' </summary>
        Private Sub AddFileEntry(ByVal entry As DirectoryEntry, ByVal parent As FoundFolders.ExplorerItem, ByRef longName As String, ByVal entryOffset As Long)
            Dim key As New CacheKey(FileSystemDefs.FsType.File)
            FsRegistry.AddFound(FileSystemDefs.FsType.FAT)
            NoteFileCluster(entry.GetFirstCluster())
            key.DataLocation = New FileDiagnostics.StreamSource(entry.GetFirstCluster())
            key.SetDisplayName(entry.GetFullName())
            If longName <> String.Empty Then
                key.SetDisplayName(longName)
            End If
            key.SetParentFolder(parent)
            key.SetSize(entry.FileSize)
            key.SetDeleted(entry.IsDeleted())
            key.CreationTime = New ItemTimes.ClusterRange(AppState.FromFatDateTime(entry.CreateDate, entry.CreateTime), entryOffset)
            key.LastWriteTime = New ItemTimes.ClusterRange(AppState.FromFatDateTime(entry.WriteDate, entry.WriteTime), entryOffset)
        End Sub

        ''' <summary>
        ''' A "." entry sits in the first sector of its own cluster. For each cluster size that
        ''' pair places cluster 0 somewhere; only the true size puts the "." entries of different
        ''' folders at one place, so that place collects the votes.
        ''' </summary>
        Private Sub HandleDotEntry(ByVal entry As DirectoryEntry, ByVal sectorNumber As Long)
            Dim cluster As Long = entry.GetFirstCluster()
            ' Cluster numbers below 2 give no position, and once the volume is located the votes
            ' are no longer needed.
            If cluster < 2 OrElse _state >= ScanState.Located Then
                Return
            End If
            ' A self-entry for cluster 2500 at sector 10216 votes 7716, 5216, 216 and so on for
            ' sizes 1, 2, 4; one for cluster 5000 at sector 20216 also votes 216 under size 4, so
            ' 216 gathers the votes.
            For Each size In _candidateOffsets
                _primaryCache.Add(sectorNumber - cluster * size)
            Next
            Dim votes As Long
            Dim origin As Long = _primaryCache.Highest(votes)
            ' Fewer than 3 votes, or an offset that does not divide evenly by the cluster number,
            ' leaves the state unchanged.
            If votes < 3 OrElse (sectorNumber - origin) Mod cluster <> 0 Then
                Return
            End If
            ' Example: (10216 - 216) / 2500 = 4 sectors per cluster, which is a candidate size.
            Dim clusterSize As Long = (sectorNumber - origin) \ cluster
            If _candidateOffsets.Contains(clusterSize) Then
                SetFirstDataSector(origin)
                SetSectorsPerCluster(clusterSize)
                _state = ScanState.Located
            End If
        End Sub

        Friend Overrides Sub OnSectorRead(ByVal sectorNumber As Long, ByVal sector As AppInfo.SectorBuffer)
            _currentSector = sector
            ' A sector equal to AppInfo.EmptyBuffer, which is also the initial _currentSector, is ignored.
            If _currentSector.Equals(AppInfo.EmptyBuffer) Then
                Return
            End If
            ' Sectors starting with 0 or 0xE5 skip this test; any other sector needs at least 4
            ' different byte values, so a sector filled with one repeated byte is dropped. The
            ' loop stops as soon as 4 are seen.
            If _currentSector.Data(0) <> 0 And _currentSector.Data(0) <> 229 Then
                Array.Clear(_seenBytes, 0, _seenBytes.Length)
                Dim distinctCount As Integer = 0
                For i = LBound(_currentSector.Data) To UBound(_currentSector.Data)
                    If Not _seenBytes(_currentSector.Data(i)) Then
                        distinctCount += 1
                        _seenBytes(_currentSector.Data(i)) = True
                    End If
                    If distinctCount >= 4 Then
                        Exit For
                    End If
                Next
                If distinctCount < 4 Then
                    Return
                End If
            End If
            ' Only sectors 0 to 99 are tried as boot sectors.
            If sectorNumber < 100 Then
                InspectEarlySector(sectorNumber, _currentSector)
            End If
            ScanDirectory(sectorNumber, _currentSector)
        End Sub

        Friend Function IsUnsupported() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' CType raises InvalidCastException unless the request is a FileDiagnostics.StreamSource;
        ''' its first cluster and the offset, passed twice, go to CollectSteps.
        ''' </summary>
        Friend Overrides Function OpenStream(ByVal request As SectorRuns.SectorRequest, ByVal offset As Long) As PreviewWriter.IRandomAccessSource
            Return CollectSteps(CType(request, FileDiagnostics.StreamSource).FirstCluster, offset, offset)
        End Function
    End Class

    ''' <summary>
    ''' The same 32 bytes as a directory slot, read as a long-name entry.
    ''' </summary>
    Friend NotInheritable Class ShortNameRecord
        Friend _rawBytes(31) As Byte

        Friend Function GetName() As String
            ' The 13 UTF-16 characters of a long-name slot lie in three ranges starting at bytes
            ' 1, 14 and 28; the result is cut at the first NUL found after position 0.
            Dim sWhatName = AppState.DecodeUtf16(_rawBytes, 1, 5) & AppState.DecodeUtf16(_rawBytes, 14, 6) & AppState.DecodeUtf16(_rawBytes, 28, 2)
            Dim sWhatName0 = sWhatName.IndexOf(Chr(0))
            If sWhatName0 > 0 Then _
                sWhatName = sWhatName.Remove(sWhatName0, sWhatName.Length - sWhatName0)
            Return sWhatName
        End Function

        ''' <summary>
        ''' Low 6 bits of the sequence byte, so 0x43 gives 3.
        ''' </summary>
        Friend Function GetSlotIndex() As Integer
            Return _rawBytes(0) Mod 64
        End Function

        ''' <summary>
        ''' A first byte above 64 (as in 0x42) marks the slot that restarts a long name in
        ''' ScanDirectory; 0xE5 marks a deleted slot and is excluded.
        ''' </summary>
        Friend Function IsLongName() As Boolean
            If _rawBytes(0) = &HE5 Then _
                Return False
            Return CType(_rawBytes(0), Integer) > 64
        End Function
    End Class

    ''' <summary>
    ''' The 32-byte short-name directory entry at its fixed offsets; byte 13 is not mapped.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit, Pack:=1, Size:=32)> _
    Friend NotInheritable Class DirectoryEntry
        <System.Runtime.InteropServices.FieldOffset(0), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=11, ArraySubType:=System.Runtime.InteropServices.UnmanagedType.U1)> Friend _nameBytes(10) As Byte
        <System.Runtime.InteropServices.FieldOffset(11)> Friend Attributes As Byte
        <System.Runtime.InteropServices.FieldOffset(12)> Friend _ntReserved As Byte

        <System.Runtime.InteropServices.FieldOffset(14)> Friend CreateTime As UInt16     'Timestamps
        <System.Runtime.InteropServices.FieldOffset(16)> Friend CreateDate As UInt16
        <System.Runtime.InteropServices.FieldOffset(18)> Friend LastAccessDate As UInt16
        <System.Runtime.InteropServices.FieldOffset(20)> Friend FirstClusterHigh As UInt16     'High 16 bits of cluster number
        <System.Runtime.InteropServices.FieldOffset(22)> Friend WriteTime As UInt16
        <System.Runtime.InteropServices.FieldOffset(24)> Friend WriteDate As UInt16
        <System.Runtime.InteropServices.FieldOffset(26)> Friend FirstClusterLow As UInt16     'Low 16 bits of cluster number

        <System.Runtime.InteropServices.FieldOffset(28)> Friend FileSize As UInt32     'File size in bytes

        ''' <summary>
        ''' High word 1 and low word 2 give cluster 65538.
        ''' </summary>
        Friend Function GetFirstCluster() As Long
            Return CLng(FirstClusterHigh) * 65536 + FirstClusterLow
        End Function

        ''' <summary>
        ''' The first 8 name bytes, OEM-decoded and trimmed; a leading 0x05 or 0xE5 byte has its
        ''' first character replaced with a fixed string from StringTable.
        ''' </summary>
        Friend Function GetBaseName() As String
            Dim sWhat = FatVolumeHelper.DecodeName(_nameBytes, 0, 8).Trim()
            If sWhat.Length > 0 AndAlso (_nameBytes(0) = 5 Or _nameBytes(0) = &HE5) Then _
                sWhat = StringTable.GetString(-1732792126) & Right(sWhat, Len(sWhat) - 1)
            Return sWhat
        End Function

        Friend Function GetExtension() As String
            Return FatVolumeHelper.DecodeName(_nameBytes, 8, 3).Trim()
        End Function

        'The separator is not part of the extension.
        Friend Function GetFullName() As String
            Dim sName = GetBaseName()
            If GetExtension() <> String.Empty Then _
                sName = sName & StringTable.GetString(-1732819553) & GetExtension()
            Return sName
        End Function

        ''' <summary>
        ''' True only for a slot whose name, attribute, reserved byte, cluster words and size are
        ''' all filled with its first byte, which must be 0 or 0xE5; the date and time fields are
        ''' not checked.
        ''' </summary>
        Friend Function IsEmpty() As Boolean
            Dim byFirst As Byte = _nameBytes(0)
            If byFirst <> 0 And byFirst <> &HE5 Then
                Return False
            End If

            ' For 0xE5 the size must be 0xE5E5E5E5 and each cluster word 0xE5E5.
            If FileSize <> CULng(byFirst) * 16777216 + byFirst * 65536& + byFirst * 256& + byFirst Then _
                Return False

            If FirstClusterHigh <> CUInt(byFirst) * 256 + byFirst Then _
                Return False
            If FirstClusterLow <> CUInt(byFirst) * 256 + byFirst Then _
                Return False

            If Attributes <> byFirst Then _
                Return False
            If _ntReserved <> byFirst Then _
                Return False

            For i = LBound(_nameBytes) To UBound(_nameBytes)
                If _nameBytes(i) <> byFirst Then _
                    Return False
            Next

            Return True
        End Function

        ''' <summary>
        ''' Only an attribute of exactly 8 counts, so 0x28, which adds the archive bit, is not a
        ''' label.
        ''' </summary>
        Friend Function IsVolumeLabel() As Boolean
            If Attributes <> 8 Then _
                Return False
            If GetFirstCluster() <> 0 Then _
                Return False
            If FileSize <> 0 Then _
                Return False

            Return True
        End Function

        ''' <summary>
        ''' Cluster 0 is accepted only with the name ScanDirectory checks in slot 1.
        ''' </summary>
        Friend Function IsFileEntry() As Boolean
            If Not FatVolumeHelper._fileAttributes.Contains(Attributes) Then _
                Return False

            If GetFirstCluster() = 0 And GetBaseName() <> StringTable.GetString(-1732804838) Then _
                Return False

            Return True
        End Function

        Friend Function IsLongNameEntry() As Boolean
            If Attributes <> &HF Then _
                Return False
            If FirstClusterLow <> 0 Then _
                Return False
            If _ntReserved <> 0 Then _
                Return False

            Return True
        End Function

        ''' <summary>
        ''' A slot starting with 0xE5 whose other name bytes and whose attribute, cluster and size
        ''' fields are all zero.
        ''' </summary>
        Friend Function IsDeletedEntry() As Boolean
            If _nameBytes(0) <> &HE5 Then _
                Return False

            If FileSize <> 0 Then _
                Return False
            If FirstClusterHigh <> 0 Then _
                Return False
            If FirstClusterLow <> 0 Then _
                Return False
            If Attributes <> 0 Then _
                Return False
            If _ntReserved <> 0 Then _
                Return False

            For i = LBound(_nameBytes) + 1 To UBound(_nameBytes)
                If _nameBytes(i) <> 0 Then  'Some zeroing programs overwrite with 0
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Empty, deleted and long-name slots pass at once; any other slot needs a printable name
        ''' without lower-case letters, attributes up to 63, and valid dates and times.
        ''' </summary>
        Friend Function IsValid() As Boolean
            If IsEmpty() Then _
                Return True
            If IsDeletedEntry() Then _
                Return True
            If IsLongNameEntry() Then _
                Return True

            For i = LBound(_nameBytes) To UBound(_nameBytes)
                ' Control bytes are refused, except 0x05 in the first byte.
                If _nameBytes(i) < 32 AndAlso (_nameBytes(i) <> 5 Or i <> 0) Then _
                    Return False
                If _nameBytes(i) >= Asc("a") And _nameBytes(i) <= Asc("z") Then
                    Return False
                End If
                If _nameBytes(i) = Asc("?") Then _
                    Return False ' Doesn't allow wildcard
                If _nameBytes(i) = Asc("*") Then _
                    Return False ' Doesn't allow wildcard
                If _nameBytes(i) = Asc("\") Then _
                    Return False ' Disallows folder
                If _nameBytes(i) = Asc("/") Then _
                    Return False ' Disallow folder in most operating systems
                If _nameBytes(i) = Asc("<") Then _
                    Return False
                If _nameBytes(i) = Asc(">") Then _
                    Return False
                If _nameBytes(i) = Asc("|") Then
                    Return False
                End If
                If _nameBytes(i) = Asc(":") Then _
                    Return False
                If _nameBytes(i) = Asc("""") Then _
                    Return False
            Next

            If Attributes > 63 Then _
                Return False
            If FatVolumeHelper.IsValidFatDate(LastAccessDate) = False Then _
                Return False
            If FatVolumeHelper.IsValidFatDate(CreateDate) = False Then _
                Return False
            If FatVolumeHelper.IsValidFatDate(WriteDate) = False Then _
                Return False
            If FatVolumeHelper.IsValidFatTime(CreateTime) = False Then _
                Return False
            If FatVolumeHelper.IsValidFatTime(WriteTime) = False Then _
                Return False

            If IsVolumeLabel() Then _
                Return True

            ' Cluster numbers may use at most 28 bits, so high word 0x1000 (cluster 0x10000000)
            ' fails.
            If GetFirstCluster() <> 0 AndAlso ((GetFirstCluster() And &HF0000000L) <> 0) Then
                Return False
            End If

            If GetFirstCluster() = 0 And FileSize <> 0 Then _
                Return False

            Return True
        End Function

        Friend Function IsDeleted() As Boolean
            Return _nameBytes(0) = &HE5
        End Function

        Friend Shared Function GetEntrySize() As Integer
            Return 32
        End Function
    End Class

End Module
