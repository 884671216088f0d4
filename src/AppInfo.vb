''' <summary>
''' Disks: the base of every readable device and virtual volume, its 512-byte sector buffers, and
''' the small helpers the start page and the layouts share.
''' </summary>
Partial Friend Module AppInfo

    ''' <summary>Status of a node. Values are what CacheNode counts (kind zero, two, three).</summary>
    Friend Enum NodeKind
        Unknow = 0
        Bad = 0
        LogicalFlat = 0
        OK = 1
        Excellent = 1
        Warning = 2
        RepairByRead = 2
        LogicalRaid5 = 2
        [Error] = 3
        Missing = 3
        LogicalManyToMany = 3
    End Enum

    ''' <summary>Pool layouts (LayoutStore); stored as a Byte in the config text.</summary>
    Friend Enum NodeKind2 As Byte
        Table = 0
        RAID0_x = 0
        Table_Copy1 = 1
        RAID1_x = 1
        Table_Copy2 = 2
        Raid3_e = 2
        Table_Parity1 = 3
        RAID5_x = 3
        Table_Parity2 = 4
        RAID6_x = 4
    End Enum

    ''' <summary>Device type of a disk.</summary>
    Friend Enum NodeKind3
        PhysicalDisk
        RemovableDisk
        Floppy
        Recovery_Strategy
        Group
        LogicalVolume
        ft_datablock
    End Enum

    Friend Enum HealthState
        Good
        Degraded
        Failed
        Bad
    End Enum

    ''' <summary>One 512-byte sector.</summary>
    Friend NotInheritable Class SectorBuffer
        Friend Data As Byte() = New Byte(511) {}

        ''' <summary>Overlays count bytes from offset on a structure.</summary>
        Friend Sub ReadStruct(Of T)(ByVal offset As Integer, ByVal count As Integer, ByRef target As T)
            AppState.ReadStruct(Data, CUInt(offset), CUInt(count), target)
        End Sub
    End Class

    ''' <summary>Shared sector handed out before a read; callers replace it, never fill it.</summary>
    Friend ReadOnly EmptyBuffer As New SectorBuffer()
    ''' <summary>All-zero sector standing for a member that could not be read.</summary>
    Friend ReadOnly MissingBuffer As New SectorBuffer()

    ''' <summary>A new zeroed sector.</summary>
    Friend Function NewSectorBuffer() As SectorBuffer
        Return New SectorBuffer()
    End Function

    ''' <summary>Marks a byte range that could not be read: it reads as zeros.</summary>
    Friend Sub FillUnreadable(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
        Array.Clear(buffer, offset, Math.Max(0, Math.Min(count, buffer.Length - offset)))
    End Sub

    ''' <summary>A readable device of 512-byte sectors.</summary>
    Friend MustInherit Class Disk
        Private _caption As String = String.Empty
        Private _path As String = String.Empty
        Private _deviceKind As NodeKind3 = NodeKind3.PhysicalDisk
        ''' <summary>Sector where a member's data starts (pool members).</summary>
        Friend DataStartSector As Long = 0

        ''' <summary>Reads one sector; False when it cannot be read.</summary>
        Friend Overridable Function TryReadBlock(ByVal sector As Long, ByRef block As SectorBuffer) As Boolean
            block = EmptyBuffer
            Return False
        End Function

        ''' <summary>Reads count bytes from offset bytes past sector into buffer at bufferOffset.</summary>
        Friend Overridable Function Transfer(ByVal sector As Long, ByVal offset As Long, ByVal count As Long, ByRef buffer As Byte(), ByVal bufferOffset As Long, Optional ByVal useCache As Boolean = True, Optional ByVal flags As UInteger = 0UI) As Boolean
            Return CacheModule.ReadSectors(Me, sector, offset, count, buffer, bufferOffset, useCache, flags)
        End Function

        Friend Overridable Function ReadSectors(ByVal sector As Long, ByVal sectors As Integer, ByRef buffer As Byte(), Optional ByVal useCache As Boolean = True, Optional ByVal flags As UInteger = 0UI) As Boolean
            If buffer Is Nothing OrElse buffer.Length <> sectors * 512 Then ReDim buffer(sectors * 512 - 1)
            Return CacheModule.ReadSectors(Me, sector, 0, sectors * 512, buffer, 0, useCache, flags)
        End Function

        ''' <summary>Returns count bytes read from offset bytes past sector; unreadable parts are zero.</summary>
        Friend Function ReadBytes(ByVal sector As Long, ByVal offset As Long, ByVal count As Integer, ByVal hint As SectorBuffer) As Byte()
            Dim result(count - 1) As Byte
            Transfer(sector, offset, count, result, 0)
            Return result
        End Function

        ''' <summary>Size in sectors.</summary>
        Friend Overridable ReadOnly Property Capacity As Long
            Get
                Return 0
            End Get
        End Property

        ''' <summary>Size in bytes.</summary>
        Friend Function GetSize() As Long
            Return Capacity * 512
        End Function

        Friend Overridable Function GetName() As String
            Return Caption
        End Function

        Friend Property Caption As String
            Get
                Return _caption
            End Get
            Set(ByVal value As String)
                _caption = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>Display name: the caption unless a layout describes itself.</summary>
        Friend Overridable ReadOnly Property Label As String
            Get
                Return Caption
            End Get
        End Property

        ''' <summary>One-line state shown beside the label.</summary>
        Friend Overridable ReadOnly Property Summary As String
            Get
                Return AppState.FormatSize(GetSize())
            End Get
        End Property

        ''' <summary>Status as a number (see NodeKind).</summary>
        Friend Function StatusValue() As Integer
            Return CInt(Kind)
        End Function

        Friend Overridable ReadOnly Property Kind As NodeKind
            Get
                Return NodeKind.OK
            End Get
        End Property

        ''' <summary>Device type.</summary>
        Friend Overridable Property DeviceKind As NodeKind3
            Get
                Return _deviceKind
            End Get
            Set(ByVal value As NodeKind3)
                _deviceKind = value
            End Set
        End Property

        ''' <summary>Adds a name/value row to a details list, indented by level.</summary>
        Friend Sub AddRow(ByVal lv As ListView, ByVal name As String, ByVal value As String, ByVal level As Integer)
            Dim item As New ListViewItem(name)
            item.SubItems.Add(value)
            item.IndentCount = Math.Max(0, level)
            item.Tag = Me
            lv.Items.Add(item)
        End Sub

        ''' <summary>A note kept for a sector; none are kept by default.</summary>
        Friend Overridable Function GetNote(ByVal sector As Long) As String
            Return String.Empty
        End Function

        ''' <summary>Checks that sector holds block; returns what differs, empty when it matches.</summary>
        Friend Overridable Function DescribeAt(ByVal sector As Long, ByVal block As SectorBuffer) As String
            Dim actual As SectorBuffer = Nothing
            If Not TryReadBlock(sector, actual) OrElse Not actual.Data.SequenceEqual(block.Data) Then
                Return String.Format("{0}: {1}", Label, sector)
            End If
            Return String.Empty
        End Function

        ''' <summary>Text map of where the blocks lie on the members.</summary>
        Friend Overridable Function DescribeLayout() As String
            Return String.Empty
        End Function

        Friend Overridable ReadOnly Property Suffix As String
            Get
                Return _path
            End Get
        End Property

        Friend Overridable Function DeviceId() As String
            Return _path
        End Function

        Friend Overridable ReadOnly Property Health As HealthState
            Get
                Return HealthState.Good
            End Get
        End Property

        Friend Overridable Function ToSummary() As String
            Return Label
        End Function

        ''' <summary>Identity of the device; equal texts mean the same data.</summary>
        Friend Overridable Function ToConfigText() As String
            Return DeviceId()
        End Function

        Friend Overridable Sub WriteXml(ByVal writer As System.Xml.XmlWriter)
        End Sub

        Friend Overridable Sub FillListView(ByVal lv As ListView, Optional ByVal level As Integer = 0)
            AddRow(lv, Label, Summary, level)
        End Sub

        ''' <summary>Writes this disk's state through LongIO; LoadState reads it back in order.</summary>
        Friend Overridable Sub SaveState()
            LongIO.WriteString(_caption)
            LongIO.WriteString(_path)
            LongIO.WriteLong(CLng(_deviceKind))
            LongIO.WriteLong(DataStartSector)
        End Sub

        Friend Overridable Sub LoadState()
            _caption = LongIO.ReadString()
            _path = LongIO.ReadString()
            _deviceKind = CType(LongIO.ReadLong(), NodeKind3)
            DataStartSector = LongIO.ReadLong()
        End Sub

        Friend Overridable Function Describe() As String
            Return Label
        End Function

        Friend Overridable Function DescribeDifference() As String
            Return String.Empty
        End Function

        ''' <summary>Checks sectors from address against buffer (CacheNode does); empty: no difference.</summary>
        Friend Overridable Function WriteBlocks(ByVal address As Long, ByVal buffer() As Byte) As String
            Return String.Empty
        End Function

        Friend Overridable Sub DumpTrace()
            DebugLog.WriteLine(Label)
        End Sub

        ''' <summary>Adds the segments this disk is made of; a plain disk has none.</summary>
        Friend Overridable Sub CollectDevices(ByVal segments As List(Of CacheModule.OffsetSegment))
        End Sub

        Friend Overridable Sub PrependLabel()
        End Sub

        Friend Overridable Sub Refresh()
        End Sub

        Friend Function GetPath() As String
            Return _path
        End Function

        Friend Sub SetPath(ByVal value As String)
            _path = If(value, String.Empty)
        End Sub
    End Class

    ''' <summary>Placeholder for a member that is not there: every read fails.</summary>
    Friend Class EmptyDevice
        Inherits Disk

        Friend Overrides ReadOnly Property Kind As NodeKind
            Get
                Return NodeKind.Missing
            End Get
        End Property

        Friend Overrides ReadOnly Property Health As HealthState
            Get
                Return HealthState.Failed
            End Get
        End Property
    End Class

    ''' <summary>A new placeholder for a missing member.</summary>
    Friend ReadOnly Property MissingDisk As Disk
        Get
            Return New EmptyDevice()
        End Get
    End Property

    ''' <summary>A disk read from a file or stream (an image), sized by its length.</summary>
    Friend Class SizedFileEntry
        Inherits Disk
        Protected _stream As IO.Stream

        Protected Sub New()
        End Sub

        Friend Sub New(ByVal path As String)
            SetPath(path)
            Caption = IO.Path.GetFileName(path)
            Open()
        End Sub

        ''' <summary>Opens the file or device at GetPath(); LoadState calls it again.</summary>
        Protected Sub Open()
            If GetPath().StartsWith("\\.\") Then
                _stream = HostDrives.OpenDevice(GetPath())
            Else
                _stream = New IO.FileStream(GetPath(), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            End If
        End Sub

        ''' <summary>Releases the file (the start page's Close); reads fail from then on.</summary>
        Friend Sub Close()
            If _stream IsNot Nothing Then _stream.Dispose()
            _stream = Nothing
        End Sub

        Friend Overrides ReadOnly Property Capacity As Long
            Get
                If _stream Is Nothing Then Return 0
                Return (_stream.Length + 511) \ 512
            End Get
        End Property

        Friend Overrides Function TryReadBlock(ByVal sector As Long, ByRef block As SectorBuffer) As Boolean
            block = EmptyBuffer
            If _stream Is Nothing OrElse sector < 0 OrElse sector >= Capacity Then Return False
            Dim result As New SectorBuffer()
            SyncLock _stream
                _stream.Position = sector * 512
                Dim done As Integer = 0, n As Integer
                Do
                    n = _stream.Read(result.Data, done, 512 - done)
                    done += n
                Loop While n > 0 AndAlso done < 512
            End SyncLock
            block = result
            Return True
        End Function

        Friend Overrides ReadOnly Property Kind As NodeKind
            Get
                If _stream Is Nothing Then Return NodeKind.Missing
                Return NodeKind.OK
            End Get
        End Property

        Friend Overrides Sub LoadState()
            MyBase.LoadState()
            Try
                Open()
            Catch ex As IO.IOException
                _stream = Nothing
            Catch ex As UnauthorizedAccessException
                _stream = Nothing
            End Try
        End Sub
    End Class

    ''' <summary>Writes a disk with its type tag, so ReadDisk can make the same kind again.</summary>
    Friend Sub WriteDisk(ByVal disk As Disk)
        LongIO.WriteString(disk.GetType().FullName)
        disk.SaveState()
    End Sub

    Friend Function ReadDisk() As Disk
        Dim type As Type = GetType(Disk).Assembly.GetType(LongIO.ReadString(), True)
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic
        Dim result As Disk
        ' The constructor with fewest arguments, all of them optional, makes an empty disk.
        Dim ctor As Reflection.ConstructorInfo = type.GetConstructors(flags).OrderBy(Function(c) c.GetParameters().Length).FirstOrDefault(Function(c) c.GetParameters().All(Function(p) p.IsOptional))
        If ctor IsNot Nothing Then
            result = DirectCast(ctor.Invoke(ctor.GetParameters().Select(Function(p) p.DefaultValue).ToArray()), Disk)
        Else
            ' A disk made only with arguments gets all its state from LoadState.
            result = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(type), Disk)
        End If
        result.LoadState()
        Return result
    End Function

    ''' <summary>A start page entry for a disk; the item's Tag is the disk.</summary>
    Friend Function GetListViewItem(ByVal disk As Disk, ByVal lv As ListView) As ListViewItem
        Dim item As New ListViewItem(disk.Label)
        item.SubItems.Add(disk.Summary)
        item.ToolTipText = disk.ToSummary()
        item.Tag = disk
        If lv.LargeImageList IsNot Nothing AndAlso CInt(disk.DeviceKind) < lv.LargeImageList.Images.Count Then
            item.ImageIndex = CInt(disk.DeviceKind)
        End If
        If CInt(disk.DeviceKind) < lv.Groups.Count Then
            item.Group = lv.Groups(CInt(disk.DeviceKind))
        End If
        Return item
    End Function

    ''' <summary>Version and edition of this program.</summary>
    Friend NotInheritable Class ProductInfo
        Friend Function GetVersion() As String
            Return GetType(ProductInfo).Assembly.GetName().Version.ToString()
        End Function

        ''' <summary>The licensed edition: the name of the highest kind the licence check allows.</summary>
        Friend Function GetEdition() As String
            Return VolumeProbe.GetKindName(VolumeProbe.GetMaxKind())
        End Function
    End Class

    Friend ReadOnly Current As New ProductInfo()

End Module
