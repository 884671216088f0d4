''' <summary>
''' Checks that a file laid out as a TIFF structure is well formed and finds the highest byte offset
''' used by its directories, values and strips. ParseFile stores the source, size and byte order in
''' module fields and checks the 8-byte header. It then hands the first directory offset to
''' ParseDirectory, which walks the chain of directories and calls ParseEntry for each 12-byte
''' entry. ParseEntry recurses into ParseDirectory for sub-directory tags and collects strip offsets
''' and lengths, which ParseDirectory then checks. Because this state is module-wide, ParseFile must
''' begin each parse, and two parses must not overlap.
''' </summary>
Module TiffParser

    ''' <summary>
    ''' Chosen from the header in ParseFile. Every multi-byte read goes through GetUInt16 or
    ''' GetUInt32, which swap bytes when it is set.
    ''' </summary>
    Private bigEndian As Boolean = False
    Private source As PreviewWriter.IRandomAccessSource = Nothing
    ''' <summary>
    ''' Highest end offset seen so far of any directory, out-of-line value or strip; it is only ever
    ''' raised, through Math.Max.
    ''' </summary>
    Private dataEndOffset As Long = 0
    Private fileSize As Long = 0

    Private Function GetUInt16(ByVal data() As Byte, ByVal offset As Integer) As UInt16
        If bigEndian Then
            Return AppState.SwapUInt16(BitConverter.ToUInt16(data, offset))
        Else
            Return BitConverter.ToUInt16(data, offset)
        End If
    End Function

    Private Function GetUInt32(ByVal data() As Byte, ByVal offset As Integer) As UInt32
        If bigEndian Then
            Return AppState.SwapUInt32(BitConverter.ToUInt32(data, offset))
        Else
            Return BitConverter.ToUInt32(data, offset)
        End If
    End Function

    '-- Verify given offset exactly matches the specified value.
    Private Function MatchesAt(ByVal offset As Long, ByVal expected() As Byte) As Boolean
        Dim buffer As Byte() = New Byte(expected.Length - 1) {}
        If Not source.TryRead(offset, buffer.Length, buffer, 0) Then
            Return False
        End If
        For index As Integer = 0 To (expected.Length - 1)
            If (buffer(index) <> expected(index)) Then
                Return False
            End If
        Next
        Return True
    End Function

    '-- Verify that the given offset, rounded up to the specified alignment, equals the expected end.
    Private Function IsAlignedEnd(ByVal offset As Long, ByVal expectedEnd As Long, ByVal alignment As Long) As Boolean
        ' Offset 1002 with alignment 4 has remainder 2 and rounds up to 1004; with alignment 2 it
        ' stays 1002. Alignment 1 leaves every offset unchanged, so that call is an exact
        ' comparison.
        If ((offset Mod alignment) <> 0) Then
            offset = ((offset + alignment) - (offset Mod alignment))
        End If
        Return (offset = expectedEnd)
    End Function

    '-- Aggregates the given long value into the given list.
    Private Sub AddValues(ByVal values As List(Of Long), ByVal offset As Long, ByVal count As Long, ByVal unitSize As Integer)
        ' A field of up to 4 bytes holds its values inline, in the offset field itself: one LONG,
        ' or one or two SHORTs. Larger fields are read only if they lie past the header and within
        ' 1,400,000 bytes. The bytes are split into values of unitSize: 2 for SHORT, else 4.
        Dim buff() As Byte = BitConverter.GetBytes(If(bigEndian, AppState.SwapUInt32(CUInt(offset)), CUInt(offset)))
        If (count > 4) Then
            If (offset < 8) OrElse (count > 1400000) Then Return
            buff = New Byte(CInt(count - 1)) {}
            If Not source.TryRead(offset, count, buff, 0) Then Return
        End If
        ' count is a byte count, so count \ unitSize values are added. Three SHORTs are 6 bytes
        ' read from the file and give 3 values; a two-byte field with unitSize 4 gives 0 and adds
        ' nothing.
        For index As Integer = 0 To CInt(count \ unitSize - 1)
            If unitSize = 2 Then values.Add(GetUInt16(buff, (index * 2))) Else values.Add(GetUInt32(buff, (index * 4)))
        Next
    End Sub

    Private Function ParseEntry(ByVal entryOffset As Long, ByVal depth As Integer, ByVal offsets As List(Of Long), ByVal lengths As List(Of Long)) As AppState.ParseResult
        Dim valueCount As Long
        ' An entry is 12 bytes: tag at 0, field type at 2, value count at 4, and the value or its
        ' offset at 8.
        Dim entry() As Byte = New Byte(11) {}
        If Not source.TryRead(entryOffset, entry.Length, entry, 0) Then
            Return AppState.ParseResult.Invalid
        End If
        Dim tag As Long = GetUInt16(entry, 0)
        valueCount = GetUInt32(entry, 4)
        Dim dataSz As Long = 0
        Dim fieldType As Long = GetUInt16(entry, 2)
        Dim valueOffset As Long = GetUInt32(entry, 8)
        ' Field types 1 to 13 map to unit sizes. Types 1, 2, 6 and 7 take 1 byte; 3 and 8 take 2;
        ' 4, 9, 11 and 13 take 4; and 5, 10 and 12 take 8. Any other type makes the entry invalid.
        If (fieldType <= 13) AndAlso (fieldType >= 1) Then
            Select Case (fieldType - 1)
                Case 0, 1, 5, 6
                    dataSz = 1
                Case 2, 7
                    dataSz = 2
                Case 3, 8, 10, 12
                    dataSz = 4
                Case 4, 9, 11
                    dataSz = 8
                Case Else
                    Return AppState.ParseResult.Invalid
            End Select
        Else
            Return AppState.ParseResult.Invalid
        End If
        Try
            ' dataSz becomes the total byte size. Type 3 with count 3 gives 6 bytes, which is over
            ' 4 and so stored out of line.
            dataSz = dataSz * valueCount
        Catch ex As OverflowException
            Return AppState.ParseResult.Invalid
        End Try
        If (dataSz > fileSize) Then
            Return AppState.ParseResult.Invalid
        End If

        Select Case tag
            ' These tags point at sub-directories. Tag 37500 is skipped unless it has field type 7
            ' and starts with the signature checked next, and directories under it are not
            ' strip-checked.
            Case 330, 34665, 37500
                Dim skipMakerNote As Boolean = (tag = 37500)
                If (fieldType = 7) Then
                    ' For type 7 the count is in bytes, so the data spans valueOffset to
                    ' valueOffset + valueCount and raises dataEndOffset even when no signature
                    ' follows.
                    dataEndOffset = Math.Max(dataEndOffset, (valueOffset + valueCount))
                    ' When the first eight bytes match this fixed signature, the directory begins
                    ' right after it and is parsed as one offset, even for tag 37500.
                    If (MatchesAt(valueOffset, New Byte() {&H45, &H50, &H53, &H4F, &H4E, 0, 1, 0})) Then
                        valueOffset = (valueOffset + 8)
                        dataSz = (dataSz - 8)
                        valueCount = 1
                        skipMakerNote = False
                    End If
                End If
                Dim singleDirectory As Boolean = (tag = 330)
                Dim validateStrips As Boolean = Not (tag = 37500)
                If Not skipMakerNote Then
                    Dim result As AppState.ParseResult
                    If (valueCount = 1) Then
                        result = ParseDirectory(valueOffset, (depth + 1), validateStrips, singleDirectory)

                        If (result <> AppState.ParseResult.NoError) Then Return result

                    Else
                        ' Several sub-directories are listed as 4-byte offsets read from
                        ' valueOffset. Each one is parsed in turn, and the first failure is
                        ' returned.
                        Dim offsetData As Byte() = New Byte(CInt(dataSz - 1)) {}
                        If Not source.TryRead(valueOffset, offsetData.Length, offsetData, 0) Then
                            Return AppState.ParseResult.Invalid
                        End If
                        For index As Integer = 0 To CInt(valueCount - 1)
                            Dim subOffset As UInt32 = GetUInt32(offsetData, (index * 4))

                            Dim subResult As AppState.ParseResult = ParseDirectory(subOffset, (depth + 1), validateStrips, singleDirectory)

                            If (subResult <> AppState.ParseResult.NoError) Then
                                Return subResult
                            End If
                        Next
                    End If
                End If
            Case 273
                ' Offsets and lengths are collected per directory. Field type 3 stores them as
                ' 2-byte units and every other type as 4-byte units.
                AddValues(offsets, valueOffset, dataSz, If(fieldType = 3, 2, 4))
            Case 513
                ' Tags 513 and 514 hold a single offset or length directly in the value field, so
                ' it is added as it stands.
                offsets.Add(valueOffset)
            Case 279
                AddValues(lengths, valueOffset, dataSz, If(fieldType = 3, 2, 4))
            Case 514
                lengths.Add(valueOffset)
        End Select
        ' Data longer than 4 bytes lives out of line and must start between 8 and fileSize; its
        ' end raises dataEndOffset.
        If (dataSz > 4) Then
            If (valueOffset > fileSize) Then
                Return AppState.ParseResult.Invalid
            End If
            If (valueOffset < 8) Then
                Return AppState.ParseResult.Invalid
            End If
            dataEndOffset = Math.Max(dataEndOffset, (valueOffset + dataSz))
        End If
        Return AppState.ParseResult.NoError
    End Function

    Private Function ParseDirectory(ByVal offset As Long, ByVal depth As Integer, ByVal validateStrips As Boolean, ByVal singleDirectory As Boolean) As AppState.ParseResult
        ' remaining limits the chain to 10000 directories, and when it runs out the loop just
        ' stops with NoError. Nesting deeper than 16 levels is rejected.
        Dim remaining As Long = 10000
        Do While ((offset <> 0) AndAlso (remaining > 0))
            Dim nextOffset As Long
            remaining -= 1
            If (depth > 16) Then
                Return AppState.ParseResult.Invalid
            End If
            Dim offsets As List(Of Long) = New List(Of Long)
            Dim lengths As List(Of Long) = New List(Of Long)
            Dim buffer As Byte() = New Byte(1) {}

            If Not source.TryRead(offset, buffer.Length, buffer, 0) Then
                Return AppState.ParseResult.Invalid
            End If
            Dim entryCount As Integer = GetUInt16(buffer, 0)
            If (entryCount = 0) OrElse (entryCount > 10000) Then
                Return AppState.ParseResult.Invalid
            End If
            ' A directory takes 2 + 12 * entryCount + 4 bytes. At offset 8 with 10 entries it ends
            ' at 8 + 2 + 120 + 4 = 134, which must not pass fileSize.
            If (offset + 2 + 12L * entryCount + 4) > fileSize Then
                Return AppState.ParseResult.Invalid
            End If
            dataEndOffset = Math.Max(dataEndOffset, (offset + 2 + 12L * entryCount + 4))
            For index As Integer = 0 To (entryCount - 1)
                Dim result As AppState.ParseResult

                Try

                    ' The Try also covers nested directories reached through this entry, so an
                    ' OverflowException anywhere below it becomes Invalid.
                    result = ParseEntry(offset + 2 + 12L * index, depth, offsets, lengths)

                Catch ex As OverflowException
                    Return AppState.ParseResult.Invalid
                End Try

                If (result <> AppState.ParseResult.NoError) Then Return result
            Next
            Dim buffer2 As Byte() = New Byte(3) {}
            If Not source.TryRead(offset + 2 + 12L * entryCount, buffer2.Length, buffer2, 0) Then
                Return AppState.ParseResult.Invalid
            End If
            If bigEndian Then
                nextOffset = AppState.SwapUInt32(BitConverter.ToUInt32(buffer2, 0))
            Else
                nextOffset = BitConverter.ToUInt32(buffer2, 0)
            End If
            If validateStrips Then
                ' Strip offsets and lengths are paired by index up to the shorter list. Each strip
                ' must start at 8 or later and end within fileSize.
                Dim pairCount As Integer = Math.Min(lengths.Count, offsets.Count)
                If (pairCount > 0) Then
                    For strip As Integer = 0 To (pairCount - 1)
                        Dim stripEnd As Long
                        If offsets(strip) < 8 Then Return AppState.ParseResult.Invalid
                        stripEnd = (lengths(strip) + offsets(strip))
                        If stripEnd > fileSize Then
                            Return AppState.ParseResult.Invalid
                        End If
                        dataEndOffset = Math.Max(dataEndOffset, stripEnd)
                    Next
                End If
            End If
            ' The next link must be 0, which ends the chain, or at least 8, and the 4 bytes at
            ' that offset must lie within the file.
            If (nextOffset < 8) AndAlso (nextOffset <> 0) Then
                Return AppState.ParseResult.Invalid
            End If
            If (nextOffset + 4) > fileSize Then
                Return AppState.ParseResult.Invalid
            End If

            offset = nextOffset
            If singleDirectory Then
                Exit Do
            End If
        Loop
        Return AppState.ParseResult.NoError
    End Function

    Friend Function ParseFile(ByVal stream As PreviewWriter.IRandomAccessSource, ByVal originalFileSize As Long, ByRef dataEnd As Long) As AppState.ParseResult

        If (originalFileSize >= 0) Then
            fileSize = originalFileSize
        Else
            ' With an unknown size, fileSize is 2^32, so bounds checks reject only ends beyond
            ' that.
            fileSize = 4294967296L
        End If
        dataEnd = -1
        source = stream
        dataEndOffset = 0

        If (fileSize < 16) Then
            Return AppState.ParseResult.Invalid
        End If
        Dim buffer As Byte() = New Byte(7) {}
        If Not source.TryRead(0, buffer.Length, buffer, 0) Then
            Return AppState.ParseResult.Invalid
        End If
        ' The first two bytes must be equal and choose the byte order: &H49 means little-endian
        ' and &H4D means big-endian.
        If (buffer(0) <> buffer(1)) Then
            Return AppState.ParseResult.Invalid
        End If
        Select Case buffer(0)
            Case &H49
                bigEndian = False
            Case &H4D
                bigEndian = True
            Case Else
                Return AppState.ParseResult.Invalid
        End Select
        Dim magic As UInt16 = GetUInt16(buffer, 2)
        If (magic <> 42) Then
            Return AppState.ParseResult.Invalid
        End If
        Dim firstOffset As UInt32 = BitConverter.ToUInt32(buffer, 4)
        If bigEndian Then
            firstOffset = AppState.SwapUInt32(firstOffset)
        End If
        ' The first directory must be at an even offset of at least 8, with room for the smallest
        ' directory: 2 count bytes, one 12-byte entry and a 4-byte link, 18 bytes in all.
        If ((CLng(firstOffset) Mod 2)) <> 0 Then
            Return AppState.ParseResult.Invalid
        End If
        If ((CLng(firstOffset)) < 8) Then
            Return AppState.ParseResult.Invalid
        End If
        If (CLng(firstOffset) + 18) > fileSize Then
            Return AppState.ParseResult.Invalid
        End If

        Dim result As AppState.ParseResult = ParseDirectory(firstOffset, 0, True, False)

        If (result <> AppState.ParseResult.NoError) Then Return result

        dataEnd = dataEndOffset
        ' A negative size skips the end check. Otherwise the used data must end exactly at
        ' fileSize after rounding up to 1, 2, 4 or 8 bytes; for example, dataEndOffset 1002 with
        ' fileSize 1004 passes at alignment 4.
        If (originalFileSize > 0) Then
            ' the file may be padded up to a multiple of 2, 4 or 8 bytes.
            If IsAlignedEnd(dataEndOffset, fileSize, 1) Then
                Return AppState.ParseResult.NoError
            End If
            If IsAlignedEnd(dataEndOffset, fileSize, 2) Then
                Return AppState.ParseResult.NoError
            End If
            If IsAlignedEnd(dataEndOffset, fileSize, 4) Then
                Return AppState.ParseResult.NoError
            End If
            If IsAlignedEnd(dataEndOffset, fileSize, 8) Then
                Return AppState.ParseResult.NoError
            End If
            dataEnd = -1
            Return AppState.ParseResult.Invalid
        Else
            Return AppState.ParseResult.NoError
        End If
    End Function

End Module
