' Builds the contents of a ListView of disk-like items for a scan and then prunes it.
' ScanAndPopulate drives the whole pass: it resets the module's lists, loads one volume per drive
' letter A to Z into _allItems on a full scan, and adds the results of several generator stages
' from other modules. It then adds ScanState.Items and calls REMOVEDUPLICATES. That call drops
' tiny or floppy-sized entries, entries almost fully covered by segments of other entries, entries
' matching a drive-letter volume's segment layout, and repeated config texts. Cancellation from
' ActionScope is collected across the stages and picks the closing status message.
Option Strict On

Friend Module DuplicateScanner
	''' <summary>
	''' Drive-letter volumes from the last full scan, which CONTAININTOLIST compares candidates
	''' against. ScanAndPopulate clears it at the start of every scan, and only LOADALLFILESLIST
	''' refills it, so it stays empty when a single item is scanned and nothing then matches.
	''' </summary>
	Private _allItems As List(Of AppInfo.Disk)
	''' <summary>
	''' Cleared at the start of every scan and passed to the generator stages in ADDVIRTUALITEMS;
	''' nothing in this module adds to it.
	''' </summary>
	Private _allItems_ As List(Of AppInfo.Disk)

	''' <summary>
	''' Multipliers for IsSuspiciousSize; each one is scaled by 2048 * 1024 to give a byte size.
	''' </summary>
	Private _forbiddenDensities As List(Of Long)


	''' <summary>
	''' A module constructor runs once before the module's first use, so the lists exist before any
	''' other method here touches them.
	''' </summary>
	Sub New()
		_allItems = New List(Of AppInfo.Disk)
		_allItems_ = New List(Of AppInfo.Disk)

		Dim densities() As Long = {128L, 2048L}
		_forbiddenDensities = New List(Of Long)(densities)
	End Sub


	''' <summary>
	''' Returns True when size lies within 5% of any target byte size. For 128 the target is 128 *
	''' 2048 * 1024 = 268,435,456 bytes, so a size of 260,000,000 gives a ratio of about 0.969, a
	''' deviation of 0.031, and returns True. For 2048 the target is 4,294,967,296. Long / Long
	''' yields a Double in VB, so the ratio is not truncated.
	''' </summary>
	Private Function IsSuspiciousSize(ByVal size As Long) As Boolean
		For Each fd As Long In _forbiddenDensities
			Dim limit As Long = fd * 2048L * 1024L

			'allow a margin
			If Math.Abs(size / limit - 1) < 0.05 Then
				Return True
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' Shows a modal exclamation box over the main window only when the entry's size is suspicious;
	''' otherwise it does nothing.
	''' </summary>
	Friend Sub ShowSizeWarning(ByVal entry As AppInfo.SizedFileEntry)

		If Not IsSuspiciousSize(entry.GetSize()) Then Return

		MessageBox.Show(AppInstances.GetForms().GetMainWindow(), StringTable.GetString(-1732806904), StringTable.GetString(-1732807620), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
	End Sub

	''' <summary>
	''' Returns True when the lists differ, that is, as soon as some segment of FIRSTITEMS has no
	''' Equals match anywhere in SECONDITEMS. It returns False when every first segment is matched,
	''' including when FIRSTITEMS is empty. Repeats are not counted, which is why CONTAININTOLIST
	''' compares the list lengths first.
	''' </summary>
	Private Function PARTITIONEQUALITY(ByVal FIRSTITEMS As List(Of CacheModule.OffsetSegment), ByVal SECONDITEMS As List(Of CacheModule.OffsetSegment)) As Boolean

		For Each l1 As CacheModule.OffsetSegment In FIRSTITEMS
			Trace.Assert(Not l1 Is Nothing, StringTable.GetString(-1732807634) & l1.ToConfigText())
			Dim unmatched As Boolean = True
			For Each l2 As CacheModule.OffsetSegment In SECONDITEMS
				Trace.Assert(Not l2 Is Nothing, StringTable.GetString(-1732807646) & l2.ToConfigText())
				If l1.Equals(l2) Then
					unmatched = False
				End If
			Next

			If unmatched Then
				Return True
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' Writes one debug log line per segment with its first child's config text, its start offset
	''' and its size, so each segment needs at least one child.
	''' </summary>
	Private Sub Trace_Partition(ByVal segments As List(Of CacheModule.OffsetSegment))
		For Each segment As CacheModule.OffsetSegment In segments
			DebugLog.WriteFormatted(StringTable.GetString(-1732807658), segment.Children(0).ToConfigText(), segment.StartOffset(), segment.GetSize(), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
		Next
	End Sub

	''' <summary>
	''' Returns True when some volume in _allItems breaks down into the same segments as node. Both
	''' are flattened with CollectDevices into fresh lists, and a match needs equal counts with
	''' every node segment found among the volume's. Both layouts are logged before each comparison,
	''' and node is collected again for each volume.
	''' </summary>
	Private Function CONTAININTOLIST(ByVal node As CacheModule.CacheNode) As Boolean
		Trace.Assert(Not _allItems Is Nothing, StringTable.GetString(-1732807566))

		For Each volume As AppInfo.Disk In _allItems

			Trace.Assert(Not volume Is Nothing, StringTable.GetString(-1732807576))
			Dim nodeSegments As New List(Of CacheModule.OffsetSegment)
			Dim volumeSegments As New List(Of CacheModule.OffsetSegment)
			node.CollectDevices(nodeSegments)
			volume.CollectDevices(volumeSegments)
			DebugLog.WriteLine(StringTable.GetString(-1732807586))
			Trace_Partition(nodeSegments)
			DebugLog.WriteLine(StringTable.GetString(-1732807593))
			Trace_Partition(volumeSegments)
			If nodeSegments.Count = volumeSegments.Count Then

				If Not PARTITIONEQUALITY(nodeSegments, volumeSegments) Then

					Return True
				End If
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Appends one ListViewItem per disk, built by AppInfo.GetListViewItem, in list order.
	''' </summary>
	Private Sub ADDITEMSTOVIEW(ByVal ALIST As ListView, ByVal items As List(Of AppInfo.Disk))
		Trace.Assert(Not ALIST Is Nothing, StringTable.GetString(-1732807604))
		Trace.Assert(Not items Is Nothing, StringTable.GetString(-1732807614))

		For Each disk As AppInfo.Disk In items
			Trace.Assert(Not disk Is Nothing, StringTable.GetString(-1732807493))
			ALIST.Items.Add(AppInfo.GetListViewItem(disk, ALIST))
		Next
	End Sub

	''' <summary>
	''' Tries to build a CharNode for each letter from A to Z. A letter whose construction throws is
	''' skipped silently, so the result holds only the letters that built without an exception,
	''' possibly none.
	''' </summary>
	Private Function CALCULATEDALLITEMS() As List(Of AppInfo.Disk)
		ActionScope.Start(StringTable.GetString(-1732807503), False, False, Nothing)
		Dim letterItems As New List(Of AppInfo.Disk)

		For intLetter As Integer = 65 To 90 '"A" "Z"
			Dim letter As String = Chr(intLetter)
			Try

				Dim volume As New AppInfo.CharNode(letter)

				Trace.Assert(volume.LoaderData() IsNot Nothing)
				letterItems.Add(volume)

			Catch

			End Try
		Next
		Return letterItems
	End Function

	''' <summary>
	''' Fills the view with the drive-letter volumes and keeps the same list in _allItems for the
	''' later containment checks.
	''' </summary>
	Private Sub LOADALLFILESLIST(ByVal ALIST As ListView)
		ActionScope.Start(StringTable.GetString(-1732807503), False, False, Nothing)
		Dim items As List(Of AppInfo.Disk) = CALCULATEDALLITEMS()

		Trace.Assert(Not items Is Nothing, StringTable.GetString(-1732807533))

		ADDITEMSTOVIEW(ALIST, items)
		Trace.Assert(Not _allItems Is Nothing, StringTable.GetString(-1732807543))
		_allItems = items

		Trace.Assert(Not _allItems Is Nothing, StringTable.GetString(-1732807428))

	End Sub

	''' <summary>
	''' Runs the generator stages in order, announcing each with ActionScope.Start, and appends
	''' their results to the view. Any stage that reports cancellation sets modifiedList_. The flag
	''' is only ever ORed, so a True passed in by the caller survives.
	''' </summary>
	Private Sub ADDVIRTUALITEMS(ByVal ALIST As ListView, ByVal bMultiDir As Boolean, ByRef modifiedList_ As Boolean)

		Dim args As String() = Environment.GetCommandLineArgs()

		' The whole method is skipped when any command-line argument, lower-cased, equals either
		' of two string-table values; the executable path is checked too, since it is the first
		' argument.
		For Each arg As String In args
			arg = arg.ToLower()
			If arg = StringTable.GetString(-1732807437) Or arg = StringTable.GetString(-1732807457) Then
				Return
			End If
		Next

		ActionScope.Start(StringTable.GetString(-1732807477), False, True, Nothing)
		ADDITEMSTOVIEW(ALIST, SizeFilters.GenerateListOfSingleFiles(ScanState.Items, _allItems_, False))
		modifiedList_ = modifiedList_ Or ActionScope.IsCancelled()

		ActionScope.Start(StringTable.GetString(-1732807387), False, True, Nothing)
		ADDITEMSTOVIEW(ALIST, SizeFilters.GenerateListOfSameNameFiles(ScanState.Items, _allItems_))
		modifiedList_ = modifiedList_ Or ActionScope.IsCancelled()

		ActionScope.Start(StringTable.GetString(-1732807297), False, True, Nothing)
		ADDITEMSTOVIEW(ALIST, SizeFilters.GenerateListOfDirectories(ScanState.Items))
		modifiedList_ = modifiedList_ Or ActionScope.IsCancelled()

		' bMultiDir is True only for a full scan. The stages below feed each other: the recovered
		' volumes go into CollectNodes, and both results go into GenerateListOfExtras, so their
		' order matters.
		If bMultiDir Then

			ActionScope.Start(StringTable.GetString(-1732807349), False, True, Nothing)
			ADDITEMSTOVIEW(ALIST, TypeScanner.GenerateListOfFCDs(ScanState.Items, Nothing))
			modifiedList_ = modifiedList_ Or ActionScope.IsCancelled()

			ActionScope.Start(StringTable.GetString(-1732807263), False, True, Nothing)
			Dim recoveredItems As List(Of AppInfo.Disk) = DiskScanner.RecoverVolumes(ScanState.Items, _allItems_, Nothing)
			ADDITEMSTOVIEW(ALIST, recoveredItems)
			modifiedList_ = modifiedList_ Or ActionScope.IsCancelled()

			ActionScope.Start(StringTable.GetString(-1732807172), False, True, Nothing)
			Dim collectedItems As List(Of AppInfo.Disk) = PackageLoader.CollectNodes(ScanState.Items, _allItems_, recoveredItems, Nothing)
			ADDITEMSTOVIEW(ALIST, collectedItems)
			modifiedList_ = modifiedList_ Or ActionScope.IsCancelled()

			ActionScope.Start(StringTable.GetString(-1732807208), False, True, Nothing)
			ADDITEMSTOVIEW(ALIST, ExtraScanner.GenerateListOfExtras(ScanState.Items, _allItems_, recoveredItems, collectedItems, Nothing))
			modifiedList_ = modifiedList_ Or ActionScope.IsCancelled()
		End If
	End Sub

	''' <summary>
	''' Walks node's tree and, for each OffsetSegment, adds the range it covers to the IntervalSet
	''' keyed by its first child's config text, but only when that key exists. Segments are not
	''' descended into. StartOffset is multiplied by 512, so a segment starting at 4 with size 1024
	''' adds the range (2048, 1024).
	''' </summary>
	Private Sub TALLYSEGMENTS(ByVal node As CacheModule.CacheNode, ByVal itemsFilter As Dictionary(Of String, IntervalSet))

		If TypeOf node Is CacheModule.OffsetSegment Then
			Dim segment As CacheModule.OffsetSegment = DirectCast(node, CacheModule.OffsetSegment)
			Dim key As String = segment.Children(0).ToConfigText()
			If Not itemsFilter.ContainsKey(key) Then
				Return
			End If
			itemsFilter(key).AddRange(segment.StartOffset() * 512L, segment.GetSize())
			Return
		End If

		For Each child As AppInfo.Disk In node.Children
			If TypeOf child Is CacheModule.CacheNode Then
				TALLYSEGMENTS(DirectCast(child, CacheModule.CacheNode), itemsFilter)
			End If
		Next
	End Sub

	''' <summary>
	''' Prunes the view in passes. It first gives each listed config text an empty IntervalSet and
	''' tallies into it the segments that listed CacheNodes place on that entry. It then decides for
	''' each item whether to drop it, and finally removes repeated config texts. Each removal calls
	''' ListViewHelper.MarkRemoved with a reason while the item is still in the list, and only then
	''' removes it.
	''' </summary>
	Private Sub REMOVEDUPLICATES(ByVal ALIST As ListView)
		Dim itemsFilter As New Dictionary(Of String, IntervalSet)

		For Each l As ListViewItem In ALIST.Items
			Dim item As AppInfo.Disk = DirectCast(l.Tag, AppInfo.Disk)
			' Assigning through the indexer means items sharing a config text share one set
			' instead of throwing.
			itemsFilter(item.ToConfigText()) = New IntervalSet()
		Next

		Dim disk As AppInfo.Disk

		For Each l As ListViewItem In ALIST.Items
			disk = DirectCast(l.Tag, AppInfo.Disk)
			If TypeOf disk Is CacheModule.CacheNode Then
				TALLYSEGMENTS(DirectCast(disk, CacheModule.CacheNode), itemsFilter)
			End If
		Next


		' True when any physical disk exceeds 800 MiB (838,860,800 bytes). Only then are physical
		' disks, and items with one particular name, dropped when they are under 12 MiB
		' (12,582,912 bytes).
		Dim isThereALargeDisk As Boolean = False

		For Each l As ListViewItem In ALIST.Items
			Dim item As AppInfo.Disk = DirectCast(l.Tag, AppInfo.Disk)
			If item.DeviceKind = AppInfo.NodeKind3.PhysicalDisk AndAlso item.GetSize() > 800L * 1024 * 1024 Then
				isThereALargeDisk = True
			End If
		Next


		' index advances only when an item is kept, because RemoveAt shifts the next item into the
		' same slot.
		Dim index As Integer = 0
		Do While index < ALIST.Items.Count
			Dim item As AppInfo.Disk = DirectCast(ALIST.Items(index).Tag, AppInfo.Disk)
			If isThereALargeDisk AndAlso item.DeviceKind = AppInfo.NodeKind3.PhysicalDisk AndAlso item.GetSize() < 12L * 1024 * 1024 Then
				ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, StringTable.GetString(-1732808136), True)
				ALIST.Items.RemoveAt(index)
			ElseIf isThereALargeDisk AndAlso item.GetName() = StringTable.GetString(-1732808172) AndAlso item.GetSize() < 12L * 1024 * 1024 Then
				ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, StringTable.GetString(-1732808189), True)
				ALIST.Items.RemoveAt(index)
			Else
				' Removable or floppy items within 5% of 204,800, 409,600, 716,800 or 1,024,000
				' bytes are dropped. For example, 210,000 bytes gives 210000 / 204800 - 1 ≈ 0.025,
				' which is under 0.05.
				If item.DeviceKind = AppInfo.NodeKind3.RemovableDisk Or item.DeviceKind = AppInfo.NodeKind3.Floppy Then
					Dim deviationFrom200K As Double = Math.Abs(item.GetSize() / 204800 - 1)
					If deviationFrom200K < 0.05 Then
						ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, StringTable.GetString(-1732808106), True)
						ALIST.Items.RemoveAt(index)
						Continue Do
					End If
				End If

				If item.DeviceKind = AppInfo.NodeKind3.RemovableDisk Or item.DeviceKind = AppInfo.NodeKind3.Floppy Then
					Dim deviationFrom400K As Double = Math.Abs(item.GetSize() / 409600 - 1)
					If deviationFrom400K < 0.05 Then
						ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, StringTable.GetString(-1732808106), True)
						ALIST.Items.RemoveAt(index)
						Continue Do
					End If
				End If

				If item.DeviceKind = AppInfo.NodeKind3.RemovableDisk Or item.DeviceKind = AppInfo.NodeKind3.Floppy Then
					Dim deviationFrom700K As Double = Math.Abs(item.GetSize() / 716800 - 1)
					If deviationFrom700K < 0.05 Then
						ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, StringTable.GetString(-1732808106), True)
						ALIST.Items.RemoveAt(index)
						Continue Do
					End If
				End If

				If item.DeviceKind = AppInfo.NodeKind3.RemovableDisk Or item.DeviceKind = AppInfo.NodeKind3.Floppy Then
					Dim deviationFrom1000K As Double = Math.Abs(item.GetSize() / 1024000 - 1)
					If deviationFrom1000K < 0.05 Then
						ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, StringTable.GetString(-1732808106), True)
						ALIST.Items.RemoveAt(index)
						Continue Do
					End If
				End If

				' The key is always present because the first pass gave every listed item one. The
				' +1 keeps a zero-size item from dividing by zero. An item of 1,000,000 bytes with
				' 960,000 bytes covered gives about 0.96 and is dropped.
				Dim counter As IntervalSet = itemsFilter(item.ToConfigText())
				Dim coveredFraction As Double = counter.CountValues() / (item.GetSize() + 1L)

				If coveredFraction > 0.95 Then
					ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, String.Format(StringTable.GetString(-1732808013), coveredFraction), True)
					ALIST.Items.RemoveAt(index)
				ElseIf TypeOf item Is CacheModule.CacheNode AndAlso CONTAININTOLIST(DirectCast(item, CacheModule.CacheNode)) Then
					ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, StringTable.GetString(-1732808057), True)
					ALIST.Items.RemoveAt(index)
				Else
					' Sized file entries that are not drive-letter volumes are wrapped in a
					' segment from offset 0 over their Capacity and checked against the
					' drive-letter volumes in the same way.
					If TypeOf item Is AppInfo.SizedFileEntry AndAlso Not TypeOf item Is AppInfo.CharNode Then
						Dim segment As New CacheModule.OffsetSegment(0L, item.Capacity, item, String.Empty)
						If CONTAININTOLIST(segment) Then
							ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, StringTable.GetString(-1732807960), True)
							ALIST.Items.RemoveAt(index)
							Continue Do
						End If
					End If

					index += 1
				End If
			End If
		Loop

		' Keeps the first item in view order for each config text and drops the later ones.
		Dim FILES As New AppState.ByteSet(Of String)
		index = 0
		Do While index < ALIST.Items.Count
			Dim item As AppInfo.Disk = DirectCast(ALIST.Items(index).Tag, AppInfo.Disk)
			If FILES.Contains(item.ToConfigText()) Then
				ListViewHelper.MarkRemoved(ALIST.Items(index), ALIST, StringTable.GetString(-1732807992), True)
				ALIST.Items.RemoveAt(index)
			Else
				FILES.Add(item.ToConfigText())
				index += 1
			End If
		Loop
	End Sub

	''' <summary>
	''' Entry point for a scan. ScanState.Items must hold the single item and the pending items
	''' before ADDVIRTUALITEMS runs, since every stage reads it; those items are added to the view
	''' only afterwards. BeginUpdate and EndUpdate bracket all the additions and removals.
	''' </summary>
	Friend Sub ScanAndPopulate(ByVal ALIST As ListView, ByVal singleItem As AppInfo.Disk)
		Dim interrupted As Boolean
		Dim startTime As Date = Now

		ALIST.BeginUpdate()

		_allItems.Clear()
		_allItems_.Clear()

		ScanState.Prepare(ALIST)


		If singleItem Is Nothing Then
			LOADALLFILESLIST(ALIST)

			ScanState.SetScanned(True)
		Else
			ScanState.Items.Add(singleItem)
		End If

		ScanState.Items.AddRange(ScanState.PendingItems)

		interrupted = False
		ADDVIRTUALITEMS(ALIST, singleItem Is Nothing, interrupted)
		ActionScope.Start(StringTable.GetString(-1732807891), False, False, Nothing)
		Dim scanItem As AppInfo.Disk
		For Each scanItem In ScanState.Items
			ALIST.Items.Add(AppInfo.GetListViewItem(scanItem, ALIST))
		Next

		ListViewHelper.ShowStatus(StringTable.GetString(-1732807924))

		ListViewHelper.ResizeColumns(ALIST)
		' The removed count reported below is this count minus the count left after
		' REMOVEDUPLICATES.
		Dim countBefore As Integer = ALIST.Items.Count

		REMOVEDUPLICATES(ALIST)

		ALIST.EndUpdate()

		ListViewHelper.ShowStatus(StringTable.GetString(-1732807819), CObj((countBefore - ALIST.Items.Count)), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
		Nothing)

		' Combines cancellation seen in the generator stages with the state after pruning; both
		' closing messages report the seconds elapsed since startTime.
		interrupted = interrupted Or ActionScope.IsCancelled()

		If interrupted Then
			ListViewHelper.ShowStatus(StringTable.GetString(-1732807856), (Now.Subtract(startTime)).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
			Nothing)
		Else
			ListViewHelper.ShowStatus(StringTable.GetString(-1732807769), (Now.Subtract(startTime)).TotalSeconds, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing,
			Nothing)
		End If

		ActionScope.Finish()
	End Sub

	Friend Sub ReservedHook()

	End Sub
End Module
