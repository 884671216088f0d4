Imports System.Runtime.InteropServices

''' <summary>
''' Base of the HFS driver: its per-sector call is ScanSectors. Once a volume is known
''' (scanComplete), a sector laid out as a B-tree node is handed back by GetBlocksForSector.
''' </summary>
Friend MustInherit Class ScanBase
    Inherits FileSystemDefs.ChangeNotifier

    Protected currentVolume As AppInfo.SectorBuffer = Nothing
    Protected scanComplete As Boolean = False
    Protected runOffsets As New List(Of Long)

    Friend MustOverride Sub ScanSectors(ByVal sect As Long, ByVal sector As AppInfo.SectorBuffer)

    Friend NotOverridable Overrides Sub OnSectorRead(ByVal sectorNumber As Long, ByVal sector As AppInfo.SectorBuffer)
        ScanSectors(sectorNumber, sector)
    End Sub

    Friend Overrides Sub Reset()
        MyBase.Reset()
        scanComplete = False
        currentVolume = Nothing
    End Sub

    ''' <summary>Whether the record at offset, length bytes long, is an extents record.</summary>
    Protected MustOverride Function IsAddHintData(ByVal data() As Byte, ByVal offset As Integer, ByVal length As Integer) As Boolean

    ''' <summary>Sectors in one allocation block.</summary>
    Friend Function GetBlockCount() As Long
        Return SectorsPerCluster()
    End Function

    ''' <summary>
    ''' The B-tree nodes in the current sector (a 512-byte node: descriptor, records, offsets from
    ''' the end), with their byte offsets from the sector's start in offsets. Nothing when the
    ''' sector is no node. isFragmented tells that a record is an extents record (IsAddHintData).
    ''' </summary>
    Protected Function GetBlocksForSector(ByVal sect As Long, ByRef isFragmented As Boolean, ByVal offsets As List(Of Long)) As List(Of Byte())
        isFragmented = False
        If Not scanComplete Then Return Nothing
        Dim data As Byte() = currentVolume.Data
        If data(8) > 2 AndAlso data(8) <> &HFF Then Return Nothing
        If data(9) > 16 Then Return Nothing
        Dim count As Integer = data(10) * 256 + data(11)
        If count = 0 OrElse count > 120 Then Return Nothing
        Dim previous As Integer = 0
        For k As Integer = 0 To count
            Dim offset As Integer = data(510 - 2 * k) * 256 + data(511 - 2 * k)
            If k = 0 AndAlso offset <> 14 Then Return Nothing
            If k > 0 AndAlso offset <= previous Then Return Nothing
            If offset > 510 - 2 * count Then Return Nothing
            If k > 0 AndAlso IsAddHintData(data, previous, offset - previous) Then isFragmented = True
            previous = offset
        Next
        offsets.Add(0)
        Return New List(Of Byte()) From {data}
    End Function
End Class

''' <summary>
''' Base of the UFS driver: its per-sector call is ParseVolumeImage, its hooks are the Report
''' methods, and ReadInodeTable turns one group's inode table into found folders and files.
''' </summary>
Friend MustInherit Class DiskBase
    Inherits FileSystemDefs.ChangeNotifier

    Private _files As New Dictionary(Of Long, CacheKey)

    Friend MustOverride Sub ParseVolumeImage(ByVal offset As Long, ByVal buffer As AppInfo.SectorBuffer)

    Friend NotOverridable Overrides Sub OnSectorRead(ByVal sectorNumber As Long, ByVal sector As AppInfo.SectorBuffer)
        ParseVolumeImage(sectorNumber, sector)
    End Sub

    Friend MustOverride Sub ReportVolume()
    Friend MustOverride Sub ReportHeader()
    Friend MustOverride Sub ReportGeometry()
    Protected MustOverride Sub ReportLabel()

    Friend NotOverridable Overrides Sub NotifyAdded()
        ReportVolume()
    End Sub

    Friend NotOverridable Overrides Sub NotifyRemoved()
        ReportHeader()
    End Sub

    Friend NotOverridable Overrides Sub NotifyUpdated()
        ReportGeometry()
    End Sub

    Protected NotOverridable Overrides Sub NotifyReset()
        _files.Clear()
        ReportLabel()
    End Sub

    Protected MustOverride ReadOnly Property BaseOffset As Long

    Protected MustOverride Function ConvertUInt32(ByVal value As UInt32) As UInt32

    Protected Function SwapUInt32(ByVal value As UInt32) As UInt32
        Return ConvertUInt32(value)
    End Function

    ''' <summary>Folder id of an inode: the root inode (2) is the root folder (0).</summary>
    Private Shared Function FolderId(ByVal inode As Long) As Long
        If inode = 2 Then Return 0
        Return inode
    End Function

    Private Function FileOf(ByVal inode As Long) As CacheKey
        Dim key As CacheKey = Nothing
        If Not _files.TryGetValue(inode, key) Then
            key = New CacheKey(GetFileSystemType())
            key.SetDisplayName(inode.ToString())
            _files(inode) = key
        End If
        Return key
    End Function

    ''' <summary>
    ''' One group's inode table (data, read at sector position): every valid inode becomes a
    ''' folder (by inode number) or a file. table.ProcessSector fills its descriptor with its
    ''' blocks, counted from partitionStart. A folder's entries name its children.
    ''' </summary>
    Protected Sub ReadInodeTable(ByVal position As Long, ByVal data As Byte(), ByVal table As ILabelDescriptor, ByVal geometry As IVolumeGeometry, ByVal group As Integer, ByVal partitionStart As Long)
        Dim size As Integer = geometry.BlockLength
        Dim tableSize As Integer = Marshal.SizeOf(table)
        For i As Integer = 0 To data.Length \ size - 1
            AppState.ReadStruct(data, CUInt(i * size), CUInt(tableSize), table)
            If Not table.IsLabelValid Then Continue For
            Dim inode As Long = group * geometry.MinBlocks + i
            Dim descriptor As New SectorDescriptor(geometry)
            table.ProcessSector(descriptor, partitionStart)
            Dim item As CacheKey
            If table.IsBootable Then
                item = GetFolder(FolderId(inode))
            Else
                item = FileOf(inode)
                item.SetSize(table.TotalSize)
                FsRegistry.AddFound(GetFileSystemType())
            End If
            item.DataLocation = descriptor
            item.SetDeleted(table.HasNoExtraFlags)
            item.CreationTime = New ItemTimes.ClusterRange(table.CreatedTime, position * 512 + i * size)
            item.LastWriteTime = New ItemTimes.ClusterRange(table.ModifiedTime, position * 512 + i * size)
            If table.IsBootable Then ReadFolder(DirectCast(item, FoundFolders.ExplorerItem), inode, descriptor, table.TotalSize)
        Next
    End Sub

    ''' <summary>
    ''' Reads a folder's entries (inode 4, record length 2, type 1, name length 1, name): the first
    ''' is the folder itself, the second its parent, the rest its children (type 4 a folder).
    ''' </summary>
    Private Sub ReadFolder(ByVal folder As FoundFolders.ExplorerItem, ByVal inode As Long, ByVal descriptor As SectorDescriptor, ByVal length As Long)
        If length > 16777216 Then Return
        Dim data(CInt(length) - 1) As Byte
        If Not OpenStream(descriptor, length).TryRead(0, data.Length, data, 0) Then Return
        Dim offset As Integer = 0
        Dim index As Integer = 0
        While offset + 8 <= data.Length
            Dim entry As Long = SwapUInt32(BitConverter.ToUInt32(data, offset))
            Dim word As UInt32 = SwapUInt32(BitConverter.ToUInt32(data, offset + 4))
            Dim recordLength As Integer = CInt(word >> 16)
            Dim type As Integer = CInt((word >> 8) And &HFF)
            Dim nameLength As Integer = CInt(word And &HFF)
            If recordLength < 8 OrElse offset + recordLength > data.Length OrElse 8 + nameLength > recordLength Then Exit While
            If entry <> 0 Then
                If index = 1 Then
                    If inode <> 2 Then folder.SetParentFolder(GetFolder(FolderId(entry)))
                ElseIf index > 1 Then
                    Dim child As CacheKey
                    If type = 4 Then
                        child = GetFolder(FolderId(entry))
                    Else
                        child = FileOf(entry)
                    End If
                    child.SetDisplayName(Text.Encoding.UTF8.GetString(data, offset + 8, nameLength))
                    child.SetParentFolder(folder)
                End If
                index += 1
            End If
            offset += recordLength
        End While
    End Sub
End Class

''' <summary>Geometry of a volume read as an overlay (explicit layout, no fields here).</summary>
<StructLayout(LayoutKind.Explicit)> _
Friend MustInherit Class IVolumeGeometry
    Friend MustOverride ReadOnly Property BlockLength As Integer
    Friend MustOverride ReadOnly Property StartSector As Long
    Friend MustOverride ReadOnly Property GroupCount As Long
    Friend MustOverride ReadOnly Property TotalBlocks As Long
    Friend MustOverride ReadOnly Property ChunkBlocks As Long
    Friend MustOverride ReadOnly Property MaxSectors As Long
    Friend MustOverride ReadOnly Property MinBlocks As Long
    Friend MustOverride ReadOnly Property IsGeometryValid As Boolean
End Class

''' <summary>One file record read as an overlay (explicit layout, no fields here).</summary>
<StructLayout(LayoutKind.Explicit)> _
Friend MustInherit Class ILabelDescriptor
    Friend MustOverride ReadOnly Property IsBootable As Boolean
    Friend MustOverride ReadOnly Property HasNoExtraFlags As Boolean
    Friend MustOverride ReadOnly Property TotalSize As Long
    Friend MustOverride ReadOnly Property Timestamp As DateTime
    Friend MustOverride ReadOnly Property CreatedTime As DateTime
    Friend MustOverride ReadOnly Property ModifiedTime As DateTime
    Friend MustOverride ReadOnly Property GetPrimarySlot(ByVal index As Integer) As Long
    Friend MustOverride ReadOnly Property GetSecondarySlot(ByVal index As Integer) As Long
    Friend MustOverride ReadOnly Property SlotCount As UInteger
    Friend MustOverride ReadOnly Property IsLabelValid As Boolean
    Friend MustOverride Sub ProcessSector(ByVal descriptor As SectorDescriptor, ByVal position As Long)

    Protected MustOverride Function ConvertUInt32(ByVal value As UInt32) As UInt32

    Protected Function SwapUInt32(ByVal value As UInt32) As UInt32
        Return ConvertUInt32(value)
    End Function
End Class

''' <summary>
''' Where a file record's data lies: runs of sectors (AddRun), with the volume's Geometry
''' (ChunkBlocks sectors a fragment, TotalBlocks a block).
''' </summary>
Friend Class SectorDescriptor
    Inherits SectorRuns.SectorRequest
    Friend Geometry As IVolumeGeometry

    Public Sub New(ByVal geometry As IVolumeGeometry)
        Me.Geometry = geometry
    End Sub
End Class

''' <summary>
''' Counts how often each value is added: Highest gives the most frequent one, Lowest the lowest
''' value seen at least half as often.
''' </summary>
Friend Class SectorCache
    Private _counts As New Dictionary(Of Long, Long)

    Public Sub New(ByVal name As String, ByVal capacity As Integer, ByVal minimum As Integer)
    End Sub

    Friend Sub Add(ByVal value As Long)
        Dim count As Long = 0
        _counts.TryGetValue(value, count)
        _counts(value) = count + 1
    End Sub

    ''' <summary>The most frequent value (the higher one on a tie) and its count.</summary>
    Friend Function Highest(ByRef count As Long) As Long
        Dim best As Long = 0
        count = 0
        For Each pair In _counts
            If pair.Value > count OrElse (pair.Value = count AndAlso pair.Key > best) Then
                best = pair.Key
                count = pair.Value
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' The lowest value other than the most frequent one seen at least half as often as it (the
    ''' most frequent one when there is none): the other FAT copy, whichever of the two leads.
    ''' </summary>
    Friend Function Lowest(ByRef count As Long) As Long
        Dim peak As Long
        Dim top As Long = Highest(peak)
        Dim best As Long = top
        count = peak
        For Each pair In _counts
            If pair.Value * 2 >= peak AndAlso pair.Key <> top AndAlso (best = top OrElse pair.Key < best) Then
                best = pair.Key
                count = pair.Value
            End If
        Next
        Return best
    End Function
End Class

' The drivers below take part in every scan with the ChangeNotifier defaults only.
Friend NotInheritable Class IndexBuilder
    Inherits FileSystemDefs.ChangeNotifier
End Class

Friend NotInheritable Class SessionManager
    Inherits FileSystemDefs.ChangeNotifier
End Class

Friend NotInheritable Class FileCatalog
    Inherits FileSystemDefs.ChangeNotifier
End Class

Friend NotInheritable Class WriteBuffer
    Inherits FileSystemDefs.ChangeNotifier
End Class

Friend Module ReportDriver
    Friend NotInheritable Class ReportBuilder
        Inherits FileSystemDefs.ChangeNotifier
    End Class
End Module

Friend Module OptionsDriver
    ''' <summary>PreviewCancelled stops a preview read (ChangeNotifier.Read).</summary>
    Friend NotInheritable Class OptionsStore
        Inherits FileSystemDefs.ChangeNotifier
        Friend PreviewCancelled As Boolean = False
    End Class
End Module

Friend Module LogDriver
    Friend NotInheritable Class LogWriter
        Inherits FileSystemDefs.ChangeNotifier
    End Class
End Module
