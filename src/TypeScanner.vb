''' <summary>
''' Generator of the start page for volumes that span several of the listed disks.
''' </summary>
Friend Module TypeScanner
	''' <summary>
	''' Lists no volume yet: the on-disk format this generator read is not known from the sources
	''' at hand (see the README). It still reports each disk it passes and honours a cancel.
	''' </summary>
	Friend Function GenerateListOfFCDs(ByVal disks As List(Of AppInfo.Disk), ByVal progress As SizeFilters.ProgressCallback) As List(Of AppInfo.Disk)
		Dim result As New List(Of AppInfo.Disk)
		For Each disk As AppInfo.Disk In disks
			If progress IsNot Nothing Then progress(String.Empty, disk.ToSummary())
			AppState.PumpEvents()
			If ActionScope.IsCancelled() Then Exit For
		Next
		Return result
	End Function
End Module
