''' <summary>
''' File system kinds and the base of every scan driver. Values up to LargeFile index GlobalState.Drivers:
''' a found file's GetFsType() names the slot of the driver that found it.
''' </summary>
Friend Module FileSystemDefs

    Friend Enum FsType
        Unknown = 0
        File
        FAT
        Hfs
        UfsBE
        RFS
        NTFS
        Fossil
        CD
        XFS
        Squash
        Ext4
        LargeFile
        RAW
        exFAT
        ReFS
        ReFs_v2
        HfsPlus
        UfsLE
        Ext
        Zfs
    End Enum

    ''' <summary>
    ''' A scan driver: BlockWriter hands it every sector (OnSectorRead), it builds its folders by id
    ''' under one root (id 0, kept in GlobalState.TypeHandlers) and reads a found file back (Read).
    ''' </summary>
    Friend MustInherit Class ChangeNotifier
        Private _fsType As FsType = FsType.Unknown
        Private _folders As New Dictionary(Of Long, FoundFolders.ExplorerItem)
        Private _firstDataSector As Long = 0
        Private _sectorsPerCluster As Long = 1

        Friend Function GetFileSystemType() As FsType
            Return _fsType
        End Function

        Friend Sub SetFileSystemType(ByVal type As FsType)
            _fsType = type
        End Sub

        ''' <summary>Before the first sector of a scan.</summary>
        Friend Overridable Sub NotifyAdded()
        End Sub

        ''' <summary>After the last sector of a scan.</summary>
        Friend Overridable Sub NotifyRemoved()
        End Sub

        ''' <summary>After the last sector, before NotifyRemoved: flush what is pending.</summary>
        Friend Overridable Sub NotifyUpdated()
        End Sub

        ''' <summary>At the end of Reset.</summary>
        Protected Overridable Sub NotifyReset()
        End Sub

        ''' <summary>BlockWriter hands sectors only to drivers that are available.</summary>
        Friend Overridable Function IsAvailable() As Boolean
            Return True
        End Function

        ''' <summary>The per-sector call. By default it goes to OnNotify.</summary>
        Friend Overridable Sub OnSectorRead(ByVal sectorNumber As Long, ByVal sector As AppInfo.SectorBuffer)
            OnNotify(sectorNumber, sector)
        End Sub

        Friend Overridable Sub OnNotify(ByVal position As Long, ByVal buffer As AppInfo.SectorBuffer)
        End Sub

        ''' <summary>Forgets the folders and the geometry of the last scan.</summary>
        Friend Overridable Sub Reset()
            _folders.Clear()
            _firstDataSector = 0
            _sectorsPerCluster = 1
            NotifyReset()
        End Sub

        ''' <summary>
        ''' The folder with this id, made on first use. Id 0 is the root of this driver: it is
        ''' named after the file system kind and kept in GlobalState.TypeHandlers. Other folders
        ''' have no parent until the driver sets one.
        ''' </summary>
        Friend Function GetFolder(ByVal id As Long) As FoundFolders.ExplorerItem
            Dim folder As FoundFolders.ExplorerItem = Nothing
            If _folders.TryGetValue(id, folder) Then Return folder
            folder = New FoundFolders.ExplorerItem(GetFileSystemType())
            _folders(id) = folder
            If id = 0 Then
                folder.SetDisplayName(GetFileSystemType().ToString())
                GlobalState.TypeHandlers(GetFileSystemType()) = folder
            Else
                folder.SetDisplayName(id.ToString())
            End If
            Return folder
        End Function

#Region "Cluster geometry"
        ''' <summary>The sector where cluster 0 would start.</summary>
        Friend Function FirstDataSector() As Long
            Return _firstDataSector
        End Function

        Friend Sub SetFirstDataSector(ByVal sector As Long)
            _firstDataSector = sector
        End Sub

        Friend Function SectorsPerCluster() As Long
            Return _sectorsPerCluster
        End Function

        Friend Sub SetSectorsPerCluster(ByVal count As Long)
            If count > 0 Then _sectorsPerCluster = count
        End Sub

        Friend Function FindStartSectorOf(ByVal cluster As Long) As Long
            Return _firstDataSector + cluster * _sectorsPerCluster
        End Function

        ''' <summary>The cluster that holds a sector.</summary>
        Friend Function ClusterOfSector(ByVal sector As Long) As Long
            Return (sector - _firstDataSector) \ _sectorsPerCluster
        End Function

        ''' <summary>Queues a directory cluster so that BlockWriter reads it next.</summary>
        Friend Sub QueueCluster(ByVal cluster As Long)
            BlockWriter.AddBlankRange(FindStartSectorOf(cluster), _sectorsPerCluster)
            BlockWriter.Finish()
        End Sub

        ''' <summary>Notes the first cluster of a found file; nothing reads it back.</summary>
        Friend Sub NoteFileCluster(ByVal cluster As Long)
        End Sub
#End Region

#Region "Data of a found file"
        Friend Overridable Function OpenStream(ByVal request As SectorRuns.SectorRequest, ByVal length As Long) As PreviewWriter.IRandomAccessSource
            Return CreateState(request, length)
        End Function

        ''' <summary>By default the request's own runs of sectors, cut at length bytes.</summary>
        Friend Overridable Function CreateState(ByVal request As SectorRuns.SectorRequest, ByVal length As Long) As PreviewWriter.IRandomAccessSource
            Dim result As New PreviewWriter.IRandomAccessSource
            If request Is Nothing Then Return result
            Dim offset As Long = 0
            For Each run As Long() In request.Runs
                If offset >= length Then Exit For
                Dim count As Long = length - offset
                If run(1) >= 0 Then count = Math.Min(count, run(1) * 512)
                result.AddRun(offset, count, run(0) * 512, count, PreviewWriter.RunKind.Any, 0)
                offset += count
            Next
            Return result
        End Function

        ''' <summary>
        ''' Copies at most maxBytes of a found file to output, and to copy when given. A read that
        ''' fails throws.
        ''' </summary>
        Friend Sub Read(ByVal key As CacheKey, ByVal output As IO.Stream, ByVal maxBytes As Long, ByVal copy As IO.Stream)
            Dim length As Long = Math.Min(key.Size, maxBytes)
            Dim source As PreviewWriter.IRandomAccessSource = OpenStream(key.DataLocation, key.Size)
            Dim buffer(65535) As Byte
            Dim position As Long = 0
            While position < length
                If GlobalState.Options.PreviewCancelled Then Exit While
                Dim count As Integer = CInt(Math.Min(buffer.Length, length - position))
                If Not source.TryRead(position, count, buffer, 0) Then
                    Throw New IO.IOException()
                End If
                output.Write(buffer, 0, count)
                If copy IsNot Nothing Then copy.Write(buffer, 0, count)
                position += count
            End While
        End Sub
#End Region
    End Class
End Module

''' <summary>The cluster counts a driver thinks possible for the open disk; nothing reads them back.</summary>
Friend Module GuessSpec
    Friend Sub SetClusterCounts(ByVal counts As List(Of Long))
    End Sub
End Module
