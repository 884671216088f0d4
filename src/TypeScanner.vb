''' <summary>
''' Generator of the start page for volumes that span several of the listed disks.
''' </summary>
Friend Module TypeScanner
	''' <summary>
	''' Lists no volume yet: the on-disk format this generator read is not known from the sources
	''' at hand (see the README).
	''' </summary>
	Friend Function GenerateListOfFCDs(ByVal disks As List(Of AppInfo.Disk), ByVal progress As SizeFilters.ProgressCallback) As List(Of AppInfo.Disk)
		Return New List(Of AppInfo.Disk)
	End Function
End Module
