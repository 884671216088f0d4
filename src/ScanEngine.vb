''' <summary>
''' The scan engine: reads every sector of GlobalState.ActiveHost once and hands it to every
''' driver. Ranges that drivers queue (AddBlankRange, QueueSector, committed by Finish) are read first.
''' GlobalState.IsCancelled is True while a scan runs; GlobalState.IsRunning set to True asks it
''' to stop.
''' </summary>
Friend Module BlockWriter
    Friend FailedBlocks As Long = 0
    Private _lock As New Object
    Private _pending As New List(Of Long())
    Private _queue As New Queue(Of Long())
    Private _readAhead As New HashSet(Of Long)
    Private _position As Long = 0
    Private _drivers As New List(Of FileSystemDefs.ChangeNotifier)

    ''' <summary>The pause of the scan (AppState.IsPaused reads and sets this value).</summary>
    Friend Suspended As Boolean = False

    ''' <summary>Queues count sectors from start; Finish lets the scan read them next.</summary>
    Friend Sub AddBlankRange(ByVal start As Long, ByVal count As Long)
        SyncLock _lock
            _pending.Add(New Long() {start, count})
        End SyncLock
    End Sub

    ''' <summary>Queues one sector.</summary>
    Friend Sub QueueSector(ByVal position As Long)
        AddBlankRange(position, 1)
    End Sub

    ''' <summary>Commits the queued ranges, lowest first.</summary>
    Friend Sub Finish()
        SyncLock _lock
            _pending.Sort(Function(a, b) a(0).CompareTo(b(0)))
            For Each range As Long() In _pending
                _queue.Enqueue(range)
            Next
            _pending.Clear()
        End SyncLock
    End Sub

    ''' <summary>Runs the scan on its own background thread.</summary>
    Friend Sub Start()
        GlobalState.IsCancelled = True
        Dim thread As New Threading.Thread(AddressOf Run) With {.IsBackground = True}
        thread.Start()
    End Sub

    ''' <summary>The whole scan, on the scan thread.</summary>
    Private Sub Run()
        Dim disk As AppInfo.Disk = GlobalState.ActiveHost
        Dim total As Long = disk.Capacity
        SyncLock _lock
            _pending.Clear()
            _queue.Clear()
            _readAhead.Clear()
        End SyncLock
        _position = 0
        FailedBlocks = 0
        GlobalState.Progress = 0
        GlobalState.BytesRead = 0
        GlobalState.ErrorCount = 0
        GlobalState.IsRunning = False
        GlobalState.IsScanned = False
        FsRegistry.Clear()
        Try
            _drivers = New List(Of FileSystemDefs.ChangeNotifier)
            For Each driver In GlobalState.Drivers
                If driver IsNot Nothing AndAlso Not _drivers.Contains(driver) AndAlso driver.IsAvailable() Then _drivers.Add(driver)
            Next
            ForEachDriver(Sub(driver) driver.NotifyAdded())
            While Not GlobalState.IsRunning
                If Suspended Then
                    Threading.Thread.Sleep(50)
                    Continue While
                End If
                Dim sector As Long = NextSector(total)
                If sector < 0 Then
                    ' Ranges still pending when the disk ends are read too.
                    Finish()
                    sector = NextSector(total)
                    If sector < 0 Then Exit While
                End If
                ReadOne(disk, sector)
                GlobalState.Progress = _position / Math.Max(1, total)
            End While
            ForEachDriver(Sub(driver) driver.NotifyUpdated())
            ForEachDriver(Sub(driver) driver.NotifyRemoved())
            SyncLock GlobalState.ListLock
                GlobalState.QueueRecoverableItems()
            End SyncLock
        Finally
            GlobalState.IsScanned = True
            GlobalState.IsCancelled = False
        End Try
    End Sub

    ''' <summary>The next sector to read: a queued one first, else the next in order; -1 at the end.</summary>
    Private Function NextSector(ByVal total As Long) As Long
        SyncLock _lock
            While _queue.Count > 0
                Dim range As Long() = _queue.Peek()
                If range(1) <= 0 Then
                    _queue.Dequeue()
                    Continue While
                End If
                Dim sector As Long = range(0)
                range(0) += 1
                range(1) -= 1
                If sector >= 0 AndAlso sector < total AndAlso sector >= _position AndAlso _readAhead.Add(sector) Then
                    Return sector
                End If
            End While
            While _position < total
                Dim sector As Long = _position
                _position += 1
                If Not _readAhead.Remove(sector) Then Return sector
            End While
        End SyncLock
        Return -1
    End Function

    ''' <summary>Reads one sector and hands it to every driver; an unreadable one goes as AppInfo.EmptyBuffer.</summary>
    Private Sub ReadOne(ByVal disk As AppInfo.Disk, ByVal sector As Long)
        Dim buffer As AppInfo.SectorBuffer = AppInfo.NewSectorBuffer()
        If disk.TryReadBlock(sector, buffer) Then
            GlobalState.BytesRead += 512
        Else
            FailedBlocks += 1
            GlobalState.ErrorCount += 1
            buffer = AppInfo.EmptyBuffer
        End If
        ForEachDriver(Sub(driver) driver.OnSectorRead(sector, buffer))
    End Sub

    ''' <summary>Calls every available driver once (a driver in two slots still once), under ListLock.</summary>
    Private Sub ForEachDriver(ByVal action As Action(Of FileSystemDefs.ChangeNotifier))
        For Each driver In _drivers
            SyncLock GlobalState.ListLock
                Try
                    action(driver)
                Catch ex As Exception
                    DebugLog.WriteLine(ex.ToString())
                End Try
            End SyncLock
        Next
    End Sub
End Module

''' <summary>Counts of the entries the drivers found, by file system kind.</summary>
Friend Module FsRegistry
    Private _counts As New Dictionary(Of FileSystemDefs.FsType, Long)

    Friend Sub Clear()
        SyncLock _counts
            _counts.Clear()
        End SyncLock
    End Sub

    ''' <summary>Counts one entry found of this kind.</summary>
    Friend Sub AddFound(ByVal type As FileSystemDefs.FsType)
        SyncLock _counts
            Dim count As Long = 0
            _counts.TryGetValue(type, count)
            _counts(type) = count + 1
        End SyncLock
    End Sub

    Friend Function CountOf(ByVal type As FileSystemDefs.FsType) As Long
        SyncLock _counts
            Dim count As Long = 0
            _counts.TryGetValue(type, count)
            Return count
        End SyncLock
    End Function

    Friend Function FoundCount() As Long
        SyncLock _counts
            Return _counts.Values.Sum()
        End SyncLock
    End Function

    ''' <summary>The total size of what is found, as text.</summary>
    Friend Function FoundSize() As String
        Dim total As Long = 0
        SyncLock GlobalState.ListLock
            For Each root As FoundFolders.ExplorerItem In GlobalState.TypeHandlers.Values
                total += root.GetTotalSize()
            Next
        End SyncLock
        Return AppState.FormatSize(total)
    End Function
