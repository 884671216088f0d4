' Declares a disposable byte store that is read and written by integer index, with length, flush
' and clone.
Imports System.Runtime.InteropServices

Friend Interface IByteStream
    Inherits IDisposable

    Function Length() As Integer

    Sub TryRead(index As Integer, <Out()> ByRef value As Byte)
    Sub Update(index As Integer, ByRef value As Byte)
    Sub Flush()
    Function Clone() As IByteStream
End Interface
