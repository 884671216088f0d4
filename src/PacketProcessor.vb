''' <summary>
''' Scans raw disk blocks for records that begin with a fixed eight-byte signature. For each match
''' it logs the record's header words and widens the shared MinOffset. It then hands the address and
''' size of the record's first pointer slot to BlockWriter. The nested classes turn 128-byte pointer
''' records (SlotBlock, built from three 16-byte Slot entries and one packed word), node headers
''' (ImageHeader) and a trailer structure (Footer) into fields and debug text, and two decompressors
''' expand compressed byte streams. Slot adds the shared MinOffset when it is constructed, so a
''' slot's address depends on which signature blocks were processed before it was built.
''' </summary>
Friend NotInheritable Class PacketProcessor
    Inherits FileSystemDefs.ChangeNotifier
    ''' <summary>
    ''' Shared by every instance and read by the Slot constructor and Slot.ToString; it holds the
    ''' smallest signature-block offset seen so far, minus 256.
    ''' </summary>
    Friend Shared MinOffset As Long = 0
    ''' <summary>
    ''' Stays False until the first accepted signature block, so that block sets MinOffset outright
    ''' instead of taking Math.Min against the starting 0, which any positive offset would never
    ''' lower.
    ''' </summary>
    Friend HasMinOffset As Boolean = False
    Private BlockOffsets As New List(Of Int64)()
    Private LastOffset As Int64

    Public Sub New()
        SetFileSystemType(FileSystemDefs.FsType.Zfs)
    End Sub

    ''' <summary>
    ''' data must hold at least 168 bytes: four 64-bit words at 8 to 39 and a 128-byte pointer
    ''' record copied from offset 40.
    ''' </summary>
    Private Sub ProcessUberblock(ByVal blockOffset As Int64, ByVal data As Byte())
        ' The eight byte tests together form one signature; any mismatch returns silently, with
        ' nothing logged and MinOffset left unchanged.
        If data(0) <> 12 Then Return
        If data(1) <> 177 Then Return
        If data(2) <> 186 Then Return
        If data(3) <> 0 Then Return
        If data(4) <> 0 Then Return
        If data(5) <> 0 Then Return
        If data(6) <> 0 Then Return
        If data(7) <> 0 Then Return

        Dim version As Int64
        Dim guid_sum As Int64
        Dim txg As Int64
        Dim timestamp As Int64
        Dim rootbp As SlotBlock

        ' BitConverter reads in the machine's byte order, so the words are taken as laid out on a
        ' little-endian host.
        version = BitConverter.ToInt64(data, 8)
        guid_sum = BitConverter.ToInt64(data, 16)
        txg = BitConverter.ToInt64(data, 24)
        timestamp = BitConverter.ToInt64(data, 32)
        rootbp = New SlotBlock(data, 40)

        DebugLog.WriteFormatted("uberblock", version, blockOffset, timestamp, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        DebugLog.WriteLine(rootbp.ToString())

        ' MinOffset keeps the lowest blockOffset minus 256 across calls; offsets 1024 then 512
        ' give 768 and then 256.
        If Not HasMinOffset Then
            MinOffset = blockOffset - 256
            HasMinOffset = True
        Else
            MinOffset = Math.Min(MinOffset, blockOffset - 256)
        End If

        ' rootbp was built before MinOffset was updated, so the first slot's address includes
        ' MinOffset as it stood before this call; moving the update above the SlotBlock
        ' construction would change the address passed here together with the slot's size field.
        BlockWriter.AddBlankRange(rootbp.Slots(0).GetTimestamp(), rootbp.Slots(0).GetPosition())
    End Sub

    ''' <summary>
    ''' Values 0 to 14 each map to their own name and 15 to 53 all map to one name; anything else,
    ''' negatives included, falls through to "Fl:" plus hex, so 60 gives "Fl:3C".
    ''' </summary>
    Private Shared Function GetTypeName(ByVal value As Int64) As String
        Dim fmt As Int64
        fmt = value

        Select Case fmt
            Case 0
                Return "ZIO_COMPRESS_INHERIT"
            Case 1
                Return "ZIO_COMPRESS_ON"
            Case 2
                Return "ZIO_COMPRESS_OFF"
            Case 3
                Return "ZIO_COMPRESS_LZJB"
            Case 4
                Return "ZIO_COMPRESS_EMPTY"
            Case 5
                Return "ZIO_COMPRESS_GZIP_1"
            Case 6
                Return "ZIO_COMPRESS_GZIP_2"
            Case 7
                Return "ZIO_COMPRESS_GZIP_3"
            Case 8
                Return "ZIO_COMPRESS_GZIP_4"
            Case 9
                Return "ZIO_COMPRESS_GZIP_5"
            Case 10
                Return "ZIO_COMPRESS_GZIP_6"
            Case 11
                Return "ZIO_COMPRESS_GZIP_7"
            Case 12
                Return "ZIO_COMPRESS_GZIP_8"
            Case 13
                Return "ZIO_COMPRESS_GZIP_9"
            Case 14
                Return "ZIO_COMPRESS_ZLE"
            Case 15
                Return "ZIO_COMPRESS_LZ4"
            Case 16
                Return "ZIO_COMPRESS_LZ4"
            Case 17
                Return "ZIO_COMPRESS_LZ4"
            Case 18
                Return "ZIO_COMPRESS_LZ4"
            Case 19
                Return "ZIO_COMPRESS_LZ4"
            Case 20
                Return "ZIO_COMPRESS_LZ4"
            Case 21
                Return "ZIO_COMPRESS_LZ4"
            Case 22
                Return "ZIO_COMPRESS_LZ4"
            Case 23
                Return "ZIO_COMPRESS_LZ4"
            Case 24
                Return "ZIO_COMPRESS_LZ4"
            Case 25
                Return "ZIO_COMPRESS_LZ4"
            Case 26
                Return "ZIO_COMPRESS_LZ4"
            Case 27
                Return "ZIO_COMPRESS_LZ4"
            Case 28
                Return "ZIO_COMPRESS_LZ4"
            Case 29
                Return "ZIO_COMPRESS_LZ4"
            Case 30
                Return "ZIO_COMPRESS_LZ4"
            Case 31
                Return "ZIO_COMPRESS_LZ4"
            Case 32
                Return "ZIO_COMPRESS_LZ4"
            Case 33
                Return "ZIO_COMPRESS_LZ4"
            Case 34
                Return "ZIO_COMPRESS_LZ4"
            Case 35
                Return "ZIO_COMPRESS_LZ4"
            Case 36
                Return "ZIO_COMPRESS_LZ4"
            Case 37
                Return "ZIO_COMPRESS_LZ4"
            Case 38
                Return "ZIO_COMPRESS_LZ4"
            Case 39
                Return "ZIO_COMPRESS_LZ4"
            Case 40
                Return "ZIO_COMPRESS_LZ4"
            Case 41
                Return "ZIO_COMPRESS_LZ4"
            Case 42
                Return "ZIO_COMPRESS_LZ4"
            Case 43
                Return "ZIO_COMPRESS_LZ4"
            Case 44
                Return "ZIO_COMPRESS_LZ4"
            Case 45
                Return "ZIO_COMPRESS_LZ4"
            Case 46
                Return "ZIO_COMPRESS_LZ4"
            Case 47
                Return "ZIO_COMPRESS_LZ4"
            Case 48
                Return "ZIO_COMPRESS_LZ4"
            Case 49
                Return "ZIO_COMPRESS_LZ4"
            Case 50
                Return "ZIO_COMPRESS_LZ4"
            Case 51
                Return "ZIO_COMPRESS_LZ4"
            Case 52
                Return "ZIO_COMPRESS_LZ4"
            Case 53
                Return "ZIO_COMPRESS_LZ4"
            Case Else
        End Select

        Return "Fl:" + value.ToString("X")
    End Function

    Private Sub ProcessBlockPointer(ByVal offset As Int64, ByVal length As Int64)
    End Sub

    Friend Overrides Sub OnNotify(ByVal position As Int64, ByVal buffer As AppInfo.SectorBuffer)
    End Sub

    ''' <summary>
    ''' Only the first data sector is reset; MinOffset and HasMinOffset keep their values.
    ''' </summary>
    Friend Overrides Sub Reset()
        SetFirstDataSector(0L)
    End Sub

    ''' <summary>
    ''' Returns a new default source whatever the request and position.
    ''' </summary>
    Friend Overrides Function CreateState(ByVal request As SectorRuns.SectorRequest, ByVal position As Int64) As PreviewWriter.IRandomAccessSource
        Return New PreviewWriter.IRandomAccessSource()
    End Function

    ''' <summary>
    ''' decompressed must be sized to the expected output beforehand; decoding stops when it is full
    ''' or the input runs out, so a short input leaves the tail untouched.
    ''' </summary>
    Private Sub DecompressLzjb(ByVal compressed As Byte(), ByRef decompressed As Byte())
        Dim src, dst, cpy, copymask, mlen, dstEnd As Integer
        Dim copymap As Byte
        Dim hi As Integer
        Dim srcEnd As Integer = compressed.Length
        Dim dstLen As Integer = decompressed.Length
        dstEnd = dstLen
        src = 0
        dst = 0
        cpy = 0
        copymap = 0
        copymask = 128
        While dst < dstEnd And src < srcEnd
            ' copymask starts at 128, so the first pass doubles it to 256 and reads a control byte
            ' before any item; after that, each of the byte's eight bits, low to high, chooses
            ' between a literal and a match.
            copymask = 2 * copymask
            If copymask = 256.0 Then
                copymask = 1
                copymap = compressed(src)
                src = src + 1
            End If
            ' A match takes two bytes: hi\4 + 3 gives a length of 3 to 66, and the low two bits of
            ' hi with lo give a 10-bit back-distance; hi=9, lo=4 gives length 5 and distance (2308
            ' And 1023) = 260.
            If (copymap And copymask) <> 0 Then
                hi = compressed(src + 0)
                Dim lo As Integer = compressed(src + 1)
                mlen = CInt(hi \ 4L + 3L)
                Dim offset As Integer = CInt((hi * 256.0 + lo) And 1023L)
                src = src + 2
                cpy = dst - offset
                ' A distance reaching before the start of the output is rejected.
                If cpy < 0 Then
                    Throw New ArgumentException()
                End If
                ' Decrementing once before the loop makes it run exactly the original mlen times;
                ' 5 becomes 4 and the loop copies for 4, 3, 2, 1 and 0.
                mlen = mlen - 1
                ' dst < dstEnd cuts a match short at the end of the output instead of overrunning
                ' it.
                While mlen >= 0 And dst < dstEnd
                    ' Copying one byte at a time lets a distance shorter than the length repeat
                    ' the bytes just written.
                    decompressed(dst) = decompressed(cpy)
                    dst = dst + 1
                    cpy = cpy + 1
                    mlen = mlen - 1
                End While
            Else
                decompressed(dst) = compressed(src)
                dst = dst + 1
                src = src + 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Array.Copy throws if either 8-byte range runs past its array.
    ''' </summary>
    Private Shared Sub CopyEight(ByVal target As Byte(), ByVal source As Byte(), ByVal sourceIndex As Integer, ByVal targetIndex As Integer)
        Array.Copy(source, sourceIndex, target, targetIndex, 8)
    End Sub

    ''' <summary>
    ''' Copies whole 8-byte chunks starting at sourceIndex while i &lt; sourceEnd; the Do loop
    ''' copies one chunk even when sourceEnd &lt;= sourceIndex, and the last chunk can go up to 7
    ''' bytes past sourceEnd, so sourceIndex 0 and sourceEnd 10 copy 16 bytes.
    ''' </summary>
    Private Shared Sub CopyBlocks(ByVal target As Byte(), ByVal source As Byte(), ByVal sourceEnd As Integer, _
ByVal sourceIndex As Integer, ByVal targetIndex As Integer)
        Dim i As Integer = sourceIndex
        Dim j As Integer = targetIndex

        Do
            CopyEight(target, source, i, j)
            i += 8
            j += 8
        Loop While i < sourceEnd
    End Sub

    ''' <summary>
    ''' Decodes token-based sequences of literals followed by back-references and returns the
    ''' decoded length; it returns -1 for a zero-length output, and on any exception -src_n - 1,
    ''' which encodes how far the input was read, so failing at input position 37 returns -38.
    ''' </summary>
    Private Function DecompressLz4( _
ByVal source As Byte(), _
ByVal dest As Byte(), _
ByVal sourceLength As Integer, _
ByVal destLength As Integer) As Integer
        Dim src_n = 0
        Dim v1 As UInt32
        Dim copy As UInt32
        Dim copymask As UInt32
        Dim lpos As Integer
        Dim dst_i As Integer
        Dim t1 As UInt32
        Dim ofs As Integer
        Dim lp As Integer

        Try
            Dim srcEnd = sourceLength
            Dim dst_n = 0
            Dim dstEnd = destLength
            ' Used only for back-distances under 8: after four single-byte copies, ofs moves
            ' forward by lempel(v1) and back by lempel_offset(v1), so the next 8-byte copies read
            ' from a point that repeats the short pattern.
            Dim lempel(7) As UInt32
            lempel(0) = 4
            lempel(1) = 1
            lempel(2) = 2
            lempel(3) = 1
            lempel(4) = 4
            lempel(5) = 4
            lempel(6) = 4
            lempel(7) = 4
            Dim lempel_offset(7) As Integer
            lempel_offset(0) = 0
            lempel_offset(1) = 0
            lempel_offset(2) = 0
            lempel_offset(3) = -1
            lempel_offset(4) = 0
            lempel_offset(5) = 1
            lempel_offset(6) = 2
            lempel_offset(7) = 3
            ' Nothing in this method sets it to False, so every check guarded by it, or by
            ' did_copy, is always made.
            Dim is_first_time As Boolean = True

            Dim did_copy As Boolean = is_first_time
            ' A zero-length output is refused before any input byte is read.
            If destLength = 0 Then Return -1

            While True

                ' The token's high nibble is the literal count and its low nibble the match length
                ' minus 4; token 82 gives 5 literals and a 6-byte match.
                copy = source(src_n)
                src_n = src_n + 1
                copymask = copy >> 4

                ' A nibble of 15 means extension bytes follow, each added to the count, and
                ' reading continues while a byte is 255; 15 + 255 + 10 gives 280 literals.
                If copymask = 15 Then
                    Do
                        t1 = source(src_n)
                        src_n = src_n + 1
                        copymask += t1
                    Loop While src_n < srcEnd - 15 And t1 = 255
                    If is_first_time Then
                        ' The unsigned comparisons catch a count large enough to wrap around when
                        ' added to the position.
                        If CUInt(dst_n + copymask) < CUInt(dst_n) Then Throw New OverflowException()
                    End If
                    If is_first_time Then
                        If CUInt(src_n + copymask) < CUInt(src_n) Then Throw New ArgumentException()
                    End If
                End If
                dst_i = dst_n + copymask
                ' Near the end of either buffer the literals take the exact path: they must end
                ' exactly at the end of the input and fit in the output, otherwise the exception
                ' is caught and a negative value is returned.
                If dst_i > dstEnd - 12 OrElse src_n + copymask > srcEnd - 8 Then

                    If (src_n + copymask <> srcEnd) OrElse (dst_i > dstEnd) Then
                        Throw New ArgumentException()
                    End If

                    Array.Copy(source, src_n, dest, dst_n, copymask)
                    src_n += copymask
                    dst_n += copymask
                    ' These literals end the block; the result is the decoded length.
                    Return dst_n
                Else

                    ' Chunked copying may write up to 7 bytes past dst_i; the margins checked
                    ' above leave room for them, and the match that follows starts writing at
                    ' dst_i.
                    CopyBlocks(dest, source, src_n + copymask, src_n, dst_n)
                    src_n += copymask
                    ' Setting dst_n to dst_i, not to the chunked end, drops the overrun bytes from
                    ' the count.
                    dst_n = dst_i

                End If

                ' The 2-byte back-distance is read in machine byte order.
                v1 = BitConverter.ToUInt16(source, src_n)
                src_n += 2
                ' The match is read from the output itself, v1 bytes back, so a match longer than v1
                ' repeats the bytes it has just written. It must not start before the output.
                ofs = dst_n - CInt(v1)
                ' src is the output buffer under another name, so every match copy reads from and
                ' writes to dest.
                Dim src() As Byte = dest

                If did_copy AndAlso ofs < 0 Then _
    Throw New Exception()
                ' The match length is extended the same way, but each extension byte must leave at
                ' least 5 input bytes, otherwise the exception is caught and a negative value is
                ' returned.
                copymask = copy And 15
                If copymask = 15 Then
                    Do
                        t1 = source(src_n)
                        src_n += 1
                        If src_n > srcEnd - 5 Then _
Throw New Exception()
                        copymask += t1
                    Loop While t1 = 255
                    If is_first_time Then
                        If dst_n + copymask < dst_n Then Throw New OverflowException()
                    End If
                End If
                ' The minimum match length of 4 is added after the extension bytes, so a low
                ' nibble of 2 gives 6 bytes.
                copymask = copymask + 4
                dst_i = dst_n + copymask
                ' When the distance is under 8, source and target overlap inside one 8-byte copy,
                ' so the first four bytes are copied singly; a distance of 1 then repeats the
                ' preceding byte.
                If v1 < 8 Then

                    lp = lempel_offset(v1)
                    dest(dst_n) = src(ofs)
                    dest(dst_n + 1) = src(ofs + 1)
                    dest(dst_n + 2) = src(ofs + 2)
                    dest(dst_n + 3) = src(ofs + 3)
                    ofs += lempel(v1)
                    Array.Copy(src, ofs, dest, dst_n + 4, 4)
                    ofs -= lp
                Else
                    ' With a distance of 8 or more, the 8-byte source range ends before the target
                    ' begins, so one block copy is correct.
                    Array.Copy(src, ofs, dest, dst_n, 8)
                    ofs += 8
                End If
                ' dst_n moves 8 even for a 4-byte match; dst_i still holds the true end and is
                ' restored below.
                dst_n += 8

                ' Near the end of the output, chunks are copied only up to dstEnd - 7 and the rest
                ' byte by byte, so nothing is written past dstEnd; a match ending within 5 bytes
                ' of the end is rejected.
                If dst_i > dstEnd - 12 Then
                    lpos = dstEnd - 7
                    If dst_i > dstEnd - 5 Then _
                        Throw New Exception()

                    If dst_n < lpos Then
                        CopyBlocks(dest, src, ofs + lpos - dst_n, ofs, dst_n)
                        ofs += lpos - dst_n
                        dst_n = lpos
                    End If
                    While dst_n < dst_i
                        dest(dst_n) = src(ofs)
                        ofs += 1
                        dst_n += 1
                    End While
                Else
                    ' Copies output bytes 8 to 15 of the match, then chunks from 16 on when the
                    ' length exceeds 16; a 20-byte match copies one more chunk covering 16 to 23.
                    Array.Copy(src, ofs, dest, dst_n, 8)
                    If copymask > 16 Then
                        CopyBlocks(dest, src, ofs + dst_i - dst_n, ofs + 8, dst_n + 8)
                    End If

                End If
                ' The real end of the match replaces any chunk overrun before the next token is
                ' read.
                dst_n = dst_i

            End While
        Catch
            ' Out-of-range indexing from truncated input also lands here, so callers see only a
            ' negative value, never an exception.
            Return -src_n - 1
        End Try
    End Function

    Private NotInheritable Class ImageHeader
        Friend Major As Int64
        Friend Minor As Int64
        Friend Channels As Int64
        Friend Kind As Int64
        Private BonusType As Int64
        Private ChecksumType As Int64
        Private CompressionType As Int64
        Private FlagBits As Byte
        Private DataBlockSize As Int64
        Private BonusLength As Int64
        Private MaxBlockId As Int64
        Private Padding As Int64
        ''' <summary>
        ''' Both arrays start empty rather than Nothing, so ToString and callers can loop over them
        ''' without a null check.
        ''' </summary>
        Friend Entries(-1) As PacketProcessor.SlotBlock
        Friend Payload(-1) As Byte

        ''' <summary>
        ''' Reads fixed bytes 0 to 31, checks them against set ranges and returns Nothing on any
        ''' failure; data must reach 64 + 128 per pointer record, and 192 + bonuslen when a bonus is
        ''' present.
        ''' </summary>
        Public Shared Function Parse(ByVal data As Byte()) As PacketProcessor.ImageHeader
            Dim parsed As New PacketProcessor.ImageHeader()
            Dim type As Byte = data(0)
            Dim indblkshift As Byte = data(1)
            Dim nlevels As Byte = data(2)
            Dim nblkptr As Byte = data(3)
            Dim bonustype As Byte = data(4)
            Dim checksum As Byte = data(5)
            Dim compress As Byte = data(6)
            Dim flags As Byte = data(7)
            Dim datablkszsec As Int64 = BitConverter.ToUInt16(data, 8)
            Dim bonuslen As Int64 = BitConverter.ToUInt16(data, 10)
            Dim maxblkid As Int64 = BitConverter.ToInt64(data, 16)
            Dim pad2_0 As Int64
            pad2_0 = BitConverter.ToInt64(data, 24)

            ' These ranges reject random bytes early; for example, indblkshift must lie between 9
            ' and 32.
            If type > 100 Then Return Nothing
            If indblkshift > 32 Then Return Nothing
            If indblkshift < 9 Then Return Nothing
            If nlevels > 6 Then Return Nothing
            ' Only nblkptr values 1 and 3 are parsed; every other value drops to the final Return
            ' Nothing.
            Select Case nblkptr
                Case 1, 3
                    If bonustype > 100 Then Return Nothing
                    If bonuslen > 320 Then Return Nothing
                    If datablkszsec = 0 Then Return Nothing
                    If datablkszsec > 4096 Then Return Nothing
                    If maxblkid < 0 Then Return Nothing
                    If pad2_0 < 0 Then Return Nothing
                    ' unallocated
                    If bonustype = 0 AndAlso bonuslen > 0 Then Return Nothing
                    ' Bonus type and bonus length must both be zero or both be nonzero.
                    If bonustype <> 0 AndAlso bonuslen = 0 Then Return Nothing
                    ' Major receives the type byte, Minor indblkshift, Channels nlevels and Kind
                    ' nblkptr.
                    parsed.Major = type
                    parsed.Minor = indblkshift
                    parsed.Channels = nlevels
                    parsed.Kind = nblkptr
                    parsed.BonusType = bonustype
                    parsed.ChecksumType = checksum
                    parsed.CompressionType = compress
                    parsed.FlagBits = flags
                    parsed.MaxBlockId = maxblkid
                    parsed.Padding = pad2_0
                    parsed.DataBlockSize = datablkszsec
                    parsed.BonusLength = bonuslen

                    ' read block pointers:
                    ReDim parsed.Entries(-1)
                    ' Each 128-byte pointer record starting at offset 64 is kept only if some byte
                    ' is nonzero, so nblkptr 3 with an all-zero middle record yields two entries.
                    For ix As Integer = 0 To nblkptr - 1
                        Dim allZero As Boolean
                        allZero = True
                        For iy As Integer = 0 To 128 - 1

                            If data(64 + ix * 128 + iy) <> 0 Then
                                allZero = False
                            End If

                        Next

                        If Not allZero Then
                            Dim ln = parsed.Entries.Length
                            ' The array grows by one element for each record kept.
                            ReDim Preserve parsed.Entries(ln)
                            parsed.Entries(ln) = New PacketProcessor.SlotBlock(data, 64 + ix * 128)
                        End If
                    Next
                    ' The bonus is always copied from offset 192 whatever nblkptr is; bonuslen 320
                    ' takes bytes 192 to 511.
                    If bonuslen > 0 Then
                        ReDim parsed.Payload(bonuslen - 1)
                        Array.Copy(data, 192, parsed.Payload, 0, bonuslen)

                    End If
                    Return parsed

            End Select

            Return Nothing

        End Function

        ''' <summary>
        ''' Major and BonusType are shown through GetTypeName, and each kept pointer record follows
        ''' on its own line after a carriage return.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim result As String = "dnode_t(" _
            + " Major:{0}" _
            + " Minor:{1}" _
            + " Channels:{2}" _
            + " Kind:{3}" _
            + " BonusType:{4}" _
            + " CompressionType:{5}" _
            + " DataBlockSize:{6}" _
            + " BonusLength:{7}" _
            + " MaxBlockId:{8}" _
            + " Padding:{9})"

            result = String.Format(result, PacketProcessor.GetTypeName(Major), Minor, Channels, Kind _
                                   , PacketProcessor.GetTypeName(BonusType), CompressionType, DataBlockSize, BonusLength, MaxBlockId, Padding)

            For Each bp As SlotBlock In Entries
                result += Chr(13) & bp.ToString()
            Next
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Reads sixteen 64-bit words from bytes 0 to 127 and a pointer record from bytes 128 to 255,
    ''' so data needs at least 256 bytes.
    ''' </summary>
    Private NotInheritable Class Footer
        Private Header As Int64
        Private Word08 As Int64
        Private Word16 As Int64
        Private Word24 As Int64
        Private Word32 As Int64
        Private Word40 As Int64
        Private Word48 As Int64
        Private Word56 As Int64
        Private Word64 As Int64
        Private Word72 As Int64
        Friend Total As Int64
        Friend Checksum As Int64
        Private Word96 As Int64
        Private Word104 As Int64
        Private Word112 As Int64
        Private Word120 As Int64
        Friend Trailer As SlotBlock

        ''' <summary>
        ''' No field is checked; too short an array makes BitConverter or the SlotBlock copy throw.
        ''' </summary>
        Public Shared Function Parse(ByVal data As Byte()) As Footer
            Dim parsed As New Footer()
            parsed.Header = BitConverter.ToInt64(data, 0)
            parsed.Word08 = BitConverter.ToInt64(data, 8)
            parsed.Word16 = BitConverter.ToInt64(data, 16)
            parsed.Word24 = BitConverter.ToInt64(data, 24)
            parsed.Word32 = BitConverter.ToInt64(data, 32)
            parsed.Word40 = BitConverter.ToInt64(data, 40)
            parsed.Word48 = BitConverter.ToInt64(data, 48)
            parsed.Word56 = BitConverter.ToInt64(data, 56)
            parsed.Word64 = BitConverter.ToInt64(data, 64)
            parsed.Word72 = BitConverter.ToInt64(data, 72)
            parsed.Total = BitConverter.ToInt64(data, 80)
            parsed.Checksum = BitConverter.ToInt64(data, 88)
            parsed.Word96 = BitConverter.ToInt64(data, 96)
            parsed.Word104 = BitConverter.ToInt64(data, 104)
            parsed.Word112 = BitConverter.ToInt64(data, 112)
            parsed.Word120 = BitConverter.ToInt64(data, 120)
            parsed.Trailer = New SlotBlock(data, 128)

            Return parsed

        End Function

        ''' <summary>
        ''' Only part of the words are printed, with the trailing pointer record on the next line.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim result As String = "objset_phys_t" _
            + " Header:{0}" _
            + " Word40:{1}" _
            + " Word72:{2}" _
            + " Total:{3}" _
            + " Checksum:{4}" _
            + " Word96:{5}" _
            + " Word104:{6}" _
            + " Word112:{7}"

            result = String.Format(result, Header, Word40, Word72, Total, Checksum, Word96, Word104, Word112)
            result = result & Chr(13) & Trailer.ToString
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Reads a 128-byte pointer record: three 16-byte slots at 0, 16 and 32, a packed word at 48, a
    ''' padding word at 80 and four checksum words at 96 to 127; offset + 128 must not pass the end
    ''' of data.
    ''' </summary>
    Private NotInheritable Class SlotBlock
        Friend Slots() As Slot = New Slot(2) {}
        Private ChecksumWords() As UInt64 = New UInt64(3) {}
        Private Padding As UInt64
        Private HexDump As String
        Private BigEndian As Boolean
        Friend Tier As Int64

        Friend Scale As Int64
        Private Reserved As Int64
        Friend Mode As Int64
        Private Fill As Int64
        Private Dedup As Int64

        Public Sub New(ByVal data As Byte(), ByVal offset As Int64)
            Dim b As Byte() = New Byte(127) {}
            ' The copied bytes serve only the hex dump kept for debugging.
            Array.Copy(data, offset, b, 0, b.Length)
            HexDump = DebugLog.DumpHex(b, False)

            For i As Integer = 0 To 2
                Slots(i) = New Slot(data, offset + (16 * i))
            Next

            For iy As Integer = 0 To 3
                ' Checksum words sit at offset + 96, 104, 112 and 120.
                ChecksumWords(iy) = BitConverter.ToUInt64(data, CInt(offset + 12 * 8 + iy * 8))
            Next

            Padding = BitConverter.ToUInt64(data, CInt(offset + 10 * 8))

            Dim u As UInt64 = BitConverter.ToUInt64(data, CInt(offset + 6 * 8))

            ' The top bit of the packed word alone sets BigEndian.
            BigEndian = (u And 9223372036854775808UL) <> 0

            ' Each field is taken by masking and then dividing by a power of two, which shifts it
            ' down to bit 0; u = 196610 (3 * 65536 + 2) gives Dedup 2 and Fill 3.
            Dedup = CLng(u And 65535UL)

            Fill = CLng((u And 4294901760UL) \ 65536UL)
            Mode = CLng((u And 1095216660480UL) \ 4294967296UL)
            Reserved = CLng((u And 280375465082880UL) \ 1099511627776UL)

            Scale = CLng((u And 71776119061217280UL) \ 281474976710656UL)

            Tier = CLng((u And 9151314442816847872UL) \ 72057594037927936UL)

        End Sub

        ''' <summary>
        ''' The "checksum" line prints Scale, and the "compress" line prints Mode through
        ''' GetCompressName; Tier and the checksum words are not printed.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim result As String = Chr(13)
            result += "  blkprop:" + Slots(0).ToString() + Chr(13)
            result += "  blkprop:" + Slots(1).ToString() + Chr(13)
            result += "  blkprop:" + Slots(2).ToString() + Chr(13)
            result += "  pad1:" + CStr(Padding) + Chr(13)
            result += "  big_endian:" + CStr(BigEndian) + Chr(13)
            result += "  fill:" + CStr(Fill) + Chr(13)
            result += "  dedup:" + CStr(Dedup) + Chr(13)
            result += "  checksum:" + CStr(Scale) + Chr(13)
            result += "  compress:" + GetCompressName(Mode) + Chr(13)
            Return result
        End Function

        ''' <summary>
        ''' 0 to 16 give "compression n"; anything else gives hex, so 31 gives "compression 0x1F".
        ''' </summary>
        Private Shared Function GetCompressName(ByVal value As Int64) As String
            Dim fmt As Int64
            fmt = value

            Select Case fmt
                Case 0
                    Return "compression 0"
                Case 1
                    Return "compression 1"
                Case 2
                    Return "compression 2"
                Case 3
                    Return "compression 3"
                Case 4
                    Return "compression 4"
                Case 5
                    Return "compression 5"
                Case 6
                    Return "compression 6"
                Case 7
                    Return "compression 7"
                Case 8
                    Return "compression 8"
                Case 9
                    Return "compression 9"
                Case 10
                    Return "compression 10"
                Case 11
                    Return "compression 11"
                Case 12
                    Return "compression 12"
                Case 13
                    Return "compression 13"
                Case 14
                    Return "compression 14"
                Case 15
                    Return "compression 15"
                Case 16
                    Return "compression 16"
            End Select

            Return "compression 0x" + value.ToString("X")
        End Function
    End Class

    ''' <summary>
    ''' Reads a 16-byte entry: the first word packs AllocSize, Grid and Vdev, and the second packs
    ''' IsFile and a raw position that becomes Offset.
    ''' </summary>
    Private NotInheritable Class Slot
        Private Vdev As Int64
        Private Grid As Int64
        Private AllocSize As Int64
        Private IsFile As Boolean
        Private Offset As Int64

        Public Sub New(ByVal data As Byte(), ByVal position As Int64)
            Dim u As UInt64 = BitConverter.ToUInt64(data, CInt(position))
            ' AllocSize comes from the masked low bits, Grid from the next bits via division, and
            ' Vdev from the upper 32 bits.
            AllocSize = CLng(u And 16777215UL)
            Grid = CLng((u And 4278190080UL) \ 16777216UL)
            Vdev = CLng(u \ 4294967296UL)

            u = BitConverter.ToUInt64(data, CInt(position + 8))
            IsFile = (u And 9223372036854775808UL) <> 0
            ' Offset is the raw position without the top bit, plus 8192, plus MinOffset read at
            ' this moment; a raw 4096 with MinOffset 0 gives 12288, and a sum beyond the Int64
            ' range makes Convert.ToInt64 throw OverflowException.
            Offset = Convert.ToInt64((u And 9223372036854775807UL) + (1024 * 8) + PacketProcessor.MinOffset)
        End Sub

        Friend Function GetIndex() As Int64
            Return Vdev
        End Function

        Friend Function GetGroup() As Int64
            Return Grid
        End Function

        ''' <summary>
        ''' Returns AllocSize, which callers use as a count of 512-byte units.
        ''' </summary>
        Friend Function GetPosition() As Int64
            Return AllocSize
        End Function

        Friend Function GetSign() As Boolean
            Return IsFile
        End Function

        ''' <summary>
        ''' Returns the computed Offset, which callers use as a byte address.
        ''' </summary>
        Friend Function GetTimestamp() As Int64
            Return Offset
        End Function

        ''' <summary>
        ''' The address column is recomputed from the current MinOffset, so it can differ from the
        ''' offset column if MinOffset changed after this slot was built.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("vdev:{0}   offset:{1}   grid:{2}   isFile:{3}   asize:{4}   address:{5}", GetIndex(), GetTimestamp(), GetGroup(), GetSign(), GetPosition(), (MinOffset + 1024 * 8))
        End Function

        Friend Function ReadPayload() As Byte()
            Dim flag As AppInfo.SectorBuffer = Nothing
            ' Reads AllocSize * 512 bytes starting at Offset; AllocSize 8 reads 4096 bytes, and
            ' CInt throws if the product exceeds the Int32 range.
            Return GlobalState.ActiveHost.ReadBytes(GetTimestamp(), 0, CInt(GetPosition() * 512), flag)
        End Function
    End Class
End Class
