''' <summary>
''' A found file: name, size, deleted state, parent folder, where its data is (DataLocation) and its two
''' times (CreationTime created, LastWriteTime written). A change marks the parent folder dirty and queues it and its
''' root for the tree (GlobalState.Enqueue).
''' </summary>
Friend Class CacheKey
    Private _fsType As FileSystemDefs.FsType
    Private _name As String = String.Empty
    Protected _size As Long = 0
    Private _deleted As Boolean = False
    Private _parent As FoundFolders.ExplorerItem = Nothing
    Friend DataLocation As SectorRuns.SectorRequest = Nothing
    Friend CreationTime As ItemTimes.ClusterRange = Nothing
    Friend LastWriteTime As ItemTimes.ClusterRange = Nothing

    Public Sub New(ByVal type As FileSystemDefs.FsType)
        _fsType = type
    End Sub

    Friend Function GetFsType() As FileSystemDefs.FsType
        Return _fsType
    End Function

    Friend Sub SetDisplayName(ByVal name As String)
        If name Is Nothing Then name = String.Empty
        If name = _name Then Return
        _name = name
        Changed()
    End Sub

    ''' <summary>Size in bytes; for a folder, the total of everything below it.</summary>
    Friend ReadOnly Property Size() As Long
        Get
            Return _size
        End Get
    End Property

    Friend Sub SetSize(ByVal size As Long)
        AddSize(size - _size)
    End Sub

    Protected Sub AddSize(ByVal delta As Long)
        If delta = 0 Then Return
        _size += delta
        If _parent IsNot Nothing Then _parent.AddSize(delta)
        Changed()
    End Sub

    ''' <summary>Deleted.</summary>
    Friend ReadOnly Property IsDeleted() As Boolean
        Get
            Return _deleted
        End Get
    End Property

    Friend Sub SetDeleted(ByVal deleted As Boolean)
        If deleted = _deleted Then Return
        _deleted = deleted
        Changed()
    End Sub

    ''' <summary>Parent folder.</summary>
    Friend ReadOnly Property ParentFolder() As FoundFolders.ExplorerItem
        Get
            Return _parent
        End Get
    End Property

    ''' <summary>
    ''' Moves the item under parent. A parent that lies below the item itself is refused, so the
    ''' folders never form a loop.
    ''' </summary>
    Friend Sub SetParentFolder(ByVal parent As FoundFolders.ExplorerItem)
        If parent Is _parent Then Return
        Dim up As CacheKey = parent
        While up IsNot Nothing
            If up Is Me Then Return
            up = up._parent
        End While
        If _parent IsNot Nothing Then
            _parent.RemoveEntry(Me, _size)
        End If
        _parent = parent
        If _parent IsNot Nothing Then
            _parent.AddEntry(Me, _size)
        End If
        Changed()
    End Sub

    Protected Sub Changed()
        If _parent IsNot Nothing Then _parent.MarkDirty()
        Dim top As CacheKey = Me
        While top._parent IsNot Nothing
            top = top._parent
        End While
        GlobalState.Enqueue(TryCast(top, FoundFolders.ExplorerItem))
    End Sub

    Friend Function GetDisplayName() As String
        Return _name
    End Function

    ''' <summary>The names from the root down, joined by the path separator.</summary>
    Friend Function GetPath() As String
        If _parent Is Nothing Then Return _name
        Return _parent.GetPath() & IO.Path.DirectorySeparatorChar & _name
    End Function

    ''' <summary>The text after the last dot of the name, without the dot.</summary>
    Friend Function GetExtension() As String
        Dim extension As String = IO.Path.GetExtension(_name)
        If extension.Length > 0 Then extension = extension.Substring(1)
        Return extension
    End Function
End Class

