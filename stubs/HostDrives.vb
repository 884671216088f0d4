' Stand-in for the Windows device calls behind the start page: CreateFile on "\\.\X:" and
' "\\.\PhysicalDriveN", and IOCTL_VOLUME_GET_VOLUME_DISK_EXTENTS. The drives are image files in
' the folder named by the environment variable DRIVE_IMAGES; with it unset the machine has none.
' In the folder, a file named by one letter (X.img) is volume X:, a text file X.extent holding
' "disk startByte lengthBytes" makes volume X: that window of physical disk "disk", and every
' other file, in name order, is physical disk 0, 1, 2...
Friend Module HostDrives
	Friend Const FolderVariable As String = "DRIVE_IMAGES"
	Private Const VolumePrefix As String = "\\.\"
	Private Const DiskPrefix As String = "\\.\PhysicalDrive"

	Private Function Folder() As String
		Dim path As String = Environment.GetEnvironmentVariable(FolderVariable)
		If String.IsNullOrEmpty(path) OrElse Not IO.Directory.Exists(path) Then Return Nothing
		Return path
	End Function

	Private Function DiskFiles() As List(Of String)
		Dim result As New List(Of String)
		If Folder() Is Nothing Then Return result
		For Each file As String In IO.Directory.GetFiles(Folder())
			If IO.Path.GetFileNameWithoutExtension(file).Length > 1 Then result.Add(file)
		Next
		result.Sort(StringComparer.Ordinal)
		Return result
	End Function

	''' <summary>The device path of physical disk N, as CreateFile takes it.</summary>
	Friend Function PhysicalDrivePath(ByVal number As Integer) As String
		Return DiskPrefix & number.ToString()
	End Function

	Friend Function VolumePath(ByVal letter As String) As String
		Return VolumePrefix & letter & ":"
	End Function

	''' <summary>Opens a device for reading; throws FileNotFoundException where there is none.</summary>
	Friend Function OpenDevice(ByVal path As String) As IO.Stream
		If path.StartsWith(DiskPrefix, StringComparison.OrdinalIgnoreCase) Then
			Dim number As Integer
			Dim files As List(Of String) = DiskFiles()
			If Integer.TryParse(path.Substring(DiskPrefix.Length), number) AndAlso number >= 0 AndAlso number < files.Count Then
				Return New IO.FileStream(files(number), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
			End If
		ElseIf path.StartsWith(VolumePrefix) AndAlso path.Length = VolumePrefix.Length + 2 AndAlso path.EndsWith(":") AndAlso Folder() IsNot Nothing Then
			Dim letter As String = path.Substring(VolumePrefix.Length, 1)
			Dim diskNumber As Integer, start, length As Long
			If GetVolumeExtent(letter, diskNumber, start, length) Then
				Return New WindowStream(OpenDevice(PhysicalDrivePath(diskNumber)), start, length)
			End If
			For Each file As String In IO.Directory.GetFiles(Folder(), letter & ".*")
				If Not file.EndsWith(".extent", StringComparison.OrdinalIgnoreCase) Then
					Return New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
				End If
			Next
		End If
		Throw New IO.FileNotFoundException(path)
	End Function

	''' <summary>Where volume X: lies on a physical disk (bytes); False when it lies on none.</summary>
	Friend Function GetVolumeExtent(ByVal letter As String, ByRef diskNumber As Integer, ByRef startByte As Long, ByRef lengthBytes As Long) As Boolean
		If Folder() Is Nothing Then Return False
		Dim file As String = IO.Path.Combine(Folder(), letter & ".extent")
		If Not IO.File.Exists(file) Then Return False
		Dim parts() As String = IO.File.ReadAllText(file).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
		Return parts.Length = 3 AndAlso Integer.TryParse(parts(0), diskNumber) AndAlso Long.TryParse(parts(1), startByte) AndAlso Long.TryParse(parts(2), lengthBytes)
	End Function

	''' <summary>A read-only window of another stream, as a volume handle reads its partition.</summary>
	Private NotInheritable Class WindowStream
		Inherits IO.Stream
		Private ReadOnly _inner As IO.Stream
		Private ReadOnly _start, _length As Long
		Private _position As Long

		Public Sub New(ByVal inner As IO.Stream, ByVal start As Long, ByVal length As Long)
			_inner = inner
			_start = start
			_length = Math.Max(0L, Math.Min(length, inner.Length - start))
		End Sub

		Public Overrides ReadOnly Property CanRead As Boolean
			Get
				Return True
			End Get
		End Property
		Public Overrides ReadOnly Property CanSeek As Boolean
			Get
				Return True
			End Get
		End Property
		Public Overrides ReadOnly Property CanWrite As Boolean
			Get
				Return False
			End Get
		End Property
		Public Overrides ReadOnly Property Length As Long
			Get
				Return _length
			End Get
		End Property
		Public Overrides Property Position As Long
			Get
				Return _position
			End Get
			Set(ByVal value As Long)
				_position = value
			End Set
		End Property

		Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
			Dim n As Integer = CInt(Math.Max(0L, Math.Min(count, _length - _position)))
			If n = 0 Then Return 0
			_inner.Position = _start + _position
			n = _inner.Read(buffer, offset, n)
			_position += n
			Return n
		End Function

		Public Overrides Function Seek(ByVal offset As Long, ByVal origin As IO.SeekOrigin) As Long
			Select Case origin
				Case IO.SeekOrigin.Current
					offset += _position
				Case IO.SeekOrigin.End
					offset += _length
			End Select
			_position = offset
			Return _position
		End Function

		Public Overrides Sub Flush()
		End Sub
		Public Overrides Sub SetLength(ByVal value As Long)
			Throw New NotSupportedException()
		End Sub
		Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
			Throw New NotSupportedException()
		End Sub
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing Then _inner.Dispose()
			MyBase.Dispose(disposing)
		End Sub
	End Class
End Module
