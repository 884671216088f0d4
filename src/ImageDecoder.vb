''' <summary>Decodes a found picture with System.Drawing.</summary>
Friend Module ImageDecoder

	''' <summary>The bitmap holds its own copy of the pixels; Nothing when the bytes are no picture.</summary>
	Friend Function Decode(ByVal data As IO.MemoryStream) As Bitmap
		Try
			data.Seek(0, IO.SeekOrigin.Begin)
			Using picture As Image = Image.FromStream(data)
				Return New Bitmap(picture)
			End Using
		Catch ex As ArgumentException
			Return Nothing
		Catch ex As OutOfMemoryException
			Return Nothing
		End Try
	End Function

End Module