''' <summary>The entries of a folder or of a search filter, in the order they were added.</summary>
Friend Class ItemList
    Inherits List(Of CacheKey)
    Private _index As New HashSet(Of CacheKey)

    Friend Function ContainsItem(ByVal item As CacheKey) As Boolean
        Return _index.Contains(item)
    End Function

    Friend Sub AddItem(ByVal item As CacheKey)
        If _index.Add(item) Then Add(item)
    End Sub

    Friend Sub RemoveItem(ByVal item As CacheKey)
        If _index.Remove(item) Then Remove(item)
    End Sub

End Class

Friend Module FoundFolders
    ''' <summary>
    ''' A found folder: a CacheKey whose size is the total of its entries, shown as a tree node.
    ''' Clone() gives the parent folder.
    ''' </summary>
    Friend Class ExplorerItem
        Inherits CacheKey
        Implements ITreeBinder

        Private _entries As New ItemList
        Private _dirty As Boolean = True

        Public Sub New(ByVal type As FileSystemDefs.FsType)
            MyBase.New(type)
        End Sub

        ''' <summary>Entries.</summary>
        Friend Function GetMatches() As ItemList
            Return _entries
        End Function

        Friend Sub AddEntry(ByVal item As CacheKey, ByVal size As Long)
            _entries.AddItem(item)
            AddSize(size)
            MarkDirty()
        End Sub

        Friend Sub RemoveEntry(ByVal item As CacheKey, ByVal size As Long)
            _entries.RemoveItem(item)
            AddSize(-size)
            MarkDirty()
        End Sub

        Friend Sub MarkDirty()
            _dirty = True
            GlobalState.Enqueue(Me)
        End Sub

        Friend Function GetTotalSize() As Long
            Return Size
        End Function

        ''' <summary>A folder node has an expander when it holds a folder with something in it.</summary>
        Public ReadOnly Property IsFolder() As Boolean Implements ITreeBinder.IsFolder
            Get
                For Each entry As CacheKey In _entries
                    If TypeOf entry Is ExplorerItem AndAlso entry.Size > 0 Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>Only the root of a driver (GlobalState.TypeHandlers) may become a top node of the tree.</summary>
        Friend Function IsValid() As Boolean
            Return ParentFolder Is Nothing AndAlso GlobalState.TypeHandlers.ContainsValue(Me)
        End Function

        Friend Function IsDirty() As Boolean
            Return _dirty
        End Function

        Public Sub BindNode(ByVal node As TreeNode) Implements ITreeBinder.BindNode
            If node.Text <> GetDisplayName() Then node.Text = GetDisplayName()
            node.ImageIndex = 0
            node.SelectedImageIndex = node.ImageIndex
            node.Tag = Me
        End Sub

        Public Sub FillListView(ByVal listView As ListView, ByVal items As List(Of ListHelpers.ItemView)) Implements ITreeBinder.FillListView
            FillListView2(listView, items)
        End Sub

        Public Sub FillListView2(ByVal listView As ListView, ByVal items As List(Of ListHelpers.ItemView)) Implements ITreeBinder.FillListView2
            SyncLock GlobalState.ListLock
                items.Clear()
                For Each entry As CacheKey In _entries
                    items.Add(New ListHelpers.ItemView(entry))
                Next
                items.Sort(ItemComparer.Sorter)
                listView.VirtualListSize = 0
                listView.VirtualListSize = items.Count
                If listView.VirtualListSize > 0 Then listView.RedrawItems(0, listView.VirtualListSize - 1, False)
                _dirty = False
            End SyncLock
        End Sub

        ''' <summary>The folders inside, in the order of the tree.</summary>
        Public Function GetChildren() As List(Of ITreeBinder) Implements ITreeBinder.GetChildren
            Dim folders As New List(Of ExplorerItem)
            For Each entry As CacheKey In _entries
                Dim folder As ExplorerItem = TryCast(entry, ExplorerItem)
                If folder IsNot Nothing AndAlso folder.GetTotalSize() > 0 Then folders.Add(folder)
            Next
            folders.Sort(ListHelpers.NameComparer)
            Return folders.ConvertAll(Of ITreeBinder)(Function(f) f)
        End Function

        ''' <summary>The parent folder.</summary>
        Public Function Clone() As ITreeBinder Implements ITreeBinder.Clone
            Return ParentFolder
        End Function
    End Class
End Module

''' <summary>A time and the byte offset of the record it was read from.</summary>
Friend Module ItemTimes
    Friend Class ClusterRange
        Friend Timestamp As Date
        Friend RecordOffset As Long

        Public Sub New()
        End Sub

        Public Sub New(ByVal time As Date, ByVal offset As Long)
            Timestamp = time
            RecordOffset = offset
        End Sub
    End Class
End Module

''' <summary>Where the data of a found file lies: runs of sectors {first sector, count}.</summary>
Friend Module SectorRuns
    Friend Class SectorRequest
        Friend Runs As New List(Of Long())

        Public Sub New()
        End Sub

        ''' <summary>One run from firstSector to the end of the file.</summary>
        Public Sub New(ByVal firstSector As Long)
            AddRun(firstSector, -1)
        End Sub

        ''' <summary>A count below 0 means up to the end of the file.</summary>
        Friend Sub AddRun(ByVal firstSector As Long, ByVal sectorCount As Long)
            Runs.Add(New Long() {firstSector, sectorCount})
        End Sub
    End Class
End Module
