' Plain stand-in for the last generator of the start page, which searches the disks, their
' partitions and the md RAID and LVM volumes assembled from them for pool volumes. The pool format
' behind CacheModule.CompositeStore/LayoutStore, which this generator alone would read, is in no
' file of this program and cannot be told from its callers, so it lists no volume.
Friend Module ExtraScanner
	''' <summary>The pool volumes found: always none (see the top of this file).</summary>
	Friend Function GenerateListOfExtras(ByVal disks As List(Of AppInfo.Disk), ByVal partitions As List(Of AppInfo.Disk), ByVal raidVolumes As List(Of AppInfo.Disk), ByVal logicalVolumes As List(Of AppInfo.Disk), ByVal progress As SizeFilters.ProgressCallback) As List(Of AppInfo.Disk)
		Return New List(Of AppInfo.Disk)
	End Function
End Module
