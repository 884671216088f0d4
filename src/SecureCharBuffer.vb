''' <summary>
''' Keeps a byte sequence inside a SecureString, one char per byte, storing byte b as char code b +
''' 1 and subtracting one on the way out, masked to a byte. TryRead checks the index, copies the
''' whole string into unmanaged memory and reads the UTF-16 unit at index * 2. In Finally it hands
''' the char to ScratchState.FetchChar and zeroes and frees that memory. Update overwrites an
''' existing index, appends at the end, or first pads the gap with chars for byte 0: writing index 3
''' into an empty buffer appends three padding chars and then the value. Clone returns a new empty
''' buffer, and Flush empties the store.
''' </summary>
Friend NotInheritable Class SecureCharBuffer
    Implements IByteStream

    Private store As New Security.SecureString

    Public Function Length() As Integer Implements IByteStream.Length
        Return store.Length
    End Function

    Public Function Clone() As IByteStream Implements IByteStream.Clone
        Return New SecureCharBuffer
    End Function

    Public Sub TryRead(ByVal index As Integer, ByRef value As Byte) Implements IByteStream.TryRead
        If index < 0 OrElse index >= Length() Then
            Throw New ArgumentOutOfRangeException()
        End If

        Dim buffer As IntPtr = IntPtr.Zero
        Dim tempChar As Char = ChrW(0)

        Try
            buffer = Runtime.InteropServices.Marshal.SecureStringToGlobalAllocUnicode(store)
            tempChar = ChrW(Runtime.InteropServices.Marshal.ReadInt16(buffer, index * 2))
            value = FromChar(tempChar, index)
        Finally
            ScratchState.FetchChar(tempChar)
            If buffer <> IntPtr.Zero Then
                Runtime.InteropServices.Marshal.ZeroFreeGlobalAllocUnicode(buffer)
            End If
        End Try
    End Sub

    Public Sub Update(ByVal index As Integer, ByRef value As Byte) Implements IByteStream.Update
        Dim l As Integer = store.Length

        Do
            If l > index Then
                store.SetAt(index, ToChar(value, index))
                Return
            End If
            If l = index Then
                store.AppendChar(ToChar(value, l))
                Return
            End If
            store.AppendChar(ToChar(0, l))
            l += 1
        Loop
    End Sub

    Private Shared Function ToChar(ByVal b As Byte, ByVal p As Integer) As Char
        Return ChrW(b + 1)
    End Function

    Private Shared Function FromChar(ByVal c As Char, ByVal p As Integer) As Byte
        Return CByte((AscW(c) - 1) And &HFF)
    End Function

    Public Sub Flush() Implements IByteStream.Flush
        store.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        store.Dispose()
        store = Nothing
    End Sub

End Class
