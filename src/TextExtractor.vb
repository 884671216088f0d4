Partial Friend Module TextExtractor
    ' Extracts the text of a MS Word document (97-2003 only).
    Friend Function Identity(ByVal text As String) As String
        ' Returns its argument unchanged.
        Return text
    End Function

    Friend Function ExtractText(ByVal fs As IO.MemoryStream) As String
        Dim charCode, i As Integer
        Dim n As Integer
        Dim s As System.Text.StringBuilder = New System.Text.StringBuilder

        'Parse the stream of bytes into a header object
        Dim wordTextHere As FileHeader
        Dim oleStorage As PackageReader.ArchiveStream
        Dim OLEreader As IO.BinaryReader = New IO.BinaryReader(fs)
        oleStorage = New PackageReader.ArchiveStream(OLEreader, String.Empty)

        If Not oleStorage Is Nothing Then
            wordTextHere = New FileHeader

            Dim errMsg As String = String.Empty
            ' Fills the header from offset 0 of the named stream. Marshal.SizeOf covers through
            ' the last field, 422 + 4 = 426 bytes. The same stream is read again below for the
            ' text bytes.
            AppState.ReadStruct(oleStorage.ReadStream(StringTable.GetString(-1732796158)), 0UI, _
                CType(System.Runtime.InteropServices.Marshal.SizeOf(wordTextHere), UInt32), wordTextHere)
            If Not wordTextHere.Validate(errMsg) Then _
                Return Identity(StringTable.GetString(-1732796050) & errMsg)

            'bit 9 of the flags selects the table stream
            Dim sLoc1TbleStrm As String = StringTable.GetString(-1732817002) & (CUShort(wordTextHere.Flags) \ 512 Mod 2).ToString(StringTable.GetString(-1732796093)) & StringTable.GetString(-1732795976)

            Dim wTbleStrmBytes() As Byte = oleStorage.ReadStream(sLoc1TbleStrm)
            ' A missing table stream or an offset past its end yields an empty result.
            If wTbleStrmBytes Is Nothing OrElse wordTextHere._directoryOffset >= CUInt(wTbleStrmBytes.Length) Then _
                Return s.ToString
            Dim idxLocOfPlcfTxt As Integer = CInt(wordTextHere._directoryOffset)

            ' Entries whose first byte is 1 are skipped. The next two bytes are their length,
            ' so each step moves 3 + that length.
            Do While idxLocOfPlcfTxt < wTbleStrmBytes.Length AndAlso wTbleStrmBytes(idxLocOfPlcfTxt) = 1
                idxLocOfPlcfTxt += 3 + BitConverter.ToUInt16(wTbleStrmBytes, idxLocOfPlcfTxt + 1)
            Loop
            ' At least one type byte plus the 4-byte length must remain.
            If idxLocOfPlcfTxt > wTbleStrmBytes.Length - 5 Then _
                Return s.ToString
            Dim pieceTableValue As UInt32 = BitConverter.ToUInt32(wTbleStrmBytes, idxLocOfPlcfTxt + 1)
            'the piece table has to lie entirely inside the table stream
            If pieceTableValue < 4UI OrElse CLng(pieceTableValue) > CLng(wTbleStrmBytes.Length) - (idxLocOfPlcfTxt + 5) Then _
                Return s.ToString

            ' n pieces take 4(n + 1) bytes of CPs plus 8n bytes of descriptors, 12n + 4 in all, so
            ' pieceTableValue 40 gives 3 pieces. The lower bound checked above keeps this subtraction from
            ' wrapping.
            Dim pieceCount As UInt32 = (pieceTableValue - 4UI) \ 12UI
            'After the CPs (4 bytes each) come the piece descriptors (8 bytes each)

            'Decode each piece descriptor
            Dim utf16Enc As New System.Text.UnicodeEncoding
            Dim ANSIenc As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
            Dim text As Text.StringBuilder = New Text.StringBuilder
            Dim wDocStrmBytes() As Byte = oleStorage.ReadStream(StringTable.GetString(-1732796158))
            For i = 0 To CInt(pieceCount) - 1
                Dim iFoffStart As Integer = BitConverter.ToInt32 _
                            (wTbleStrmBytes, idxLocOfPlcfTxt + 4 + 1 + i * 4)
                Dim iFoffFinish As Integer = BitConverter.ToInt32 _
                    (wTbleStrmBytes, idxLocOfPlcfTxt + 4 + 1 + (i + 1) * 4)  'is an exclusive endpoint

                'the piece descriptors are the 8 bytes after the last set of CPs
                Dim fcrLoc As Integer = idxLocOfPlcfTxt + 4 + 1 _
                    + (pieceCount + 1) * 4 + i * 8
                ' The file offset starts 2 bytes into each 8-byte descriptor.
                pieceTableValue = BitConverter.ToUInt32(wTbleStrmBytes, fcrLoc + 2)
                ' Bit 30 marks 8-bit text, decoded as code page 1252, at half the offset. Without
                ' it the bytes are read as UTF-16, two for each CP.
                Dim bIsCompressed As Boolean = (pieceTableValue And &H40000000UI) = &H40000000UI
                ' Descriptors with bit 31 set are skipped, so the masked offset below always fits
                ' a non-negative Integer.
                If (pieceTableValue And &H80000000UI) <> 0UI Then _
                    Continue For
                Dim iOffsetFc As Integer = CInt(pieceTableValue And &HBFFFFFFFUI)
                If bIsCompressed Then iOffsetFc \= 2

                ' The CP difference is the byte count of 8-bit text. Only sizes from 1 byte to
                ' just under 10 MiB that fit inside the document stream from the offset are
                ' copied.
                Dim bytSiz As Long = CLng(iFoffFinish) - CLng(iFoffStart)
                If Not bIsCompressed Then bytSiz *= 2
                If bytSiz > 0 And bytSiz < 1024 * 1024 * 10 AndAlso _
                    wDocStrmBytes IsNot Nothing AndAlso bytSiz <= CLng(wDocStrmBytes.Length) - iOffsetFc Then
                    Dim txtBytes(CInt(bytSiz) - 1) As Byte
                    Try
                        Array.Copy(wDocStrmBytes, iOffsetFc, txtBytes, 0, CInt(bytSiz))
                        If bIsCompressed Then
                            text.Append(ANSIenc.GetString(txtBytes))
                        Else
                            text.Append(utf16Enc.GetString(txtBytes))
                        End If
                    Catch ex As Exception
                        DebugLog.WriteException(ex)
                    End Try
                End If
            Next
            For n = 0 To text.Length - 1

                ' Codes 7, 10, 11 and 13 all become the same table string. Codes 0, 12, 14, 31 and
                ' any other code below space are dropped. 30 becomes a hyphen and 160 becomes a
                ' plain space.
                charCode = AscW(text(n))
                If charCode = 7 Then
                    s.Append(StringTable.GetString(-1732817141))
                ElseIf charCode = 11 Then
                    s.Append(StringTable.GetString(-1732817141))
                ElseIf charCode = 10 Then
                    s.Append(StringTable.GetString(-1732817141))
                ElseIf charCode = 13 Then
                    s.Append(StringTable.GetString(-1732817141))
                ElseIf charCode = 12 Then

                ElseIf charCode = 14 Then

                ElseIf charCode = 31 Then

                Else

                    If charCode = 45 _
                       Or (charCode = 30) Then

                        s.Append("-")

                    ElseIf charCode = 160 _
                        Or charCode = 32 Then

                        s.Append(" ")

                    ElseIf charCode = 0 Then

                    ElseIf text(n) > " "c Then

                        s.Append(text(n))

                    End If
                End If
            Next

        End If

        Return s.ToString
    End Function

    ' this class represents the header of a MS Word .doc file
    <System.Runtime.InteropServices.StructLayout( _
    System.Runtime.InteropServices.LayoutKind.Explicit, Pack:=1)> _
    Private NotInheritable Class FileHeader

        <System.Runtime.InteropServices.FieldOffset(0)> _
        Private _identifier As UInt16

        <System.Runtime.InteropServices.FieldOffset(2)> _
        Private _fibVersion As UInt16

        <System.Runtime.InteropServices.FieldOffset(4)> _
        Private _reserved As UInt16

        <System.Runtime.InteropServices.FieldOffset(10)> _
        Friend Flags As FileFlags

        <System.Runtime.InteropServices.FieldOffset(20)> _
        Private _extraWord As UInt16

        <System.Runtime.InteropServices.FieldOffset(24)> _
        Friend _fatOffset As Integer

        <System.Runtime.InteropServices.FieldOffset(28)> _
        Friend _fatSize As Integer

        <System.Runtime.InteropServices.FieldOffset(418)> _
        Friend _directoryOffset As UInt32

        <System.Runtime.InteropServices.FieldOffset(422)> _
        Friend _checksum As UInt32

        ''' <summary>
        ''' Exceptions here only carry a message. The first failing check wins, and the caller gets
        ''' False with errMsg set rather than an exception.
        ''' </summary>
        Friend Function Validate(ByRef errMsg As String) As Boolean

            Try

                ' &HA5EC is the identifier Word 97-2003 documents carry at offset 0.
                If _identifier <> &HA5EC Then _
                    Throw New Exception(StringTable.GetString(-1732796339))

                If (Flags And FileFlags.Encrypted) <> 0 Then _
                    Throw New Exception(StringTable.GetString(-1732796162))

                If _extraWord <> 0 Then _
                    Throw New Exception(StringTable.GetString(-1732796196))

                If (Flags And FileFlags.Complex) <> 0 Then _
                    Throw New Exception(StringTable.GetString(-1732796121))

                Return True

            Catch ex As Exception
                errMsg = ex.Message
                Return False
            End Try

        End Function

    End Class
End Module
