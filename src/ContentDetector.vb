''' <summary>Picks the preview for a found file from its extension, and formats the hex view.</summary>
Friend Module ContentDetector

	Friend Enum ContentKind
		Unknown
		Image
		Text
		RichText
		Document
	End Enum

	Private ReadOnly _images As String() = {"bmp", "gif", "jpg", "jpeg", "jpe", "png", "tif", "tiff", "ico", "emf", "wmf"}
	Private ReadOnly _texts As String() = {"txt", "text", "log", "ini", "inf", "csv", "xml", "htm", "html", "css", "js", "json", "bat", "cmd", "sh", "c", "h", "cpp", "cs", "vb", "py", "pl", "md", "cfg", "conf", "nfo"}

	''' <summary>ext may come with or without its leading dot.</summary>
	Friend Function Detect(ByVal ext As String) As ContentKind
		If ext Is Nothing Then Return ContentKind.Unknown
		ext = ext.TrimStart("."c).ToLowerInvariant()
		If Array.IndexOf(_images, ext) >= 0 Then Return ContentKind.Image
		If Array.IndexOf(_texts, ext) >= 0 Then Return ContentKind.Text
		If ext = "rtf" Then Return ContentKind.RichText
		If ext = "doc" OrElse ext = "dot" Then Return ContentKind.Document
		Return ContentKind.Unknown
	End Function

	''' <summary>
	''' One line per 16 bytes of the whole stream: offset, the bytes in hex, and the bytes 0x20 to
	''' 0x7E as characters (others as ".").
	''' </summary>
	Friend Function ToHex(ByVal data As IO.MemoryStream) As String
		Dim bytes As Byte() = data.ToArray()
		Dim out As New System.Text.StringBuilder(bytes.Length * 5)
		For offset As Integer = 0 To bytes.Length - 1 Step 16
			out.Append(offset.ToString("X8")).Append("  ")
			For x As Integer = 0 To 15
				If offset + x < bytes.Length Then
					out.Append(bytes(offset + x).ToString("X2")).Append(" "c)
				Else
					out.Append("   ")
				End If
				If x = 7 Then out.Append(" "c)
			Next
			out.Append(" "c)
			For x As Integer = 0 To Math.Min(15, bytes.Length - offset - 1)
				Dim b As Byte = bytes(offset + x)
				If b >= &H20 AndAlso b < &H7F Then out.Append(ChrW(b)) Else out.Append("."c)
			Next
			out.Append(vbCrLf)
		Next
		Return out.ToString()
	End Function

End Module
