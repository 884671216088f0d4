Imports System.Runtime.InteropServices

''' <summary>
''' Program-wide state and small helpers: flags, sets, sizes, byte order, overlays, text and dates.
''' </summary>
Friend Module AppState

    Friend IsShuttingDown As Boolean = False
    ''' <summary>Set while a long table build runs.</summary>
    Friend Busy As Boolean = False

    ''' <summary>
    ''' One value under two names: the pause button sets BlockWriter.Suspended, the timer reads this.
    ''' </summary>
    Friend Property IsPaused As Boolean
        Get
            Return BlockWriter.Suspended
        End Get
        Set(ByVal value As Boolean)
            BlockWriter.Suspended = value
        End Set
    End Property

    Friend Enum ByteOrderMode
        LittleEndian = 0
        BigEndian = 1
    End Enum

    Friend Enum ParseResult
        NoError = 0
        Invalid = 1
    End Enum

    ''' <summary>A hash set.</summary>
    Friend Class ByteSet(Of T)
        Inherits HashSet(Of T)
    End Class

    Friend Class BitSet
        Private ReadOnly _bits As BitArray

        Friend Sub New(ByVal count As Integer)
            _bits = New BitArray(count)
        End Sub

        Friend Sub SetBit(ByVal index As Integer, ByVal value As Boolean)
            _bits(index) = value
        End Sub

        Friend Function GetBit(ByVal index As Integer) As Boolean
            Return _bits(index)
        End Function
    End Class

    ''' <summary>Measures time from its creation.</summary>
    Friend Class Counter
        Private ReadOnly _watch As Stopwatch = Stopwatch.StartNew()

        ''' <summary>Milliseconds since creation.</summary>
        Friend Function Elapsed() As Long
            Return _watch.ElapsedMilliseconds
        End Function
    End Class

    Friend Function FormatSize(ByVal bytes As Long) As String
        Dim units As String() = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        Dim value As Double = bytes
        Dim unit As Integer = 0
        Do While Math.Abs(value) >= 1024 AndAlso unit < units.Length - 1
            value /= 1024
            unit += 1
        Loop
        If unit = 0 Then Return bytes.ToString() & " " & units(0)
        Return value.ToString(If(Math.Abs(value) < 10, "0.00", If(Math.Abs(value) < 100, "0.0", "0"))) & " " & units(unit)
    End Function

    Friend Function WaitCursor() As Cursor
        Return Cursors.WaitCursor
    End Function

    Friend Sub PumpEvents()
        Application.DoEvents()
    End Sub

    ''' <summary>Text fit for display: control characters are left out.</summary>
    Friend Function RemoveControlChars(ByVal text As String) As String
        If text Is Nothing Then Return String.Empty
        Dim sb As New System.Text.StringBuilder(text.Length)
        For Each c As Char In text
            If Not Char.IsControl(c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    Friend Function SwapUInt16(ByVal value As UInt16) As UInt16
        Return ((value And &HFFUS) << 8) Or (value >> 8)
    End Function

    Friend Function SwapUInt32(ByVal value As UInt32) As UInt32
        Return ((value And &HFFUI) << 24) Or ((value And &HFF00UI) << 8) Or
            ((value >> 8) And &HFF00UI) Or (value >> 24)
    End Function

    Friend Function SwapUInt64(ByVal value As UInt64) As UInt64
        Return (CULng(SwapUInt32(CUInt(value And &HFFFFFFFFUL))) << 32) Or SwapUInt32(CUInt(value >> 32))
    End Function

    Friend Function SwapInt32(ByVal value As Int32) As Int32
        Return BitConverter.ToInt32(BitConverter.GetBytes(SwapUInt32(BitConverter.ToUInt32(BitConverter.GetBytes(value), 0))), 0)
    End Function

    Friend Function SwapInt64(ByVal value As Int64) As Int64
        Return BitConverter.ToInt64(BitConverter.GetBytes(SwapUInt64(BitConverter.ToUInt64(BitConverter.GetBytes(value), 0))), 0)
    End Function

    ''' <summary>
    ''' Overlays size bytes of data from offset on target (a structure, or a class with a fixed
    ''' layout). Bytes past the end of data read as zero.
    ''' </summary>
    Friend Sub ReadStruct(Of T)(ByVal data As Byte(), ByVal offset As UInteger, ByVal size As UInteger, ByRef target As T)
        Dim raw(CInt(size) - 1) As Byte
        If data IsNot Nothing AndAlso offset < data.Length Then
            Array.Copy(data, CLng(offset), raw, 0L, Math.Min(CLng(size), data.Length - CLng(offset)))
        End If
        Dim handle As GCHandle = GCHandle.Alloc(raw, GCHandleType.Pinned)
        Try
            If GetType(T).IsValueType OrElse target Is Nothing Then
                target = DirectCast(Marshal.PtrToStructure(handle.AddrOfPinnedObject(), If(target Is Nothing, GetType(T), target.GetType())), T)
            Else
                Marshal.PtrToStructure(handle.AddrOfPinnedObject(), CObj(target))
            End If
        Finally
            handle.Free()
        End Try
    End Sub

    Friend Function DecodeText(ByVal bytes As Byte(), ByVal start As Integer, ByVal count As Integer, ByVal encoding As System.Text.Encoding) As String
        Return encoding.GetString(bytes, start, count)
    End Function

    ''' <summary>chars UTF-16LE characters from offset.</summary>
    Friend Function DecodeUtf16(ByVal bytes As Byte(), ByVal offset As Integer, ByVal chars As Integer) As String
        Return System.Text.Encoding.Unicode.GetString(bytes, offset, chars * 2)
    End Function

    ''' <summary>A FAT date and time; an unset or impossible stamp gives Nothing.</summary>
    Friend Function FromFatDateTime(ByVal fatDate As UInt16, ByVal fatTime As UInt16) As Date
        If fatDate = 0 Then Return Nothing
        Try
            Return New Date(1980 + (fatDate >> 9), (fatDate >> 5) And 15, fatDate And 31,
                            fatTime >> 11, (fatTime >> 5) And 63, (fatTime And 31) * 2)
        Catch ex As ArgumentOutOfRangeException
            Return Nothing
        End Try
    End Function

    ''' <summary>Unix seconds as a UTC date.</summary>
    Friend Function FromUnixTime(ByVal seconds As Long) As Date
        Return New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(seconds)
    End Function

    ''' <summary>A UTC date as local time.</summary>
    Friend Function UtcToLocal(ByVal utc As Date) As Date
        Return utc.ToLocalTime()
    End Function

End Module

''' <summary>Where SettingsStore keeps a value: each scope has its own file.</summary>
Friend Enum SettingsScope
    Nome
    Verso
End Enum

''' <summary>Flags word of a Word document's file information block (offset 10).</summary>
<Flags>
Friend Enum FileFlags As UShort
    Complex = &H4
    Encrypted = &H100
End Enum

''' <summary>What a search matches: files, folders or both.</summary>
Friend Enum SearchKind
    FilesFoldersLinks
    OnlyFiles
    OnlyFolders
End Enum

''' <summary>Which deleted state a search matches.</summary>
Friend Enum DeletedFilter
    OnlyAuthorisedEntries
    OnlyCurrentViolations
    OnlyFoundViolations
End Enum

Friend Enum Orientation2
    Left
    Right
End Enum

Friend Module Encodings
    ''' <summary>The OEM code page of FAT short names.</summary>
    Friend ReadOnly Oem As System.Text.Encoding = OemEncoding()

    Private Function OemEncoding() As System.Text.Encoding
        Try
            Return System.Text.Encoding.GetEncoding(437)
        Catch ex As Exception
            Return System.Text.Encoding.Default
        End Try
    End Function
End Module
