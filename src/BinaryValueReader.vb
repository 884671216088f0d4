' Reads little-endian numbers, decimals, chars and length-prefixed strings from a ByteStream, the
' in-memory stream defined at the end with two extra reads, and decodes text with a given encoding
' that defaults to UTF-8. Fixed-size values go through FillBuffer, which puts exactly the
' requested bytes into readBuffer or throws at end of stream; the value is then built low byte
' first. Char and string reads share one stateful decoder and the lazily allocated arrays
' charBytes, charBuffer and singleChar, so a partial multi-byte sequence left by one call is
' completed by the next. When the stream's type is exactly ByteStream, Int32 and char-array reads
' take shortcuts through its ReadInt32, SkipBytes and GetBuffer.
Imports System.Runtime.InteropServices

Friend NotInheritable Class BinaryValueReader
    Implements IDisposable

    Private stream As ByteStream
    ''' <summary>
    ''' Scratch space for fixed-size reads. The constructor makes it at least 16 bytes, so the
    ''' 16-byte ReadDecimal fits.
    ''' </summary>
    Private readBuffer() As Byte
    Private charDecoder As Text.Decoder
    ''' <summary>
    ''' Raw bytes of one decoding chunk of 128 bytes, allocated on the first char or string read.
    ''' </summary>
    Private charBytes() As Byte
    Private singleChar() As Char
    Private charBuffer() As Char
    ''' <summary>
    ''' Sized for the most chars the encoding reports for 128 bytes, which is the largest chunk
    ''' ReadString decodes at once.
    ''' </summary>
    Private maxCharsSize As Integer
    ''' <summary>
    ''' True for UnicodeEncoding or a type derived from it. Char reads then take two bytes per char
    ''' instead of one.
    ''' </summary>
    Private twoBytesPerChar As Boolean
    ''' <summary>
    ''' Set only when the runtime type is exactly ByteStream, so a class derived from it always
    ''' takes the general Read path.
    ''' </summary>
    Private isPlainStream As Boolean

    Public Sub New(ByVal input As ByteStream)
        MyClass.New(input, New Text.UTF8Encoding)
    End Sub

    Public Sub New(ByVal input As ByteStream, ByVal encoding As Text.Encoding)
        If input Is Nothing Then Throw New ArgumentNullException(StringTable.GetString(-1732819414))
        If encoding Is Nothing Then Throw New ArgumentNullException(StringTable.GetString(-1732819426))
        If Not input.CanRead Then Throw New ArgumentException(StringTable.GetString(-1732819439))

        stream = input
        charDecoder = encoding.GetDecoder()
        maxCharsSize = encoding.GetMaxCharCount(128)
        Dim maxBytesPerChar As Integer = encoding.GetMaxByteCount(1) ' max bytes per one char

        If maxBytesPerChar < 16 Then ' we can read at least one char always
            maxBytesPerChar = 16
        End If
        ' The 16-byte floor also covers FillBuffer(16) in ReadDecimal and the 8-byte reads,
        ' whatever the encoding reports.
        readBuffer = New Byte(maxBytesPerChar - 1) {}
        charBuffer = Nothing
        charBytes = Nothing
        twoBytesPerChar = TypeOf encoding Is Text.UnicodeEncoding
        isPlainStream = (stream.GetType() Is GetType(ByteStream))
    End Sub

    Public Function BaseStream() As ByteStream
        Return stream
    End Function

    Public Sub Close() ' Closes the underlying stream, releasing any system resources associated with the reader.
        Dispose(True)
    End Sub

    ' Closes the underlying stream and releases any system resources associated with the
    ' reader. Further read operations will throw an exception.
    Private Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Dim copy As ByteStream = stream
            stream = Nothing ' Set the stream to Nothing to prevent reentrancy.
            If Not copy Is Nothing Then copy.Close()
        End If
        stream = Nothing
        readBuffer = Nothing
        charDecoder = Nothing
        charBytes = Nothing
        singleChar = Nothing
        charBuffer = Nothing
    End Sub

    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Public Function PeekChar() As Integer
        If stream Is Nothing Then Throw New Exception(StringTable.GetString(-1732819346))
        ' Peeking has to rewind, so without seeking it reports -1, the same value used for end of
        ' stream.
        If Not stream.CanSeek Then
            Return -1
        End If
        Dim s As Long = stream.Position
        Dim value As Integer = ReadCharCode()
        stream.Position = s ' restore the stream back to where we were
        Return value
    End Function

    Public Function ReadCharCode() As Integer
        If stream Is Nothing Then Throw New Exception(StringTable.GetString(-1732819346))
        Return InternalReadOneChar()
    End Function

    Public Function ReadBoolean() As Boolean
        FillBuffer(1)
        Return (readBuffer(0) <> 0)
    End Function

    Public Function ReadByte() As Byte
        If stream Is Nothing Then Throw New Exception(StringTable.GetString(-1732819346))
        ' Reads straight from the stream without using readBuffer; a -1 from ReadByte marks end of
        ' stream.
        Dim v As Integer = stream.ReadByte()
        If v = -1 Then Throw New Exception(StringTable.GetString(-1732819364))
        Return CByte(v)
    End Function

    Public Function ReadSByte() As SByte
        FillBuffer(1)
        ' Values above 127 are moved into the negative range: byte 200 becomes 200 - 256 = -56,
        ' and byte 127 stays 127.
        Dim rslt As SByte = CSByte(If(readBuffer(0) > 127, readBuffer(0) - 256, CInt(readBuffer(0))))
        Return rslt
    End Function

    Public Function ReadChar() As Char
        Dim value As Integer = ReadCharCode()
        If value = -1 Then Throw New Exception(StringTable.GetString(-1732819364))
        Return ChrW(value)
    End Function

    Public Function ReadInt16() As Short
        FillBuffer(2)
        ' Shifting the 16-bit value up by 16 and arithmetically back down copies bit 15 into the
        ' upper bits. For example, bytes 00 80 give &H8000, then &H80000000, then &HFFFF8000,
        ' which is -32768 and fits CShort.
        Return CShort(((readBuffer(0) Or CInt(readBuffer(1)) << 8) << 16) >> 16)
    End Function

    Public Function ReadUInt16() As UShort
        FillBuffer(2)
        Return CUShort(readBuffer(0) Or CInt(readBuffer(1)) << 8)
    End Function

    Public Function ReadInt32() As Integer
        ' The shortcut returns ByteStream.ReadInt32. That method decodes with BitConverter in host
        ' byte order and reports a short read with EndOfStreamException rather than FillBuffer's
        ' exception.
        If isPlainStream Then
            Return stream.ReadInt32()
        End If
        FillBuffer(4)
        ' Integer shifts wrap rather than overflow, so a top byte of &H80 sets the sign bit: bytes
        ' 01 00 00 80 give &H80000001, which is -2147483647.
        Return readBuffer(0) Or CInt(readBuffer(1)) << 8 Or CInt(readBuffer(2)) << 16 Or CInt(readBuffer(3)) << 24
    End Function

    Public Function ReadUInt32() As UInteger
        FillBuffer(4)
        Return readBuffer(0) Or CUInt(readBuffer(1)) << 8 Or CUInt(readBuffer(2)) << 16 Or CUInt(readBuffer(3)) << 24
    End Function

    Public Function ReadInt64() As Long
        FillBuffer(8)
        Dim low As UInteger = readBuffer(0) Or CUInt(readBuffer(1)) << 8 Or CUInt(readBuffer(2)) << 16 Or CUInt(readBuffer(3)) << 24
        Dim high As UInteger = readBuffer(4) Or CUInt(readBuffer(5)) << 8 Or CUInt(readBuffer(6)) << 16 Or CUInt(readBuffer(7)) << 24
        ' low is unsigned, so widening it to Long adds no sign bits that would overwrite the high
        ' half.
        Return CLng(high) << 32 Or low
    End Function

    Public Function ReadUInt64() As ULong
        FillBuffer(8)
        Dim low As UInteger = readBuffer(0) Or CUInt(readBuffer(1)) << 8 Or CUInt(readBuffer(2)) << 16 Or CUInt(readBuffer(3)) << 24
        Dim high As UInteger = readBuffer(4) Or CUInt(readBuffer(5)) << 8 Or CUInt(readBuffer(6)) << 16 Or CUInt(readBuffer(7)) << 24
        Return CULng(high) << 32 Or low
    End Function

    Public Function ReadSingle() As Single
        FillBuffer(4)
        Dim tmpBuffer As UInteger = readBuffer(0) Or CUInt(readBuffer(1)) << 8 Or CUInt(readBuffer(2)) << 16 Or CUInt(readBuffer(3)) << 24
        ' FloatBits overlays a UInteger and a Single at the same offset. Writing the bits and
        ' reading FloatValue reinterprets them with no numeric conversion, so &H3F800000 reads
        ' back as 1.0.
        Dim tmp As New FloatBits
        tmp.UIntBits = tmpBuffer
        Return tmp.FloatValue
    End Function

    Public Function ReadDouble() As Double
        FillBuffer(8)
        Dim low As UInteger = readBuffer(0) Or CUInt(readBuffer(1)) << 8 Or CUInt(readBuffer(2)) << 16 Or CUInt(readBuffer(3)) << 24
        Dim high As UInteger = readBuffer(4) Or CUInt(readBuffer(5)) << 8 Or CUInt(readBuffer(6)) << 16 Or CUInt(readBuffer(7)) << 24
        Return BitConverter.Int64BitsToDouble(CLng(high) << 32 Or low)
    End Function

    Private Shared Function MakeDecimal(ByVal lo As Integer, ByVal mid As Integer, ByVal hi As Integer, ByVal flags As Integer) As Decimal
        ' Bit 31 of flags is the sign and bits 16-23 are the power-of-ten scale. For example, lo =
        ' 12345 with flags &H00020000 gives 123.45, and the same with bit 31 set gives -123.45.
        Dim isNegative As Boolean = (flags And Int32.MinValue) <> 0
        Dim scale As Byte = CByte((flags >> 16) And &HFF)
        Return New Decimal(lo, mid, hi, isNegative, scale)
    End Function

    Friend Shared Function DecimalFromBytes(ByVal buffer() As Byte) As Decimal
        ' Expects at least 16 bytes that hold four little-endian Int32 values in the order lo,
        ' mid, hi, flags.
        Dim lo As Integer = buffer(0) Or CInt(buffer(1)) << 8 Or CInt(buffer(2)) << 16 Or CInt(buffer(3)) << 24
        Dim mid As Integer = buffer(4) Or CInt(buffer(5)) << 8 Or CInt(buffer(6)) << 16 Or CInt(buffer(7)) << 24
        Dim hi As Integer = buffer(8) Or CInt(buffer(9)) << 8 Or CInt(buffer(10)) << 16 Or CInt(buffer(11)) << 24
        Dim flags As Integer = buffer(12) Or CInt(buffer(13)) << 8 Or CInt(buffer(14)) << 16 Or CInt(buffer(15)) << 24

        Return MakeDecimal(lo, mid, hi, flags)
    End Function

    Public Function ReadDecimal() As Decimal
        FillBuffer(16)
        Return DecimalFromBytes(readBuffer)
    End Function

    Public Function ReadString() As String
        Dim count As Integer = 0
        Dim byteLen As Integer
        If stream Is Nothing Then Throw New Exception(StringTable.GetString(-1732819346))

        ' Length of string is stored as a 7-bit encoded Int32
        byteLen = Read7BitEncodedInt()
        ' The prefix counts encoded bytes, not chars. A fifth prefix byte with bit 3 set lands in
        ' bit 31 and makes the length negative, which is rejected here.
        If byteLen < 0 Then Throw New IO.IOException(String.Format(Globalization.CultureInfo.CurrentCulture, StringTable.GetString(-1732819380), byteLen))

        If byteLen = 0 Then ' string with length 0, return empty string
            Return String.Empty
        End If
        If charBytes Is Nothing Then charBytes = New Byte(127) {}
        If charBuffer Is Nothing Then charBuffer = New Char(maxCharsSize - 1) {}

        ' The bytes are decoded in chunks of at most 128 bytes; when more than
        ' one chunk is needed, the decoded parts are collected in a StringBuilder.
        Dim sb As Text.StringBuilder = Nothing
        While count < byteLen
            Dim n As Integer = byteLen - count
            If n > 128 Then
                n = 128
            End If
            ' Read can return fewer bytes than asked for. count advances by what actually arrived,
            ' so the loop asks again for the rest.
            Dim bytesRead As Integer = stream.Read(charBytes, 0, n)
            If bytesRead = 0 Then Throw New Exception(StringTable.GetString(-1732819364))
            ' The decoder holds an incomplete multi-byte sequence cut at the chunk edge and
            ' completes it with the next chunk.
            Dim charsRead As Integer = charDecoder.GetChars(charBytes, 0, bytesRead, charBuffer, 0)

            ' When the first Read returns all 50 bytes of a 50-byte string, the string is built
            ' directly from charBuffer. A 300-byte string is read as 128, 128 and 44 bytes and
            ' assembled in sb.
            If count = 0 AndAlso bytesRead = byteLen Then
                Return New String(charBuffer, 0, charsRead)
            End If
            If sb Is Nothing Then sb = New Text.StringBuilder(byteLen)
            sb.Append(charBuffer, 0, charsRead)
            count += bytesRead
        End While

        Return sb.ToString()

    End Function

    Public Function Read(ByVal buffer() As Char, ByVal index As Integer, ByVal count As Integer) As Integer
        If buffer Is Nothing Then
            Throw New ArgumentNullException(StringTable.GetString(-1732819283), StringTable.GetString(-1732819296))
        End If

        If index < 0 Then
            Throw New ArgumentOutOfRangeException(StringTable.GetString(-1732819322), StringTable.GetString(-1732819203))
        End If
        If count < 0 Then
            Throw New ArgumentOutOfRangeException(StringTable.GetString(-1732819244), StringTable.GetString(-1732819203))
        End If
        If buffer.Length - index < count Then
            Throw New ArgumentException(StringTable.GetString(-1732819253))
        End If

        If stream Is Nothing Then
            Throw New Exception(StringTable.GetString(-1732819346))
        End If

        Return InternalReadChars(buffer, index, count)
    End Function

    ' Decodes data directly into the passed-in buffer.
    Private Function InternalReadChars(ByVal buffer() As Char, ByVal bufferIndex As Integer, ByVal count As Integer) As Integer
        Dim i As Integer = 0
        Dim numBytes As Integer = 0
        Dim charsRemaining As Integer = count

        If charBytes Is Nothing Then charBytes = New Byte(127) {}

        ' Each pass asks for charsRemaining bytes, doubled for two-byte encodings and capped at
        ' 128. For UTF-16 and count 100 it reads 128 bytes (64 chars) and then 72 bytes (36
        ' chars).
        While charsRemaining > 0
            numBytes = charsRemaining
            If twoBytesPerChar Then numBytes <<= 1
            If numBytes > 128 Then numBytes = 128

            If (isPlainStream) Then
                Dim plainStream As ByteStream = stream
                ' The position is taken before SkipBytes is called, and the chars are decoded straight
                ' from plainStream.GetBuffer() at that position, without a copy into charBytes.
                Dim pos As Integer = plainStream.Position

                ' SkipBytes clamps to the bytes left in the stream and moves Position past them. A
                ' result of 0 means end of stream, and the number of chars decoded so far is
                ' returned.
                numBytes = plainStream.SkipBytes(numBytes)
                If numBytes = 0 Then
                    Return (count - charsRemaining)
                End If
                i = charDecoder.GetChars(plainStream.GetBuffer(), pos, numBytes, buffer, bufferIndex)
            Else

                numBytes = stream.Read(charBytes, 0, numBytes)
                If numBytes = 0 Then
                    Return (count - charsRemaining)
                End If

                i = charDecoder.GetChars(charBytes, 0, numBytes, buffer, bufferIndex)
            End If

            ' A multi-byte encoding can give fewer chars than bytes, or none for an incomplete
            ' sequence, so the remaining count shrinks only by what was decoded.
            charsRemaining -= i
            bufferIndex += i
        End While

        Return count
    End Function

    Private Function InternalReadOneChar() As Integer
        Dim numCharsRead As Integer = 0
        Dim readLength As Integer = 0
        Dim charsRead As Integer = 0

        Dim pos As Long
        pos = 0

        ' pos is recorded only when CanSeek is true, and only then is it used to rewind after a
        ' decoding failure.
        If stream.CanSeek Then pos = stream.Position

        If charBytes Is Nothing Then charBytes = New Byte(127) {}
        If singleChar Is Nothing Then singleChar = New Char(0) {}

        ' Bytes go to the decoder one at a time (two for UTF-16) until it yields a char. For a
        ' three-byte UTF-8 sequence, the first two passes decode nothing while the decoder holds
        ' the bytes.
        While charsRead = 0
            ' Assume 1 byte can be 1 char unless the encoding uses two bytes per char.
            readLength = 1
            If twoBytesPerChar Then readLength = 2
            numCharsRead = stream.ReadByte()
            charBytes(0) = CByte(numCharsRead And &HFF)
            ' End of stream on the first byte returns -1; on the second byte of a pair, only the
            ' first byte is decoded.
            If numCharsRead = -1 Then readLength = 0
            If readLength = 2 Then
                numCharsRead = stream.ReadByte()
                charBytes(1) = CByte(numCharsRead And &HFF)
                If numCharsRead = -1 Then readLength = 1
            End If

            If readLength = 0 Then Return -1
            Try
                charsRead = charDecoder.GetChars(charBytes, 0, readLength, singleChar, 0)
            Catch
                ' If decoding fails, rewind the stream to where the char started.
                If stream.CanSeek Then stream.Seek(pos - stream.Position, IO.SeekOrigin.Current)
                Throw
            End Try
        End While

        If charsRead = 0 Then Return -1

        Return AscW(singleChar(0))
    End Function

    Public Function ReadChars(ByVal count As Integer) As Char()
        If stream Is Nothing Then
            Throw New Exception(StringTable.GetString(-1732819346))
        End If
        If count < 0 Then
            Throw New ArgumentOutOfRangeException(StringTable.GetString(-1732819156), StringTable.GetString(-1732819203))
        End If

        ' A count of 0 gives an empty array, and InternalReadChars then returns 0 at once.
        Dim chars(count - 1) As Char

        Dim charsRead As Integer = InternalReadChars(chars, 0, count)
        ' If the stream is shorter than we expect, resize the char buffer
        If charsRead <> count Then
            ' Buffer.BlockCopy counts bytes and each Char takes two, hence 2 * charsRead.
            Dim newChars(charsRead - 1) As Char
            Buffer.BlockCopy(chars, 0, newChars, 0, 2 * charsRead)
            chars = newChars
        End If
        Return chars
    End Function

    Public Function ReadBytesInto(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer) As Integer
        If buffer Is Nothing Then Throw New ArgumentNullException(StringTable.GetString(-1732819165), StringTable.GetString(-1732819296))
        If index < 0 Then Throw New ArgumentOutOfRangeException(StringTable.GetString(-1732819178), StringTable.GetString(-1732819203))
        If count < 0 Then Throw New ArgumentOutOfRangeException(StringTable.GetString(-1732819187), StringTable.GetString(-1732819203))
        If buffer.Length - index < count Then Throw New ArgumentException(StringTable.GetString(-1732819253))
        If stream Is Nothing Then Throw New Exception(StringTable.GetString(-1732819346))

        Return stream.Read(buffer, index, count)
    End Function

    Public Function ReadBytes(ByVal count As Integer) As Byte()
        If count < 0 Then Throw New ArgumentOutOfRangeException(StringTable.GetString(-1732819200), StringTable.GetString(-1732819203))
        If stream Is Nothing Then Throw New Exception(StringTable.GetString(-1732819346))
        ' A count of 0 makes an empty array; the single zero-byte Read returns 0 and the loop
        ' exits.
        Dim result(count - 1) As Byte
        Dim index As Integer = 0
        Dim rd As Integer

        Do

            rd = stream.Read(result, index, count)
            If rd = 0 Then Exit Do
            ' index is the next write position and count is the bytes still wanted, so each pass
            ' asks only for the rest. If 100 are wanted and 60 arrive, the next pass asks for 40
            ' at index 60.
            index += rd
            count -= rd

        Loop While (count > 0) ' stream can return less than asked for.

        If index <> result.Length Then
            Dim copy(index - 1) As Byte
            Buffer.BlockCopy(result, 0, copy, 0, index)
            result = copy
        End If
        Return result
    End Function

    ' Fills the read buffer with the given number of bytes from the stream.
    Private Sub FillBuffer(ByVal numBytes As Integer)
        Dim offset As Integer = 0
        Dim bytesRead As Integer = 0

        If stream Is Nothing Then Throw New Exception(StringTable.GetString(-1732819346))

        ' ReadByte signals end of stream with -1 rather than a zero count.
        If numBytes = 1 Then   ' fast path for a single byte
            bytesRead = stream.ReadByte()
            If bytesRead = -1 Then Throw New Exception(StringTable.GetString(-1732819364))
            readBuffer(0) = CByte(bytesRead)
            Return
        End If
        Do    ' Otherwise repeatedly read more data from the stream until we read all of it.
            ' Read may deliver fewer bytes than asked for, so offset accumulates until numBytes
            ' are in; a zero return means the stream ended partway through a value.
            bytesRead = stream.Read(readBuffer, offset, numBytes - offset)
            If bytesRead = 0 Then Throw New Exception(StringTable.GetString(-1732819364))
            offset += bytesRead
        Loop While (offset < numBytes)
    End Sub

    Friend Function Read7BitEncodedInt() As Integer
        ' Each byte adds its low 7 bits, least significant group first, and a set high bit means
        ' another byte follows. For example, &HAC &H02 give 44 + (2 << 7) = 300.
        Dim result As Integer = 0
        Dim shift As Integer = 0
        Dim b As Byte

        Do
            ' Five bytes at shifts 0, 7, 14, 21 and 28 cover 32 bits, so reaching a sixth byte is
            ' treated as malformed.
            If shift = 5 * 7 Then ' catch malformed input
                Throw New FormatException(StringTable.GetString(-1732819081))
            End If
            b = ReadByte() ' ReadByte handles end of stream cases
            result = (result Or ((b And &H7F) << shift))
            shift += 7
        Loop While ((b And &H80) <> 0)
        Return result
    End Function

    <StructLayout(LayoutKind.Explicit)>
    Private Structure FloatBits
        <FieldOffset(0)> Public FloatValue As Single
        <FieldOffset(0)> Public UIntBits As UInteger
    End Structure

End Class

''' <summary>
''' An in-memory stream (a MemoryStream) with the two reads BinaryValueReader adds to it.
''' </summary>
Friend Class ByteStream
    Inherits IO.MemoryStream

    ''' <summary>Reads a little-endian Int32.</summary>
    Friend Function ReadInt32() As Integer
        Dim b(3) As Byte
        ' A short read throws, but the bytes it already consumed stay consumed.
        If Read(b, 0, 4) < 4 Then Throw New IO.EndOfStreamException()
        Return BitConverter.ToInt32(b, 0)
    End Function

    ''' <summary>Skips up to count bytes without copying them; returns how many were skipped.</summary>
    Friend Function SkipBytes(ByVal count As Integer) As Integer
        ' The count is clamped to the bytes between Position and Length. Length 100, Position 90
        ' and count 16 skip 10; a negative count, or a position at or past the end, skips 0.
        Dim n As Integer = CInt(Math.Max(0L, Math.Min(CLng(count), Length - Position)))
        Position += n
        Return n
    End Function

End Class
