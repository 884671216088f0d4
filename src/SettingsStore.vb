' Keeps two in-memory key/value stores, one per settings scope, read from and written back to
' scrambled binary files. Load must run first: it sets the file paths, creates empty stores and
' fills them from any existing files. Until Load has run, SetValue and GetValue only write a debug
' message. All access to the stores goes through one lock, and SaveAll writes both stores back,
' replacing their files.
Partial Friend Module SettingsStore
    Private _syncRoot As New Object
    Private _loaded As Boolean
    ''' <summary>
    ''' Holds one sorted list per scope; only the two scopes Load creates exist, so any other scope
    ''' fails on lookup.
    ''' </summary>
    Private _stores As New Dictionary(Of SettingsScope, SortedList)
    Private _changed As Boolean = False
    Private _firstPath As String = String.Empty
    Private _secondPath As String = String.Empty
    Friend Sub SetValue(ByVal key As String, ByVal scope As SettingsScope, ByVal value As Object)
        If Not _loaded Then
            DebugLog.WriteLine(StringTable.GetString(-1732814839))
            Return
        End If
        ' Lower-casing here and in GetValue makes keys ignore case: "Width" and "width" name the
        ' same entry.
        key = key.ToLower
        SyncLock _syncRoot
            _stores(scope)(key) = value
        End SyncLock
    End Sub
    Friend Function GetValue(ByVal key As String, ByVal scope As SettingsScope) As Object
        If Not _loaded Then
            DebugLog.WriteLine(StringTable.GetString(-1732814752))
            Return Nothing
        End If
        key = key.ToLower
        SyncLock _syncRoot
            ' A missing key returns Nothing rather than throwing.
            If Not _stores(scope).ContainsKey(key) Then
                Return Nothing
            Else
                Return _stores(scope)(key)
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' XORs each byte with a key that starts at &amp;HAB and rises by one per byte, wrapping at
    ''' 256: byte 0 with &amp;HAB, byte 1 with &amp;HAC, byte 85 with &amp;H00. Applying it twice
    ''' restores the data, so loading and saving share it.
    ''' </summary>
    Private Sub Scramble(ByRef data() As Byte)
        Dim key As Byte = &HAB
        For index As Integer = LBound(data) To UBound(data)
            data(index) = data(index) Xor key
            key = CByte((key + 1) Mod 256)
        Next
    End Sub
    Private Sub LoadStore(ByVal scope As SettingsScope, ByVal path As String)
        Try
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            ' Reads the whole file, unscrambles it and deserializes the sorted list. Any
            ' exception, such as one from an empty or damaged file, is swallowed and leaves the
            ' empty store that Load set.
            Dim file As IO.FileStream = New IO.FileStream(path, IO.FileMode.Open)
            Dim buffer As New IO.MemoryStream
            Dim data(CInt(file.Length - 1)) As Byte
            file.Read(data, 0, CInt(file.Length))
            file.Close()
            Scramble(data)
            buffer.Write(data, 0, data.Length)
            buffer.Seek(0, IO.SeekOrigin.Begin)
            _stores(scope) = DirectCast(formatter.Deserialize(buffer), SortedList)
            buffer.Close()
        Catch

        End Try
    End Sub
    ' A change to report: the store is marked changed and the message goes to the debug log.
    Friend Sub Notify(ByVal message As String)
        SyncLock _syncRoot
            _changed = True
        End SyncLock
        DebugLog.WriteLine(message)
    End Sub
    ' Each scope has its own file in the user's application data folder. A missing or unreadable
    ' file leaves its scope empty; values can be set and read once this has run.
    Friend Sub Load()
        SyncLock _syncRoot
            Dim folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), My.Application.Info.AssemblyName)
            IO.Directory.CreateDirectory(folder)
            _firstPath = IO.Path.Combine(folder, SettingsScope.Nome.ToString().ToLower() & ".dat")
            _secondPath = IO.Path.Combine(folder, SettingsScope.Verso.ToString().ToLower() & ".dat")
            ' Empty stores are set before reading, so a failed read still leaves a usable scope.
            ' Calling Load again drops values not yet saved.
            _stores(SettingsScope.Nome) = New SortedList
            _stores(SettingsScope.Verso) = New SortedList
            If IO.File.Exists(_firstPath) Then LoadStore(SettingsScope.Nome, _firstPath)
            If IO.File.Exists(_secondPath) Then LoadStore(SettingsScope.Verso, _secondPath)
            ' Set last, inside the lock, so no value is read or written before both stores exist.
            _loaded = True
        End SyncLock
    End Sub
    Private Sub SaveStore(ByVal scope As SettingsScope, ByVal path As String)
        Try
            ' Serializes into memory, scrambles the bytes and writes them with FileMode.Create,
            ' which replaces any earlier file. Errors are swallowed, so a failed save leaves no
            ' trace.
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim buffer As New IO.MemoryStream
            formatter.Serialize(buffer, _stores(scope))
            Dim data(CInt(buffer.Length - 1)) As Byte
            buffer.Seek(0, IO.SeekOrigin.Begin)
            buffer.Read(data, 0, CInt(buffer.Length))
            Scramble(data)
            Dim file As New IO.FileStream(path, IO.FileMode.Create)
            file.Write(data, 0, data.Length)
            file.Close()
            buffer.Close()
        Catch

        End Try
    End Sub
    Friend Sub SaveAll()
        ' Needs Load first: before it both paths are empty, and each save fails silently.
        SyncLock _syncRoot
            SaveStore(SettingsScope.Nome, _firstPath)
            SaveStore(SettingsScope.Verso, _secondPath)

        End SyncLock
    End Sub
    Friend Sub Save()
        SaveAll()
    End Sub
End Module
