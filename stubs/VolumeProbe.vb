' Stand-in for the licence check that told which edition is installed and so which file systems it
' may recover. No licence can be had on this machine: the answer is always the lowest edition, and
' no key, setting or file changes it.
Friend Module VolumeProbe

	Friend Function GetMaxKind() As DiskKind
		Return DiskKind.None
	End Function

	''' <summary>The name of the edition that covers kind.</summary>
	Friend Function GetKindName(ByVal kind As DiskKind) As String
		Return kind.ToString()
	End Function

End Module
