''' <summary>
''' The sources of the start page: Items are the disks the generators search (the machine's
''' physical disks on a full scan, or the one given item, then the opened images); PendingItems
''' are the images the user opened, kept across scans.
''' </summary>
Friend Module ScanState
	Friend Items As New List(Of AppInfo.Disk)
	Friend PendingItems As New List(Of AppInfo.Disk)

	' Physical disks opened during this scan, by number, so a drive letter and the disk list
	' share one object for each disk.
	Private _disks As New Dictionary(Of Integer, AppInfo.Disk)

	' Device numbers tried when listing the machine's physical disks.
	Private Const MaxDisks As Integer = 64

	Friend Sub Prepare(ByVal view As ListView)
		view.Items.Clear()
		Items.Clear()
		_disks.Clear()
	End Sub

	''' <summary>
	''' Marks the machine's drives as scanned: its physical disks join the sources.
	''' </summary>
	Friend Sub SetScanned(ByVal scanned As Boolean)
		If Not scanned Then Return
		For number As Integer = 0 To MaxDisks - 1
			Dim disk As AppInfo.Disk = PhysicalDisk(number)
			If disk IsNot Nothing Then Items.Add(disk)
		Next
	End Sub

	''' <summary>
	''' Physical disk N of the machine, or Nothing where there is none.
	''' </summary>
	Friend Function PhysicalDisk(ByVal number As Integer) As AppInfo.Disk
		Dim disk As AppInfo.Disk = Nothing
		If _disks.TryGetValue(number, disk) Then Return disk
		Try
			disk = New PhysicalDrive(HostDrives.PhysicalDrivePath(number))
		Catch ex As IO.IOException
			disk = Nothing
		End Try
		_disks(number) = disk
		Return disk
	End Function

	''' <summary>
	''' A physical disk of the machine, opened through its device path.
	''' </summary>
	Friend NotInheritable Class PhysicalDrive
		Inherits AppInfo.SizedFileEntry

		Private Sub New()
		End Sub

		Friend Sub New(ByVal path As String)
			SetPath(path)
			Caption = path
			DeviceKind = AppInfo.NodeKind3.PhysicalDisk
			Open()
		End Sub
	End Class
End Module
