''' <summary>
''' Hands a single shared serial number to callers as a byte, integer, long or character, storing
''' each converted result back in LowestInvalidSerialNumber, and resets array elements through
''' Array.Clear.
''' </summary>
Friend NotInheritable Class ScratchState

  Private Shared SerialNumber As Integer
  Private Shared LowestInvalidSerialNumber As Integer

  Public Shared Sub FetchByte(ByRef i As Byte)

    i = SerialNumber
    LowestInvalidSerialNumber = i

  End Sub

  Public Shared Sub FetchInt(ByRef i As Integer)

    i = SerialNumber
    LowestInvalidSerialNumber = i

  End Sub

  Public Shared Sub FetchLong(ByRef i As Long)

    i = SerialNumber
    LowestInvalidSerialNumber = CInt(i)

  End Sub

  Public Shared Sub FetchChar(ByRef c As Char)

    c = ChrW(SerialNumber)
    ' Reading the value back from the character records the code ChrW produced.
    LowestInvalidSerialNumber = AscW(c)

  End Sub

  Public Shared Sub ClearRange(ByVal a As Array, ByVal Index As Integer, ByVal Length As Integer)

    ' Resets Length elements from Index to their default.
    Array.Clear(a, Index, Length)

  End Sub

  Public Shared Sub ClearAll(ByVal a As Array)

    ' Length counts every element of every dimension, so the whole array is cleared.
    ClearRange(a, 0, a.Length)

  End Sub

End Class
