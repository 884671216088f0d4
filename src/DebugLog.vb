' Writes an optional diagnostic trace to a file named on the command line. EnableFromCommandLine
' must run first: it opens an auto-flushing Unicode writer and sets the enabled flag, and until
' then every write routine returns at once. WriteLine stamps each line with the time and thread
' and writes it under a shared lock. The formatted, exception and list writers build on WriteLine.
' The hex helpers return text rather than writing it, and their force flag lets callers get a dump
' while tracing is off. CloseLog clears the flag and closes the writer under the same lock.
Imports System.IO
Imports System.Threading

Friend Module DebugLog

    ''' <summary>
    ''' Guards both the writer and the enabled flag; every open, write and close goes through it.
    ''' </summary>
    Private mDebug_lock As New Object()
    Private mDebug_Enabled As Boolean = False
    Private mDebug_Out As StreamWriter = Nothing

    '
    ' Not crucial output to debug trace
    '
    Friend Sub WriteFormatted _
            ( _
                    ByVal format As String, _
                    ByVal arg0 As Object, _
                    ByVal arg1 As Object, _
                    ByVal arg2 As Object, _
                    ByVal arg3 As Object, _
                    ByVal arg4 As Object, _
                    ByVal arg5 As Object, _
                    ByVal arg6 As Object, _
                    ByVal arg7 As Object, _
                    ByVal arg8 As Object, _
                    ByVal arg9 As Object, _
                    ByVal arg10 As Object, _
                    ByVal arg11 As Object _
            )

        ' Checked before formatting, so disabled tracing skips the String.Format cost; unused
        ' placeholders are passed as Nothing.
        If Not mDebug_Enabled Then Exit Sub

        WriteLine _
            ( _
                String.Format _
                    ( _
                        format, _
                        arg0, arg1, arg2, arg3, arg4, arg5, _
                        arg6, arg7, arg8, arg9, arg10, arg11 _
                    ) _
            )
    End Sub

    '
    ' Not crucial output to debug trace
    '
    Friend Sub WriteLine(ByVal text As String)

        If Not mDebug_Enabled Then Exit Sub
        ' Empty text is dropped rather than written as a bare timestamp.
        If text = String.Empty Then Exit Sub

        Dim OutVar As String
        OutVar = String.Empty

        Dim Now As Date
        Now = DateAndTime.Now
        ' The prefix is day-of-year, then zero-padded hour, minute, second and millisecond. For
        ' example, 9:05:07.003 on day 45 from thread 1 gives "45:09:05:07:003 T:1] ".
        OutVar = Now.DayOfYear.ToString & ":" & Now.Hour.ToString("00") & ":" & Now.Minute.ToString("00")
        OutVar = OutVar & ":" & Now.Second.ToString("00") & ":" & Now.Millisecond.ToString("000")

        OutVar = _
            OutVar & _
            " T:" & _
            Thread.CurrentThread.ManagedThreadId.ToString & _
            "] "
        OutVar += text

        SyncLock mDebug_lock

            ' Rechecked inside the lock because CloseLog may have disabled tracing and closed the
            ' writer after the unlocked check above; writing then would hit a closed stream.
            If Not mDebug_Enabled Then
                Exit Sub
            End If

            Try
                mDebug_Out.WriteLine(OutVar)
            Catch
                '
                ' Do not crash the program just because debugging failed
                '
            End Try

        End SyncLock

    End Sub

    '
    ' Dump the exception to trace
    '
    Friend Sub WriteException(ByVal ex As Exception)

        If Not mDebug_Enabled Then Exit Sub

        WriteLine("========= EXCEPTION =========")

        WriteLine(ex.Message)
        ' Writes the outer message and stack trace first, then the first inner exception only;
        ' deeper inner exceptions are not followed.
        WriteLine(ex.StackTrace.ToString)

        If ex.InnerException IsNot Nothing Then
            WriteLine("===inner===")
            WriteLine(ex.InnerException.Message)
            WriteLine(ex.InnerException.StackTrace)
        End If

    End Sub

    '
    ' Start new debug trace - if process was given a debug switch
    '   with a file name on command line
    '
    Friend Sub EnableFromCommandLine()

        Dim DebugFile As String
        DebugFile = String.Empty

        Dim CmdLine As String
        For Each CmdLine In Environment.GetCommandLineArgs()
            ' The argument is lowercased before the switch is stripped, so the file name is
            ' lowercase too. For example, "/DEBUGTrace.log" opens "trace.log". Only the first
            ' matching argument is used.
            CmdLine = CmdLine.ToLower
            If Left(CmdLine, 6) = "/debug" _
                    Or _
                Left(CmdLine, 6) = "-debug" Then

                DebugFile = CmdLine.Remove(0, 6)
                Exit For
            End If
        Next

        If DebugFile = String.Empty Then Exit Sub

        SyncLock mDebug_lock

            Try
                ' False means overwrite, so each run replaces any earlier trace. AutoFlush keeps
                ' lines on disk even if the process ends without CloseLog. If opening fails,
                ' tracing simply stays off.
                mDebug_Out = New StreamWriter(DebugFile, False, System.Text.Encoding.Unicode)
                mDebug_Out.AutoFlush = True
                mDebug_Enabled = True
            Catch
                mDebug_Enabled = False
                mDebug_Out = Nothing
            End Try

        End SyncLock

    End Sub

    '
    ' Shutdown tracing
    '
    Friend Sub CloseLog()

        If Not mDebug_Enabled Then Exit Sub

        SyncLock mDebug_lock

            mDebug_Enabled = False
            mDebug_Out.Close()

        End SyncLock

    End Sub

    '
    ' Sends dump of a buffer to trace
    '
    ' buffer - buffer
    ' offset - offset of data
    ' size - size of data
    '
    Friend Function DumpRange _
            ( _
                    ByVal buffer() As Byte, _
                    ByVal offset As Integer, _
                    ByVal size As Integer, _
                    ByVal force As Boolean _
            ) As String

        If Not (mDebug_Enabled Or force) Then
            Return String.Empty
        End If

        ' Out-of-range requests give an empty string instead of throwing. For example, offset 4
        ' with size 8 on a 10-byte buffer fails because 12 > 10.
        If size <= 0 Then Return String.Empty
        If offset >= buffer.Length Then Return String.Empty
        If offset + size > buffer.Length Then Return String.Empty

        Dim data(size - 1) As Byte

        Array.Copy(buffer, offset, data, 0, size)

        Return DumpHex(data, force)
    End Function

    '
    ' Sends dump of a buffer to trace
    ' buffer - buffer
    '
    Friend Function DumpHex _
            ( _
                    ByVal buffer() As Byte, _
                    ByVal force As Boolean _
            ) As String

        If Not (mDebug_Enabled Or force) Then
            Return String.Empty
        End If

        ' Capacity is a rough guess of six characters per byte. The leading "h1" line marks the
        ' start of a dump.
        Dim Out As New System.Text.StringBuilder(6 * buffer.Length)
        Out.Append("h1" & vbLf)

        Dim size As Integer
        size = buffer.Length

        ' Rounds the length up to whole 16-byte rows. For example, 20 bytes become 32, giving two
        ' rows; the second shows 4 bytes and then 12 "- " placeholders.
        If size Mod 16 <> 0 Then
            size = (size \ 16 + 1) * 16
        End If

        Dim offset As Integer
        Dim x As Integer
        Dim y As Integer
        Dim [char] As Byte

        For y = 0 To (size \ 16) - 1
            offset = y * 16
            Out.Append(offset.ToString("X8"))
            Out.Append("  ")

            For x = 0 To 7
                If offset + x >= buffer.Length Then
                    Out.Append("- ")
                Else
                    Out.Append(buffer(offset + x).ToString("X2") & " ")
                End If
            Next
            Out.Append(" ")
            For x = 8 To 15
                If offset + x >= buffer.Length Then
                    Out.Append("- ")
                Else
                    Out.Append(buffer(offset + x).ToString("X2") & " ")
                End If
            Next
            Out.Append(" ")

            For x = 0 To 15
                [char] = 0
                If offset + x < buffer.Length Then
                    [char] = buffer(offset + x)
                End If

                ' Only printable ASCII (0x20 to 0x7F) is shown as characters. Everything else,
                ' including padding past the end, appears as a dot.
                If [char] > &H1F And [char] < &H80 Then
                    Out.Append(ChrW([char]))
                Else
                    Out.Append("."c)
                End If
            Next

            Out.Append(vbLf)
        Next
        Return Out.ToString
    End Function

    ''' <summary>
    ''' Unlike DumpHex this has no force flag. It always renders exactly 16 slots, so a 3-byte
    ''' buffer gives three hex pairs followed by thirteen "--" pairs. Bytes beyond the 16th are
    ''' ignored, and Trim removes the leading space.
    ''' </summary>
    Friend Function FormatHexRow(ByVal buffer() As Byte) As String

        If Not mDebug_Enabled Then Return String.Empty

        Dim Out As String
        Out = String.Empty

        Dim x As Integer
        For x = 0 To 15
            Out = Out + " "
            If x <= UBound(buffer) Then
                Out = Out + buffer(x).ToString("X2")
            Else
                Out = Out + "--"
            End If
        Next

        Return Out.Trim
    End Function

    '
    ' Dumps a list to debug trace
    '
    Friend Sub WriteList _
            ( _
                    ByVal items As List(Of String), _
                    ByVal title As String _
            )

        ' The title is wrapped in open and close marker lines so a list can be picked out of the
        ' trace.
        WriteFormatted("---O--- {0}", title, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Dim x As Integer
        For x = 0 To items.Count - 1
            WriteLine(items(x))
        Next

        WriteFormatted("---C--- {0}", title, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

    End Sub

End Module
