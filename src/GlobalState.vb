Imports FileSystemDefs

''' <summary>
''' Shared scanner instances, the lookup table and the pending-item queue. CreateDrivers fills the
''' Drivers slots, and BindDrivers then copies them into the typed fields below.
''' </summary>
Friend Module GlobalState
	Friend ActiveHost As AppInfo.Disk = Nothing
	Friend TypeHandlers As New SortedList(Of FsType, FoundFolders.ExplorerItem)
	''' <summary>
	''' 17 slots indexed by FsType values. CreateDrivers fills only some of them, so any loop over
	''' Drivers must skip Nothing entries.
	''' </summary>
	Friend Drivers(16) As FileSystemDefs.ChangeNotifier
	Friend Reader As FatVolumeHelper.VolumeReader = Nothing
	Friend Journal As FatVolumeHelper.VolumeReader = Nothing
	Friend Scanner As DiskLayout.SectorScanner = Nothing
	Friend Tracker As DiskLayout.SectorScanner = Nothing
	Friend Catalog As FileCatalog = Nothing
	Friend Recovery As BigEndianFileSystem = Nothing
	Friend Writer As WriteBuffer = Nothing
	Friend Indexer As IndexBuilder = Nothing
	Friend Sessions As SessionManager = Nothing
	Friend Logger As LogDriver.LogWriter = Nothing
	Friend Reporter As ReportDriver.ReportBuilder = Nothing
	Friend Options As OptionsDriver.OptionsStore = Nothing
	Friend Finder As FileDiagnostics.ItemFinder = Nothing
	Friend Ticks As Long = 0
	Private QueueLock As New Object
	Private PendingItems As New AppState.ByteSet(Of FoundFolders.ExplorerItem)
	Friend Progress As Double = 0
	Friend ListLock As New Object
	Friend IsRunning As Boolean = False
	Friend IsCancelled As Boolean = False
	Friend IsScanned As Boolean = False
	Friend BytesRead As Long = 0
	Friend BytesWritten As Long = 0
	Friend ErrorCount As Long = 0

	Friend Sub ResetDrivers()
		TypeHandlers.Clear()
		' Drivers whose GetFileSystemType() reports RAW are skipped here.
		For Each driver In Drivers
			If driver IsNot Nothing AndAlso driver.GetFileSystemType() <> FsType.RAW Then
				driver.Reset()
			End If
		Next
		' The LargeFile entry gets the call no matter what its GetFileSystemType() returns. If that is not RAW,
		' it was already called once in the loop above.
		If Drivers(FsType.LargeFile) IsNot Nothing Then
			Drivers(FsType.LargeFile).Reset()
		End If
		FileDiagnostics.ClearFoundTypes()
	End Sub

	''' <summary>
	''' Needs Finder bound first and a RAW entry in TypeHandlers. The SortedList indexer throws
	''' KeyNotFoundException when that key is missing.
	''' </summary>
	Friend Sub QueueRecoverableItems()
		Dim seen As New AppState.ByteSet(Of Integer)
		For Each result In FileEnums.TypeRecords
			' seen is keyed on CInt(ObjectType), so only the first result for each value is processed and
			' later duplicates are skipped.
			If result.WasFound AndAlso Not seen.Contains(CInt(result.ObjectType)) Then
				Dim item = Finder.GetFolder(-CInt(result.ObjectType))
				item.SetDisplayName(result.FolderName)
				item.SetParentFolder(TypeHandlers(FsType.RAW))
				seen.Add(CInt(result.ObjectType))
			End If
		Next
	End Sub

	Friend Sub CreateDrivers()
		' One instance per driver, in the slot of the type its found files carry (GetFsType).
		Drivers(FsType.File) = New FatVolumeHelper.VolumeReader
		Drivers(FsType.FAT) = New IndexBuilder
		Drivers(FsType.RFS) = New SessionManager
		Drivers(FsType.Hfs) = New DiskLayout.SectorScanner
		Drivers(FsType.Fossil) = New FileCatalog
		Drivers(FsType.UfsBE) = New BigEndianFileSystem
		Drivers(FsType.CD) = New WriteBuffer
		Drivers(FsType.XFS) = New ReportDriver.ReportBuilder
		Drivers(FsType.Squash) = New OptionsDriver.OptionsStore
		Drivers(FsType.Ext4) = New LogDriver.LogWriter
		Drivers(FsType.LargeFile) = New FileDiagnostics.ItemFinder
	End Sub

	''' <summary>
	''' Must run after CreateDrivers. DirectCast throws InvalidCastException if a slot holds a
	''' different type, and an empty slot just gives Nothing.
	''' </summary>
	Friend Sub BindDrivers()
		Reader = DirectCast(Drivers(FsType.File), FatVolumeHelper.VolumeReader)
		Journal = Reader
		Scanner = DirectCast(Drivers(FsType.Hfs), DiskLayout.SectorScanner)

		Tracker = Scanner

		Catalog = DirectCast(Drivers(FsType.Fossil), FileCatalog)

		Recovery = DirectCast(Drivers(FsType.UfsBE), BigEndianFileSystem)
		Writer = DirectCast(Drivers(FsType.CD), WriteBuffer)
		Indexer = DirectCast(Drivers(FsType.FAT), IndexBuilder)

		Sessions = DirectCast(Drivers(FsType.RFS), SessionManager)
		Reporter = DirectCast(Drivers(FsType.XFS), ReportDriver.ReportBuilder)

		Options = DirectCast(Drivers(FsType.Squash), OptionsDriver.OptionsStore)

		Logger = DirectCast(Drivers(FsType.Ext4), LogDriver.LogWriter)

		Finder = DirectCast(Drivers(FsType.LargeFile), FileDiagnostics.ItemFinder)
	End Sub

	Public Sub Enqueue(item As FoundFolders.ExplorerItem)
		' Nothing is dropped here, so DequeueAll never returns Nothing entries from Enqueue.
		If item Is Nothing Then Return
		SyncLock QueueLock
			PendingItems.Add(item)
		End SyncLock
	End Sub

	Public Function DequeueAll() As FoundFolders.ExplorerItem()
		' Sizing, copying and clearing happen under one lock. An item enqueued by another thread
		' cannot slip in between the copy and the clear and be lost.
		SyncLock QueueLock
			' When Count is 0 the upper bound is -1, which gives an empty array and skips the copy.
			Dim items As FoundFolders.ExplorerItem() = New FoundFolders.ExplorerItem(PendingItems.Count - 1) {}
			If PendingItems.Count > 0 Then
				PendingItems.CopyTo(items, 0)
			End If
			PendingItems.Clear()
			Return items
		End SyncLock
	End Function

	''' <summary>Sizes of the open disk.</summary>
	Friend NotInheritable Class Geometry
		Private Sub New()
		End Sub

		''' <summary>Sectors of GlobalState.ActiveHost, 0 with no disk open.</summary>
		Friend Shared Function GetDiskSize() As Long
			If ActiveHost Is Nothing Then Return 0
			Return ActiveHost.Capacity
		End Function
	End Class
End Module
