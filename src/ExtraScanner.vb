''' <summary>
''' Last generator of the start page: searches the disks, their partitions, and the md RAID and LVM
''' volumes assembled from them.
''' </summary>
Friend Module ExtraScanner
	''' <summary>
	''' Lists no volume yet: the pool format behind CacheModule.CompositeStore/LayoutStore, which
	''' this generator alone would build, is not known from the sources at hand (see the README).
	''' </summary>
	Friend Function GenerateListOfExtras(ByVal disks As List(Of AppInfo.Disk), ByVal partitions As List(Of AppInfo.Disk), ByVal raidVolumes As List(Of AppInfo.Disk), ByVal logicalVolumes As List(Of AppInfo.Disk), ByVal progress As SizeFilters.ProgressCallback) As List(Of AppInfo.Disk)
		Return New List(Of AppInfo.Disk)
	End Function
End Module
