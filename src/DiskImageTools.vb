' Reads records from a disk image and gets from them what is needed to pull out a file's data.
' LocateFileEntry validates a record header with IsValidHeader, reads the record's sectors and
' repairs them with FixSectorTrailers. It then walks the record's entries, decodes one entry's run
' list with ParseRuns and fills an ExtractInfo. ReadSectorRange and DecompressLz read and unpack
' raw block data, and ReadFileInfo picks a name from directory entries. The explicit-layout
' classes are byte-exact overlays filled from these buffers.
Imports System.Runtime.InteropServices
Imports System.Text

Friend Module DiskImageTools

    ''' <summary>
    ''' Holds 2 to the powers 0 through 15; DecompressLz only indexes entries 4 through 12.
    ''' </summary>
    Private PowersOfTwo() As Integer = New Integer() {1, 2, 4, 8, 16, 32, 64, 128, 256, 512, 1024, 2048, 4096, 8192, 16384, 32768}

    Friend Function GetResourceText(ByVal ndxSource As Integer) As String
        Return StringTable.GetString(ndxSource)
    End Function

    ''' <summary>
    ''' The UShort at byte 4 gives the position of a two-byte-per-sector table, and the one at byte
    ''' 6 gives its entry count. The first entry is skipped and each later pair is written over the
    ''' last two bytes of one 512-byte sector. Any exception is swallowed, leaving buff partly or
    ''' wholly unchanged.
    ''' </summary>
    Friend Sub FixSectorTrailers(ByRef buff() As Byte)
        Try
            Trace.Assert((buff.Length And 511) = 0)
            Dim fixupOffset As UShort = CType(BitConverter.ToUInt16(buff, 4) + 2, UShort)
            Dim fixupCount As UShort = CType(BitConverter.ToUInt16(buff, 6) - 1, UShort)
            ' Caps the pairs at the number of whole sectors so writes stay inside buff. With
            ' offset field 48, count field 3 and 1024 bytes, bytes 50–51 go to 510–511 and 52–53
            ' go to 1022–1023.
            fixupCount = CType(Math.Min(fixupCount, buff.Length \ 512), UShort)
            Dim num As Integer = 0
            Dim num2 As Integer = fixupCount - 1
            For i As Integer = num To num2
                buff(512 * i + 510) = buff(CInt(fixupOffset + 2 * i + 0))
                buff(512 * i + 511) = buff(CInt(fixupOffset + 2 * i + 1))
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' recordSectors is written only once the revision check passes, and it keeps its value even
    ''' when a later check fails. Callers must use it only on a True result.
    ''' </summary>
    Friend Function IsValidHeader(ByVal header As ImageHeader, ByRef recordSectors As Integer) As Boolean
        If header.Revision < 48 OrElse header.Revision > 510 Then
            Return False
        End If
        recordSectors = CType(header.BlockCount - 1, Integer)
        ' BlockCount counts one more than the record's sectors. For example, BlockCount 3 gives 2
        ' sectors, so TotalBytes must be exactly 1024 and UsedBytes must lie between 16 and 1024,
        ' above TableStart.
        If recordSectors > 128 OrElse recordSectors <= 0 OrElse recordSectors * 512L <> header.TotalBytes OrElse header.TableStart >= header.UsedBytes OrElse header.UsedBytes > header.TotalBytes OrElse header.UsedBytes < 16 OrElse header.TotalBytes = 0 OrElse header.UsedBytes = 0 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Each entry starts with a byte whose low nibble is the length's byte count and whose high
    ''' nibble is the offset's byte count. Both values are little-endian and signed. Parsing stops
    ''' at a zero byte, a nibble above 8, a negative running offset, or an index past the end; any
    ''' runs added before that stay in head.
    ''' </summary>
    Friend Sub ParseRuns(ByVal attr() As Byte, ByVal head As List(Of Run))
        Dim num, num2, num3 As Integer
        Dim num5 As Long = 0L
        num = 0
        Try
            While num <= UBound(attr)
                Dim b As Integer = CInt(attr(num))
                If b = 0 Then
                    Exit Sub
                End If
                ' Header 33 gives one length byte and two offset bytes. For the bytes 33, 24, 52,
                ' 86, the length is 24 and the offset is 86*256+52 = 22068, and the next entry
                ' starts 4 bytes on.
                num2 = b \ 16
                num3 = b Mod 16
                If num2 > 8 Or num3 > 8 Then
                    Exit Sub
                End If
                Dim offsetBytes As Byte() = New Byte(7) {}
                Dim lengthBytes As Byte() = New Byte(7) {}
                For i As Integer = 1 To num3
                    lengthBytes(i - 1) = attr(CInt((num + i)))
                Next
                ' A top bit set in the last length byte sign-extends the value by filling the
                ' upper bytes with 255.
                If attr(CInt((num + num3))) > 127 Then
                    For j As Integer = num3 To 7
                        lengthBytes(j) = 255
                    Next
                End If
                For k As Integer = 1 To num2
                    offsetBytes(k - 1) = attr(CInt((num + num3 + k)))
                Next
                If num2 > 0 AndAlso CInt(attr(CInt(num + num2 + num3))) > 127 Then
                    For l As Integer = num2 To 7
                        offsetBytes(l) = 255
                    Next
                End If
                Dim num6 As Long = BitConverter.ToInt64(lengthBytes, 0)
                Dim num7 As Long = BitConverter.ToInt64(offsetBytes, 0)
                ' Each offset is relative to the previous run's offset, so RunningTotal is the
                ' absolute position.
                num5 += num7
                If num5 < 0L Then
                    Exit Sub
                End If
                Dim item As Run = New Run()
                item.Span = num6
                item.RunningTotal = num5
                ' A run with no offset bytes adds nothing to the total and is flagged raw, so
                ' LocateFileEntry leaves it out of the data length.
                item.IsRaw = (num2 = 0)
                head.Add(item)
                num = num + num2 + num3 + 1
            End While
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Appends NameLength UTF-16 characters from buffer into the caller's reusable builder. A zero
    ''' length leaves every output untouched. A Method value above 3 leaves the kind at its default,
    ''' the lowest class.
    ''' </summary>
    Friend Sub ReadFileInfo(ByVal buffer As Byte(), ByVal nameEntry As DirectoryEntry, ByVal name As StringBuilder, ByVal header As ImageHeader, ByVal entryOffset As Integer, ByRef nameKind As SegmentKind, ByRef fileName As String, ByRef parentReference As Long)
        Dim num As UShort = nameEntry.NameLength
        If num = 0 Then
            Exit Sub
        End If
        name.Remove(0, name.Length)
        For i As UShort = 0 To num - 1
            ' The UTF-16 name follows the 66-byte fixed part of the entry at entryOffset. Reading
            ' stops before UsedBytes.
            Dim num2 As UInteger = CType(entryOffset + 66 + i * 2, UInteger)
            If num2 >= CLng(header.UsedBytes) - 1L Then
                Exit For
            End If
            name.Append(ChrW(BitConverter.ToUInt16(buffer, CInt(num2))))
        Next
        Dim num3 As SegmentKind
        Select Case nameEntry.Method
            Case 0
                num3 = SegmentKind.FILE_NAME_POSIX
            Case 1
                num3 = SegmentKind.FILE_NAME_NTFS
            Case 2
                num3 = SegmentKind.FILE_NAME_DOS
            Case 3
                num3 = SegmentKind.FILE_NAME_DOS_AND_NTFS
        End Select
        ' A name replaces the current one only if its class is at least as high as nameKind, so an
        ' equal class takes the later entry.
        If num3 < nameKind Then
            Exit Sub
        End If
        fileName = name.ToString()
        nameKind = num3
        parentReference = CLng(nameEntry.GetStartOffset())
    End Sub

    ''' <summary>
    ''' Returns Nothing for a bad header, a bad run list or a zero size. The result comes from the
    ''' first type-128 entry that passes all checks, and entries that fail a check are skipped.
    ''' </summary>
    Friend Function LocateFileEntry(ByVal head As Byte(), ByVal stub As AppInfo.Disk, ByVal recordSector As Long) As ExtractInfo
        Dim num As Integer
        Dim num2, num5 As UInteger
        Dim result As ExtractInfo = New ExtractInfo()
        Dim header As ImageHeader = New ImageHeader()
        Dim record As EntryRecord = New EntryRecord()
        AppState.ReadStruct(head, 0UI, CType(Marshal.SizeOf(header), UInteger), header)
        If Not IsValidHeader(header, num) Then
            Return Nothing
        End If
        ' The record is read as num whole 512-byte sectors starting at recordSector, then its
        ' sector trailers are restored before any entry is parsed.
        Dim sectors As Byte() = stub.ReadBytes(recordSector, 0, num * 512, Nothing)
        FixSectorTrailers(sectors)
        num2 = header.TableStart
        While True
            ' Each entry begins with a UInt32 type and a UInt32 length, so at least 8 bytes must
            ' remain before UsedBytes.
            If num2 >= CLng(header.UsedBytes) - 8L Then
                Exit While
            End If
            Dim value As Long
            Dim runData As Byte()
            Dim num4 As UInteger = BitConverter.ToUInt32(sectors, CInt(num2))
            ' An all-ones type, a zero length, a length under 14, or an entry reaching UsedBytes
            ' ends the walk.
            If num4 = UInteger.MaxValue Then
                Exit While
            End If
            num5 = BitConverter.ToUInt32(sectors, CInt(num2 + 4L))
            If num5 = 0 Then
                Exit While
            End If
            Try
                If num2 + num5 >= header.UsedBytes Then
                    Exit While
                End If
            Catch ex As Exception
                Exit While
            End Try
            If num5 < 14 Then
                Exit While
            End If
            Try
                If num4 <> 128UI Then
                    Continue While
                End If
                ' The byte after the length decides for the first type-128 entry: if it is zero,
                ' no run list is read at all.
                If sectors(CInt(num2 + 8L)) = 0 Then
                    Return Nothing
                End If
                If num5 < Marshal.SizeOf(record) Then
                    Exit While
                End If
                AppState.ReadStruct(sectors, num2, CType(Marshal.SizeOf(record), UInteger), record)
                ' record.Offset is where the run list starts inside the entry, so the list is the
                ' bytes from there to the entry's end.
                If record.Offset >= num5 Then
                    Continue While
                End If
                ' RawSize is unsigned, so this skips entries whose RawSize is 0 while the header's
                ' packed count is also 0.
                If record.RawSize <= 0 And header.GetPackedCount() = 0L Then
                    Continue While
                End If
                Dim num7 As Integer = CInt(num2 + record.Offset)
                Dim num8 As Integer = CInt(num5 - record.Offset)
                runData = New Byte(num8 - 1) {}
                Array.Copy(sectors, num7, runData, 0, runData.Length)
                Dim runs As List(Of Run) = New List(Of Run)()
                ParseRuns(runData, runs)
                If runs.Count = 0 Then
                    Return Nothing
                End If
                value = 0L
                For j As Integer = 0 To runs.Count - 1
                    If Not runs(j).IsRaw Then
                        value += runs(j).Span
                    End If
                Next
                If value = 0L Then
                    Return Nothing
                End If
                Try
                    ' Divides the packed size by the number of non-raw run units and by 512. For
                    ' example, PackedSize 1048576 over 8 units gives 131072, then 256.
                    result.DecodedBlocks = CLng(record.PackedSize) \ value \ 512L
                Catch ex As OverflowException
                    Return Nothing
                End Try
                If result.DecodedBlocks = 0L Then
                    Return Nothing
                End If
                result.DataLength = value
                result.FirstOffset = runs(0).RunningTotal
                result.RawSize = CLng(record.RawSize)
                Return result
            Finally
                ' Runs on every path out of the Try, including Continue While, so each skipped
                ' entry still advances to the next one.
                num2 += num5
            End Try
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' sectors is a byte count: the result holds that many bytes taken from offset nstart. If any
    ''' block fails to read, the all-zero result is returned.
    ''' </summary>
    Friend Function ReadSectorRange(ByVal start As Long, ByVal nstart As Long, ByVal sectors As Long) As Byte()
        Dim result As Byte() = New Byte(CType(sectors - 1L, Integer)) {}
        Dim num As Long = nstart + sectors
        ' Rounds the end up to whole 512-byte blocks. For example, nstart 700 and sectors 400 end
        ' at 1100, so 3 blocks are read.
        Dim num2 As Long = num \ 512L
        If num Mod 512L <> 0L Then
            num2 += 1L
        End If
        Dim sectors2 As Byte() = New Byte(CType(num2 * 512L - 1L, Integer)) {}
        Dim block As AppInfo.SectorBuffer = AppInfo.EmptyBuffer
        Dim num3 As Long = 0L
        While num3 <= num2 - 1L
            If Not GlobalState.ActiveHost.TryReadBlock(start + num3, block) Then
                Return result
            End If
            Array.Copy(block.Data, 0L, sectors2, num3 * 512L, 512L)
            num3 += 1L
        End While
        ' The repair reads its table from bytes 4–7 of the first block, so start should be the
        ' first block of a record.
        FixSectorTrailers(sectors2)
        Array.Copy(sectors2, nstart, result, 0L, sectors)
        Return result
    End Function

    ''' <summary>
    ''' The input is a series of chunks, each producing up to 4096 output bytes. Output stops at
    ''' cbAlloc, and any exception ends decoding silently with the output produced so far kept.
    ''' </summary>
    Friend Sub DecompressLz(ByRef packed As Byte(), ByRef unpacked As Byte(), ByVal cbAlloc As Integer)
        Dim num2 As Integer
        Try
            Trace.Assert(cbAlloc <= unpacked.Length)
            Array.Clear(unpacked, 0, unpacked.Length)
            Dim num As Integer = 0
            num2 = 0
            Do While num < cbAlloc
                ' The low 12 bits of the chunk header plus 1 give the chunk's packed length. For
                ' example, 4387 gives 291 + 1 = 292.
                Dim num3 As Integer = CType(CType(BitConverter.ToUInt16(packed, num2) Mod 4096.0 + 1.0, UShort), Integer)
                num2 += 2
                ' A full 4096-byte length marks a stored chunk that is copied without flag bytes.
                If num3 = 4096 Then
                    For i As Integer = 0 To num3 - 1
                        unpacked(num) = packed(num2)
                        num += 1
                        num2 += 1
                    Next
                Else
                    Dim num4 As Integer = num2 + num3
                    Dim num5 As Integer = num + 4096
                    Dim num6 As Integer = num
                    While num2 < num4
                        Dim b As Byte = packed(num2)
                        num2 += 1
                        For j As Integer = 1 To 8
                            ' Once this chunk has produced 4096 bytes, the remaining flag bits are
                            ' dropped and the next chunk header is read at the current packed
                            ' position.
                            If num >= num5 Then
                                Continue Do
                            End If
                            Dim flag As Boolean = (CInt(b) And 1) <> 0
                            b = CType(b \ 2, Byte)
                            If flag Then
                                ' The split between length bits and offset bits depends on how far
                                ' into the chunk the output is. num8 starts at 12 and loses one
                                ' bit for each halving needed to bring the distance below 16,
                                ' which keeps it between 4 and 12.
                                Dim num7 As Integer = num - num6 - 1
                                Dim num8 As Integer = 12
                                While num7 >= 16
                                    num7 \= 2
                                    num8 -= 1
                                End While
                                Dim token As UShort = BitConverter.ToUInt16(packed, num2)
                                ' At chunk position 100 the distance is 99, which halves three
                                ' times, so num8 is 9. A token of 4613 then copies 4613 mod 512 +
                                ' 3 = 8 bytes starting 4613\512 + 1 = 10 bytes back.
                                Dim num9 As Integer = token Mod PowersOfTwo(num8) + 3
                                Dim num10 As Integer = -token \ PowersOfTwo(num8) - 1
                                Dim num11 As Integer = num + num10
                                For k As Integer = 0 To num9 - 1
                                    unpacked(num) = unpacked(num11)
                                    num += 1
                                    num11 += 1
                                Next
                                num2 += 2
                            Else
                                unpacked(num) = packed(num2)
                                num += 1
                                num2 += 1
                            End If
                        Next
                    End While
                End If
            Loop
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Pack 1 with explicit offsets lets each field overlay the matching bytes of a buffer exactly.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Friend NotInheritable Class VolumeHeader
        <FieldOffset(0)> Friend Magic As UInteger
        <FieldOffset(4)> Friend Flags As UShort
        <FieldOffset(6)> Friend Revision As UShort
        <FieldOffset(8)> Friend Serial As ULong
        <FieldOffset(16)> Friend Reserved As ULong
        <FieldOffset(24)> Friend EntryCount As UInteger
        <FieldOffset(28)> Friend TableSize As UInteger
        <FieldOffset(32)> Friend Checksum As UInteger
        <FieldOffset(36)> Private Unused As UInteger

        ''' <summary>
        ''' Checksum is stored but not checked here; only the magic value, revision, reserved field,
        ''' table size and entry count are tested.
        ''' </summary>
        Friend Function IsValid() As Boolean
            If Magic <> 1480871497UL Then
                Return False
            End If
            If Revision < 2 OrElse Revision > 64 Then
                Return False
            End If
            If Reserved <> 0 Then
                Return False
            End If
            If TableSize < 16 Then
                Return False
            End If
            If EntryCount < 4 OrElse EntryCount > 16384 Then
                Return False
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Fields at 0, 4 and 8 match the entry type, length and flag byte that LocateFileEntry reads
    ''' directly. Offset points to the run list within the entry.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Friend NotInheritable Class EntryRecord
        <FieldOffset(0)> Friend Id As UInteger
        <FieldOffset(4)> Friend Size As UInteger
        <FieldOffset(8)> Friend Kind As Byte
        <FieldOffset(9)> Friend Attributes As Byte
        <FieldOffset(10)> Private Padding1 As UShort
        <FieldOffset(12)> Friend Flags As UShort
        <FieldOffset(14)> Private Padding2 As UShort
        <FieldOffset(16)> Friend Created As ULong
        <FieldOffset(24)> Friend Modified As ULong
        ''' <summary>
        ''' An offset relative to the entry's start, compared against the entry length before use.
        ''' </summary>
        <FieldOffset(32)> Friend Offset As UShort
        <FieldOffset(34)> Friend Count As UShort
        <FieldOffset(36)> Friend Crc As UInteger
        <FieldOffset(40)> Friend PackedSize As ULong
        <FieldOffset(48)> Friend RawSize As ULong
    End Class

    ''' <summary>
    ''' One decoded run: Span is its length, RunningTotal the summed offset so far, and IsRaw marks
    ''' a run with no offset bytes.
    ''' </summary>
    Friend NotInheritable Class Run
        Friend RunningTotal As Long
        Friend Span As Long
        Friend IsRaw As Boolean
    End Class

    ''' <summary>
    ''' The field at offset 510 gives the overlay a size of at least 512 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Friend NotInheritable Class BootSector
        <FieldOffset(11)> Friend SectorBytes As UShort
        <FieldOffset(13)> Friend ClusterFactor As Byte
        <FieldOffset(14)> Private ReservedSectors As UShort
        <FieldOffset(21)> Private MediaType As Byte
        <FieldOffset(40)> Friend TotalSectors As Long
        <FieldOffset(48)> Friend MapSectors As Long
        <FieldOffset(56)> Private MirrorSectors As Long
        <FieldOffset(510)> Private BootSignature As UShort

        Friend Function IsValid() As Boolean
            If BootSignature <> 43605 Then
                Return False
            End If
            If SectorBytes Mod 512 <> 0 Then
                Return False
            End If
            If SectorBytes < 512 OrElse SectorBytes > 8192 Then
                Return False
            End If
            Select Case ClusterFactor
                Case 1, 2, 4, 8, 16, 32, 64, 128
                Case Else
                    Return False
            End Select
            If MediaType < 240 Then
                Return False
            End If
            If TotalSectors <= 0L Then
                Return False
            End If
            If MapSectors <= 0L Then
                Return False
            End If
            If MirrorSectors <= 0L Then
                Return False
            End If
            ' ClusterFactor is always a power of two from 1 to 128 here, so the divisions are safe
            ' from zero.
            If MapSectors > TotalSectors \ ClusterFactor Then
                Return False
            End If
            If MirrorSectors > TotalSectors \ ClusterFactor Then
                Return False
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The fixed part ends at byte 66, which is why ReadFileInfo reads the name from entryOffset +
    ''' 66.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Friend NotInheritable Class DirectoryEntry
        <FieldOffset(0)> Private Reference As ULong
        <FieldOffset(8)> Private Created As ULong
        <FieldOffset(16)> Private Modified As ULong
        <FieldOffset(24)> Private Changed As ULong
        <FieldOffset(32)> Private Accessed As ULong
        <FieldOffset(40)> Private AllocatedSize As ULong
        <FieldOffset(48)> Friend DataSize As ULong
        <FieldOffset(56)> Private FlagBits As UInteger
        <FieldOffset(60)> Private Extra As UInteger
        <FieldOffset(64)> Friend NameLength As Byte
        <FieldOffset(65)> Friend Method As Byte

        ''' <summary>
        ''' Keeps the low 48 bits of Reference and drops the top 16.
        ''' </summary>
        Friend Function GetStartOffset() As ULong
            Return Reference And 281474976710655UL
        End Function
    End Class

    ''' <summary>
    ''' Bytes 8–19 and 40–43 are not mapped.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Friend NotInheritable Class ImageHeader
        <FieldOffset(0)> Friend Signature As UInteger
        <FieldOffset(4)> Friend Revision As UShort
        <FieldOffset(6)> Friend BlockCount As UShort
        <FieldOffset(20)> Friend TableStart As UShort
        <FieldOffset(22)> Friend Flags As UShort
        <FieldOffset(24)> Friend UsedBytes As UInteger
        <FieldOffset(28)> Friend TotalBytes As UInteger
        <FieldOffset(32)> Private Reference As ULong
        <FieldOffset(44)> Friend Tail As UInteger

        Friend Function IsCompressed() As Boolean
            ' Integer division binds before Mod, so this tests bit 1 of Flags.
            Return Flags \ 2 Mod 2 = 1
        End Function

        ''' <summary>
        ''' Uses only the low 32 bits of Reference.
        ''' </summary>
        Friend Function GetPackedCount() As Long
            Return CLng(Reference And 4294967295UL)
        End Function
    End Class

    ''' <summary>
    ''' Uses the same first nine bytes as EntryRecord: a tag, a length and a format byte.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit, Pack:=1)> _
    Friend NotInheritable Class CatalogHeader
        <FieldOffset(0)> Friend Tag As UInteger
        <FieldOffset(4)> Friend Length As UInteger
        <FieldOffset(8)> Friend Format As Byte
        <FieldOffset(9)> Friend Mode As Byte
        <FieldOffset(10)> Private Padding1 As UShort
        <FieldOffset(12)> Friend Depth As UShort
        <FieldOffset(14)> Private Padding2 As UShort
        <FieldOffset(16)> Friend Address As UInteger
        <FieldOffset(20)> Friend Index As UShort
    End Class

    ''' <summary>Name space of an NTFS file name, as stored in the entry.</summary>
    Friend Enum SegmentKind
        FILE_NAME_POSIX = 0
        FILE_NAME_NTFS = 1
        FILE_NAME_DOS = 2
        FILE_NAME_DOS_AND_NTFS = 3
    End Enum

    ''' <summary>
    ''' Filled only by LocateFileEntry on success. DecodedBlocks is always nonzero and FirstOffset
    ''' is the absolute offset of the first run.
    ''' </summary>
    Friend NotInheritable Class ExtractInfo
        Friend FirstOffset As Long
        Friend DecodedBlocks As Long
        Friend DataLength As Long
        Friend RawSize As Long
    End Class

End Module
