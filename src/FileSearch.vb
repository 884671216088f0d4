' Keeps a shared list of search filters. Each filter picks cached items by name, size, kind,
' deleted state and place under a root folder, holds at most 12000 of them, and shows them as a
' tree node and a virtual list view. A filter is filled either by a full walk through Search or
' one item at a time through UpdateMatch. Both paths test items with Matches and add them through
' the same helpers, which skip duplicates. Match list changes and list view fills run under one
' module-wide lock. FillListView2 rebuilds rows only while the dirty flag is set, and then clears
' it.
Partial Friend Module FileSearch
    ''' <summary>
    ''' Module-wide lock shared by every filter. Monitor locks are re-entrant, so UpdateMatch can
    ''' call AddMatch while it already holds this lock.
    ''' </summary>
    Private _syncRoot As New Object
    Friend _filters As New List(Of SearchFilter)
    Friend NotInheritable Class SearchFilter
        Implements ITreeBinder

        Private _pattern As String
        Friend Function GetPattern() As String
            Return _pattern
        End Function
        ''' <summary>
        ''' Starts True so the first fill of a list view always builds its rows.
        ''' </summary>
        Private _dirty As Boolean = True
        Private _kind As SearchKind
        Private _rootFolder As FoundFolders.ExplorerItem = Nothing
        ''' <summary>
        ''' A negative bound means no limit on that side; Matches checks a bound only when it is
        ''' zero or more.
        ''' </summary>
        Private _minSize As Long = -1
        Private _maxSize As Long = -1
        Private _violationFilter As DeletedFilter
        Public Sub New(ByVal pattern As String, ByVal kind As SearchKind, ByVal rootFolder As FoundFolders.ExplorerItem, ByVal violationFilter As DeletedFilter, ByVal minSize As Long, ByVal maxSize As Long)
            MyBase.New()
            _pattern = pattern
            ' True when the pattern holds either of the two looked-up wildcard characters; Matches
            ' then uses WildcardMatch instead of a plain substring test.
            _hasWildcards = _pattern.IndexOf(StringTable.GetString(-1732819406)) >= 0 Or _pattern.IndexOf(StringTable.GetString(-1732797613)) >= 0
            _kind = kind
            _rootFolder = rootFolder
            _violationFilter = violationFilter
            _minSize = minSize
            _maxSize = maxSize
        End Sub
        Private _matches As New ItemList
        Private _hasWildcards As Boolean
        Public ReadOnly Property IsDirty() As Boolean
            Get
                Return _dirty
            End Get
        End Property
        Friend Function GetRootFolder() As FoundFolders.ExplorerItem
            Return _rootFolder
        End Function
        ''' <summary>
        ''' Compares a whole name against a pattern, ignoring case, by consuming both from the
        ''' front. A literal must equal the next name character, and the skip character drops one
        ''' character from each. The span character tries each later position of the following
        ''' pattern character and recurses on the rest. Example without wildcards: "abc" against
        ''' "ABC" consumes a, b and c in pairs, ends with both empty and returns True.
        ''' </summary>
        Private Function WildcardMatch(ByVal name As String, ByVal pattern As String) As Boolean
            If pattern = String.Empty Then Return False

            pattern = pattern.ToLower
            name = name.ToLower

            ' A name lacking the looked-up string gets it appended, so the end check below also
            ' accepts a name left holding only that string.
            If name.IndexOf(StringTable.GetString(-1732819553)) < 0 Then name += StringTable.GetString(-1732819553)

            Do While Len(pattern) > 0 And Len(name) > 0
                If pattern(0) = StringTable.GetString(-1732797613) Then
                    pattern = pattern.Remove(0, 1)
                    name = name.Remove(0, 1)
                ElseIf pattern = StringTable.GetString(-1732819406) Then
                    Return True
                ElseIf pattern(0) = StringTable.GetString(-1732819406) Then
                    ' Every place where the character after the star occurs is tried in turn.
                    Dim position As Integer = name.IndexOf(pattern(1))
                    Do While position >= 0
                        If WildcardMatch(name.Remove(0, position), pattern.Remove(0, 1)) Then Return True
                        position = name.IndexOf(pattern(1), position + 1)
                    Loop
                    Return False

                Else
                    If pattern(0) <> name(0) Then Return False
                    pattern = pattern.Remove(0, 1)
                    name = name.Remove(0, 1)
                End If

            Loop

            ' The loop stops when either string runs out; a used-up pattern matches only an empty
            ' name or one left with just the appended string.
            If Len(pattern) = 0 Then

                If name = String.Empty Then Return True


                If name = StringTable.GetString(-1732819553) Then Return True

                Return False

            Else

                ' Leftover pattern characters still match an empty name if every one of them is
                ' '*'.
                If Len(name) = 0 Then
                    For Each c As Char In pattern
                        If c <> "*"c Then Return False
                    Next
                    Return True
                End If

                Return True

            End If
        End Function
        ''' <summary>
        ''' Tests run in a fixed order: size, kind, deleted state, place under the root folder, then
        ''' the name, and the first failure returns False. Items of size zero never match. Example:
        ''' with _minSize 100 and _maxSize -1, an item of 50 fails at once and one of 5000 goes on
        ''' to the kind test.
        ''' </summary>
        Friend Function Matches(ByVal item As CacheKey) As Boolean
            If item.Size = 0 Then Return False
            If _minSize >= 0 AndAlso item.Size < _minSize Then Return False
            If _maxSize >= 0 AndAlso item.Size > _maxSize Then Return False
            Select Case _kind
                Case SearchKind.FilesFoldersLinks
                Case SearchKind.OnlyFiles
                    If TypeOf item Is FoundFolders.ExplorerItem Then Return False
                Case SearchKind.OnlyFolders
                    If Not TypeOf item Is FoundFolders.ExplorerItem Then Return False
            End Select
            Select Case _violationFilter
                Case DeletedFilter.OnlyAuthorisedEntries
                Case DeletedFilter.OnlyCurrentViolations
                    If Not item.IsDeleted Then Return False
                Case DeletedFilter.OnlyFoundViolations
                    If item.IsDeleted Then Return False
            End Select
            ' The item passes only if the root folder is a strict ancestor; reaching the top of
            ' the parent chain without meeting it rejects the item.
            If _rootFolder IsNot Nothing Then
                Dim parent As FoundFolders.ExplorerItem = item.ParentFolder
                Do
                    If parent Is Nothing Then Return False
                    If parent.Equals(_rootFolder) Then Exit Do
                    parent = parent.ParentFolder
                Loop


            End If
            If _hasWildcards Then

                Return WildcardMatch(item.GetDisplayName(), _pattern)


            Else
                ' Without wildcards the pattern is a case-insensitive substring, so "rep" matches
                ' "Report.doc".
                Return (item.GetDisplayName().ToLower.IndexOf(_pattern.ToLower) >= 0)

            End If
        End Function
        Private Sub AddMatch(ByVal item As CacheKey)
            SyncLock FileSearch._syncRoot
                If _matches.ContainsItem(item) Then Return
                _matches.AddItem(item)
            End SyncLock
        End Sub
        Private Sub RemoveMatch(ByVal item As CacheKey)
            SyncLock FileSearch._syncRoot
                If Not _matches.ContainsItem(item) Then Return
                _matches.RemoveItem(item)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Re-tests one item and brings the list in line with the result. It returns early when
        ''' membership already agrees with the test. New matches are dropped once 12000 are held,
        ''' and only a real change sets the dirty flag.
        ''' </summary>
        Friend Sub UpdateMatch(ByVal item As CacheKey)
            Dim isMatch As Boolean = Matches(item)
            SyncLock FileSearch._syncRoot
                If Not (isMatch Xor _matches.ContainsItem(item)) Then Return

                If isMatch And _matches.Count < 12000 Then
                    AddMatch(item)
                ElseIf Not isMatch Then
                    RemoveMatch(item)
                End If
                _dirty = True
            End SyncLock
        End Sub
        ''' <summary>
        ''' Takes the list lock before the module lock. Returns at once when nothing has changed
        ''' since the last fill; otherwise rebuilds the sorted rows and resizes the virtual list.
        ''' </summary>
        Friend Sub FillListView2(ByVal listView As ListView, ByVal items As List(Of ListHelpers.ItemView)) Implements ITreeBinder.FillListView2
            SyncLock GlobalState.ListLock
                SyncLock FileSearch._syncRoot
                    If Not IsDirty() Then Return
                    items.Clear()
                    For Each match As CacheKey In GetMatches
                        items.Add(New ListHelpers.ItemView(match))
                    Next
                    items.Sort(ItemComparer.Sorter)
                    ' Setting the size to zero first makes the control drop its cached rows even
                    ' when the count stays the same.
                    listView.VirtualListSize = 0
                    listView.VirtualListSize = items.Count
                    If listView.VirtualListSize > 0 Then listView.RedrawItems(0, listView.VirtualListSize - 1, False)
                    _dirty = False
                End SyncLock
            End SyncLock
        End Sub
        ''' <summary>
        ''' Depth-first walk: a child folder is searched before that folder itself is tested.
        ''' Folders of size zero are skipped with their contents, and the walk stops on a cancelled
        ''' action. At 12000 matches the check after each child returns, so every level of the
        ''' recursion unwinds.
        ''' </summary>
        Private Sub CollectMatches(ByVal folder As FoundFolders.ExplorerItem)
            If folder.Size = 0 Then Return
            If ActionScope.IsCancelled Then Return
            AppState.PumpEvents()
            For Each child In folder.GetMatches
                If TypeOf child Is FoundFolders.ExplorerItem Then CollectMatches(child)
                If _matches.Count < 12000 AndAlso Matches(child) Then AddMatch(child)
                If _matches.Count = 12000 Then Return
            Next
        End Sub
        ''' <summary>
        ''' Holds the module lock for the whole walk, so UpdateMatch and list fills wait until it
        ''' ends.
        ''' </summary>
        Friend Sub Search(ByVal folder As FoundFolders.ExplorerItem)
            SyncLock FileSearch._syncRoot
                CollectMatches(folder)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Hands out the live list, not a copy; the lock covers only fetching the reference.
        ''' </summary>
        Public ReadOnly Property GetMatches() As ItemList
            Get
                SyncLock FileSearch._syncRoot
                    Return _matches
                End SyncLock
            End Get
        End Property
        Public ReadOnly Property MatchCount() As Integer
            Get
                Return _matches.Count
            End Get
        End Property
        Public Sub BindNode(ByVal node As TreeNode) Implements ITreeBinder.BindNode
            node.Text = StringTable.GetString(-1732797621) & _pattern
            node.ImageIndex = 2
            node.SelectedImageIndex = node.ImageIndex
            ' The tag points back at the filter, so a selected node leads to it.
            node.Tag = Me
        End Sub
        Public Sub FillListView(ByVal listView As ListView, ByVal items As List(Of ListHelpers.ItemView)) Implements ITreeBinder.FillListView
            ' Adds one extra column when fewer than five exist; after the rows are filled, the
            ' last column is sized to its content.
            If listView.Columns.Count < 5 Then listView.Columns.Add(StringTable.GetString(-1732797514), 100, HorizontalAlignment.Left)
            ' Forcing the dirty flag makes FillListView2 rebuild even when no match has changed.
            _dirty = True
            FillListView2(listView, items)
            listView.Columns(listView.Columns.Count - 1).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
        End Sub
        Friend ReadOnly Property GetTotalSize() As Long
            Get
                Dim total As Long = 0
                ' Sums Size over all current matches; the total is zero when there are none.
                For Each match In GetMatches()
                    total += match.Size
                Next
                Return total
            End Get
        End Property
        Friend Function GetDisplayName() As String
            Return AppState.RemoveControlChars(StringTable.GetString(-1732797527) & _pattern)
        End Function
        Public ReadOnly Property IsFolder() As Boolean Implements ITreeBinder.IsFolder
            Get
                Return False
            End Get
        End Property
        Public Function GetChildren() As List(Of ITreeBinder) Implements ITreeBinder.GetChildren
            Return New List(Of ITreeBinder)
        End Function
        Public Function Clone() As ITreeBinder Implements ITreeBinder.Clone
            Return Nothing
        End Function
    End Class
End Module
