''' <summary>
''' Objects found by type: what the drivers report (ReportObject) and the files ItemFinder finds by their
''' signature at the start of a sector. Each type has a folder (id -type) that
''' GlobalState.QueueRecoverableItems puts under the RAW root at the end of the scan.
''' </summary>
Friend Module FileDiagnostics

    ''' <summary>The data of a FAT file: its first cluster.</summary>
    Friend Class StreamSource
        Inherits SectorRuns.SectorRequest
        Friend FirstCluster As Long

        Public Sub New(ByVal cluster As Long)
            FirstCluster = cluster
        End Sub
    End Class

    ''' <summary>Forgets the types found in the last scan.</summary>
    Friend Sub ClearFoundTypes()
        For Each record As FileEnums.TypeRecord In FileEnums.TypeRecords
            record.WasFound = False
        Next
    End Sub

    ''' <summary>A driver reports an object of this type at this sector.</summary>
    Friend Sub ReportObject(ByVal type As FileEnums.FileType, ByVal sector As Long)
        If GlobalState.Finder IsNot Nothing Then GlobalState.Finder.AddObject(type, sector, 512)
    End Sub

    ''' <summary>The RAW driver: files found by signature; their keys carry FsType.LargeFile.</summary>
    Friend NotInheritable Class ItemFinder
        Inherits FileSystemDefs.ChangeNotifier

        Private Const MaxObjectBytes As Long = 104857600

        Public Sub New()
            SetFileSystemType(FileSystemDefs.FsType.RAW)
        End Sub

        Friend Overrides Sub Reset()
            MyBase.Reset()
            GetFolder(0)
        End Sub

        Friend Sub AddObject(ByVal type As FileEnums.FileType, ByVal sector As Long, ByVal size As Long)
            Dim key As New CacheKey(FileSystemDefs.FsType.LargeFile)
            key.DataLocation = New SectorRuns.SectorRequest(sector)
            key.SetDisplayName(sector.ToString() & "." & type.ToString().ToLower())
            key.SetSize(size)
            key.SetParentFolder(GetFolder(-CInt(type)))
            For Each record As FileEnums.TypeRecord In FileEnums.TypeRecords
                If record.ObjectType = type Then record.WasFound = True
            Next
            If type <> FileEnums.FileType.AnyObject Then FsRegistry.AddFound(FileSystemDefs.FsType.RAW)
        End Sub

        Friend Overrides Sub OnSectorRead(ByVal sectorNumber As Long, ByVal sector As AppInfo.SectorBuffer)
            Dim data As Byte() = sector.Data
            Dim type As FileEnums.FileType
            If data(0) = &H89 AndAlso data(1) = &H50 AndAlso data(2) = &H4E AndAlso data(3) = &H47 AndAlso data(4) = &HD AndAlso data(5) = &HA AndAlso data(6) = &H1A AndAlso data(7) = &HA Then
                type = FileEnums.FileType.Png
            ElseIf data(0) = &HFF AndAlso data(1) = &HD8 AndAlso data(2) = &HFF Then
                type = FileEnums.FileType.Jpg
            ElseIf data(0) = &H42 AndAlso data(1) = &H4D AndAlso BitConverter.ToUInt32(data, 6) = 0 Then
                type = FileEnums.FileType.Bmp
            ElseIf (data(0) = &H49 AndAlso data(1) = &H49 AndAlso data(2) = 42 AndAlso data(3) = 0) OrElse (data(0) = &H4D AndAlso data(1) = &H4D AndAlso data(2) = 0 AndAlso data(3) = 42) Then
                type = FileEnums.FileType.Tif
            Else
                Return
            End If
            Dim source As New PreviewWriter.IRandomAccessSource
            Dim reach As Long = Math.Min(MaxObjectBytes, (GlobalState.ActiveHost.Capacity - sectorNumber) * 512)
            source.AddRun(0, reach, sectorNumber * 512, reach, PreviewWriter.RunKind.Any, 0)
            Dim size As Long = -1
            Select Case type
                Case FileEnums.FileType.Png
                    size = PngSize(source, reach)
                Case FileEnums.FileType.Jpg
                    size = JpegSize(source, reach)
                Case FileEnums.FileType.Bmp
                    size = BitConverter.ToUInt32(data, 2)
                    If size < 26 OrElse size > reach OrElse BitConverter.ToUInt32(data, 10) >= size Then size = -1
                Case FileEnums.FileType.Tif
                    Dim dataEnd As Long
                    If TiffParser.ParseFile(source, -1, dataEnd) = AppState.ParseResult.NoError Then size = dataEnd
            End Select
            If size > 0 Then AddObject(type, sectorNumber, size)
        End Sub

        ''' <summary>Walks the chunks up to IEND; -1 when they do not hold together.</summary>
        Private Shared Function PngSize(ByVal source As PreviewWriter.IRandomAccessSource, ByVal reach As Long) As Long
            Dim position As Long = 8
            Dim head(7) As Byte
            While position + 12 <= reach
                If Not source.TryRead(position, 8, head, 0) Then Return -1
                Dim length As Long = CLng(head(0)) << 24 Or CLng(head(1)) << 16 Or CLng(head(2)) << 8 Or head(3)
                For i As Integer = 4 To 7
                    If Not Char.IsLetter(ChrW(head(i))) Then Return -1
                Next
                position += 12 + length
                If head(4) = &H49 AndAlso head(5) = &H45 AndAlso head(6) = &H4E AndAlso head(7) = &H44 Then
                    If position > reach Then Return -1
                    Return position
                End If
            End While
            Return -1
        End Function

        ''' <summary>Walks the segments, then the scan data up to the end marker FF D9.</summary>
        Private Shared Function JpegSize(ByVal source As PreviewWriter.IRandomAccessSource, ByVal reach As Long) As Long
            Dim position As Long = 2
            Dim head(3) As Byte
            Do
                If position + 4 > reach OrElse Not source.TryRead(position, 4, head, 0) Then Return -1
                If head(0) <> &HFF Then Return -1
                Dim length As Long = CLng(head(2)) << 8 Or head(3)
                If head(1) = &HD9 Then Return position + 2
                If length < 2 Then Return -1
                position += 2 + length
                If head(1) = &HDA Then Exit Do
            Loop
            Dim buffer(65535) As Byte
            Dim previous As Byte = 0
            While position < reach
                Dim count As Integer = CInt(Math.Min(buffer.Length, reach - position))
                If Not source.TryRead(position, count, buffer, 0) Then Return -1
                For i As Integer = 0 To count - 1
                    If previous = &HFF AndAlso buffer(i) = &HD9 Then Return position + i + 1
                    previous = buffer(i)
                Next
                position += count
            End While
            Return -1
        End Function
    End Class
End Module

''' <summary>The types of objects found, and one record per type for the RAW tree.</summary>
Friend Module FileEnums
    Friend Enum FileType
        AnyObject = 1
        Png
        Jpg
        Bmp
        Tif
    End Enum

    ''' <summary>ObjectType the type, FolderName the name of its folder, WasFound whether the scan found one.</summary>
    Friend Class TypeRecord
        Friend WasFound As Boolean
        Friend ObjectType As FileType
        Friend FolderName As String

        Public Sub New(ByVal type As FileType)
            ObjectType = type
            FolderName = type.ToString()
        End Sub
    End Class

    Friend TypeRecords As New List(Of TypeRecord) From {
        New TypeRecord(FileType.AnyObject), New TypeRecord(FileType.Png), New TypeRecord(FileType.Jpg),
        New TypeRecord(FileType.Bmp), New TypeRecord(FileType.Tif)}
End Module
