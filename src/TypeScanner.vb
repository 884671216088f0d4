' Plain stand-in for the start page's generator of volumes that span several of the listed disks.
' The on-disk format it would read is in no file of this program and cannot be told from its
' callers, so it lists no volume.
Friend Module TypeScanner
	''' <summary>The spanned volumes found on disks: always none (see the top of this file).</summary>
	Friend Function GenerateListOfFCDs(ByVal disks As List(Of AppInfo.Disk), ByVal progress As SizeFilters.ProgressCallback) As List(Of AppInfo.Disk)
		Return New List(Of AppInfo.Disk)
	End Function
End Module
