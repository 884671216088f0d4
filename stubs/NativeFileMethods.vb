' Stand-in for the Windows kernel32 file calls (CreateDirectoryW, GetFileAttributesW) that
' DirectoryHelpers makes; served over System.IO. A "\\?\" prefix is dropped.
Friend Module NativeFileMethods

    Private Function LocalPath(ByVal path As String) As String
        If path.StartsWith("\\?\") Then path = path.Substring(4)
        Return path.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' True once the directory exists. Unlike the Windows call, a failure throws (there is no
    ''' last Win32 error to set); the caller's Try then moves on to the next name.
    ''' </summary>
    Friend Function CreateDirectory(ByVal path As String, ByVal securityAttributes As IntPtr) As Boolean
        System.IO.Directory.CreateDirectory(LocalPath(path))
        Return True
    End Function

    ''' <summary>The attribute bits, or all bits set (INVALID_FILE_ATTRIBUTES) when nothing is there.</summary>
    Friend Function GetFileAttributes(ByVal path As String) As UInteger
        Dim local As String = LocalPath(path)
        If Not System.IO.File.Exists(local) AndAlso Not System.IO.Directory.Exists(local) Then Return UInteger.MaxValue
        Return CUInt(System.IO.File.GetAttributes(local))
    End Function

End Module
