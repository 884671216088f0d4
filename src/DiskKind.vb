''' <summary>What an edition can recover, in rising order: nothing, Windows file systems, also Unix ones.</summary>
Friend Enum DiskKind
	None = 0
	Windows = 1
	Unix = 2
End Enum
