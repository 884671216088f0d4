' Finds and creates file system paths that do not clash with existing entries, using Win32 calls
' with the "\\?\" extended-length prefix. PathExists treats any file or directory as taken.
' GetUniquePath uses it to add a counter to a name until a free path turns up. EnsureDirectory
' creates a directory and moves on to numbered names when a file already holds the name, showing a
' message box if it finally fails.
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO

Module DirectoryHelpers

    ''' <summary>
    ''' Compared with the last Win32 error after CreateDirectory fails.
    ''' </summary>
    Friend AlreadyExistsError As Integer = &HB7
    Friend ProbeCount As Integer = 0
    Friend ProbeFailures As Integer = 0
    Friend ProbeStamp As Long = 0

    ''' <summary>
    ''' Splits at the last backslash: "a\b" gives head "a" and tail "\b", so the tail keeps the
    ''' separator. With no backslash, head is the whole value and tail is empty.
    ''' </summary>
    Private Sub SplitAtLastSeparator(ByVal value As String, ByRef head As String, ByRef tail As String)
        Dim position As Integer = value.LastIndexOf("\")

        If (position >= 0) Then
            head = value.Remove(position, Len(value) - position)
            tail = value.Substring(position)
        Else
            head = value
            tail = String.Empty
        End If
    End Sub

    Friend Function GetUniquePath(ByVal folder As String, ByVal name As String) As String
        Dim firstPath As String = folder & "\" & name
        Dim candidate As String = firstPath
        Dim counter As Integer = 1

        ' Counter values 1 to 999 are tried at most; the last candidate is returned even if it
        ' still exists.
        Do While PathExists(candidate) AndAlso counter < 1000
            Dim tail As String = String.Empty
            Dim head As String = String.Empty
            Call SplitAtLastSeparator(name, head, tail)
            ' Folder "C:\x" and name "report" give "C:\x\report - 1)", then "C:\x\report - 2)".
            candidate = folder & "\" & head & " - " & counter.ToString & ")" & tail
            counter += 1

        Loop

        Return candidate

    End Function

    Friend Function EnsureDirectory(ByVal path As String) As String

        Dim candidate As String = path
        Dim attempt As Integer = 0
        Dim exists As Boolean = False
        Dim lastError As Integer = 0

        Do
            ' Attempt 0 tries the path unchanged; attempt 3 tries path & " - 3)".
            If (attempt > 0) Then candidate = path & " - " & attempt.ToString & ")"
            DebugLog.WriteFormatted("ensuring pathExists [{0}] exists...", candidate, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            exists = System.IO.Directory.Exists(candidate)

            If Not exists Then
                Try
                    lastError = 0
                    ' The "\\?\" prefix lifts the usual path length limit but needs a full path.
                    If Not NativeFileMethods.CreateDirectory("\\?\" & candidate, IntPtr.Zero) Then
                        lastError = Marshal.GetLastWin32Error
                        DebugLog.WriteFormatted("lastError={0}", lastError, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        If lastError = AlreadyExistsError Then
                            Dim fileAttributes As UInteger = NativeFileMethods.GetFileAttributes("\\?\" & candidate)
                            ' An existing entry with the directory attribute counts as success; an
                            ' existing file, or a failed query (all bits set), keeps the error, so the
                            ' next numbered name is tried.
                            If fileAttributes <> UInteger.MaxValue AndAlso (fileAttributes And &H10UI) <> 0UI Then lastError = 0
                            DebugLog.WriteFormatted("fileAttributes={0} lastError={1}", fileAttributes, lastError, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                        End If
                    End If

                    ' True when the directory was created or a directory was already there.
                    exists = (lastError = 0)

                Catch ex As Exception
                    DebugLog.WriteFormatted("EXCEPTION: {0}", ex.Message, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                End Try
            End If

            attempt += 1
        Loop Until exists Or attempt > 99

        ' Callers must check for the empty string returned after a reported failure.
        If Not exists AndAlso lastError <> 0 Then
            System.Windows.Forms.MessageBox.Show(AppInstances.GetForms().MainForm, "Error creating directory '" & candidate & "': " & New System.ComponentModel.Win32Exception(lastError).Message, "Error", MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Return String.Empty
        Else
            Return candidate
        End If

    End Function


    Friend Function PathExists(ByVal path As String) As Boolean

        ' A trailing backslash is removed before the prefix is added. GetFileAttributes returns
        ' all bits set on failure, so any existing entry, file or directory, counts as present.
        If Right(path, 1) = "\" Then path = Left(path, path.Length - 1)
        path = "\\?\" & path
        Dim attributes As UInteger = NativeFileMethods.GetFileAttributes(path)
        Return (Not (UInteger.MaxValue = attributes))

    End Function

End Module