End Module

''' <summary>
''' A long action of the window (a search, a list build, a save): Start/Begin, the loop asks
''' IsCancelled (and pumps events), Finish ends it. A cancellable action shows a small window
''' titled title whose Cancel button cancels it; closing the program cancels it too.
''' </summary>
Friend Module ActionScope
    Private _cancelled As Boolean
    Private _window As Form

    Friend Sub Start(ByVal title As String, ByVal modal As Boolean, ByVal cancellable As Boolean, ByVal owner As Object)
        Cursor.Current = Cursors.WaitCursor
        CloseWindow()
        _cancelled = False
        If Not cancellable Then Return
        _window = New Form With {.Text = title, .FormBorderStyle = FormBorderStyle.FixedToolWindow, .ControlBox = False,
            .ShowInTaskbar = False, .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Size(240, 40)}
        Dim cancel As New Button With {.Text = "Cancel", .Dock = DockStyle.Fill}
        AddHandler cancel.Click, Sub() _cancelled = True
        _window.Controls.Add(cancel)
        _window.Show(TryCast(owner, IWin32Window))
        Application.DoEvents()
    End Sub

    Private Sub CloseWindow()
        If _window Is Nothing Then Return
        _window.Close()
        _window.Dispose()
        _window = Nothing
    End Sub

    Friend Function IsCancelled() As Boolean
        Return _cancelled OrElse AppState.IsShuttingDown
    End Function

    Friend Sub Finish()
        CloseWindow()
        Cursor.Current = Cursors.Default
    End Sub
End Module

''' <summary>Reading a found file's bytes from the open disk.</summary>
Friend Module PreviewWriter
    Friend Enum RunKind
        Any
    End Enum

    ''' <summary>Starts the copy stream of a preview: it is emptied.</summary>
    Friend Sub WriteHeader(ByVal stream As IO.Stream)
        stream.SetLength(0)
    End Sub

    ''' <summary>
    ''' A file as runs of bytes on the open disk: each run maps file bytes from offset to disk
    ''' bytes from diskOffset.
    ''' </summary>
    Friend Class IRandomAccessSource
        Private _runs As New List(Of Long())

        Friend Sub AddRun(ByVal offset As Long, ByVal length As Long, ByVal diskOffset As Long, ByVal diskLength As Long, ByVal kind As RunKind, ByVal flags As Long)
            If length <= 0 Then Return
            _runs.Add(New Long() {offset, Math.Min(length, diskLength), diskOffset})
        End Sub

        ''' <summary>The run holding file byte position (runs come in file order), or Nothing.</summary>
        Private Function FindRun(ByVal position As Long) As Long()
            Dim low As Integer = 0
            Dim high As Integer = _runs.Count - 1
            While low <= high
                Dim middle As Integer = (low + high) \ 2
                Dim run As Long() = _runs(middle)
                If position < run(0) Then
                    high = middle - 1
                ElseIf position >= run(0) + run(1) Then
                    low = middle + 1
                Else
                    Return run
                End If
            End While
            Return Nothing
        End Function

        ''' <summary>Reads count bytes at position into buffer; False when any byte cannot be read.</summary>
        Friend Function TryRead(ByVal position As Long, ByVal count As Integer, ByVal buffer As Byte(), ByVal bufferOffset As Integer) As Boolean
            Dim sector As AppInfo.SectorBuffer = AppInfo.NewSectorBuffer()
            Dim lastSector As Long = -1
            While count > 0
                Dim run As Long() = FindRun(position)
                If run Is Nothing Then Return False
                Dim diskByte As Long = run(2) + position - run(0)
                Dim within As Integer = CInt(diskByte Mod 512)
                Dim part As Integer = CInt(Math.Min(Math.Min(count, 512 - within), run(0) + run(1) - position))
                If diskByte \ 512 <> lastSector Then
                    lastSector = diskByte \ 512
                    If Not GlobalState.ActiveHost.TryReadBlock(lastSector, sector) Then Return False
                End If
                Array.Copy(sector.Data, within, buffer, bufferOffset, part)
                position += part
                bufferOffset += part
                count -= part
            End While
            Return True
        End Function
    End Class
End Module
