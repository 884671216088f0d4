Partial Friend Module AppInfo
	''' <summary>
	''' A drive letter: volume X: of the machine, read through its device. The constructor throws
	''' where the machine has no such volume or its first sector cannot be read.
	''' </summary>
	Friend NotInheritable Class CharNode
		Inherits SizedFileEntry

		Private _loader As SectorBuffer
		Private _diskNumber As Integer = -1
		Private _startByte, _lengthBytes As Long

		Private Sub New()
		End Sub

		Public Sub New(ByVal letter As String)
			SetPath(HostDrives.VolumePath(letter))
			Caption = letter & ":"
			Open()
			If Not TryReadBlock(0, _loader) Then
				_stream.Dispose()
				Throw New IO.IOException(GetPath())
			End If
			If Not HostDrives.GetVolumeExtent(letter, _diskNumber, _startByte, _lengthBytes) Then _diskNumber = -1
		End Sub

		''' <summary>
		''' The volume's boot sector, read when the letter was opened.
		''' </summary>
		Friend Function LoaderData() As SectorBuffer
			Return _loader
		End Function

		''' <summary>
		''' A letter that lies on a physical disk is that window of the disk, so a partition found
		''' on the disk compares equal to it.
		''' </summary>
		Friend Overrides Sub CollectDevices(ByVal segments As List(Of CacheModule.OffsetSegment))
			Dim disk As Disk = If(_diskNumber >= 0, ScanState.PhysicalDisk(_diskNumber), Nothing)
			If disk Is Nothing Then
				MyBase.CollectDevices(segments)
			Else
				segments.Add(New CacheModule.OffsetSegment(_startByte \ 512, _lengthBytes \ 512, disk, String.Empty))
			End If
		End Sub
	End Class
End Module
