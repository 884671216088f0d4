' Rebuilds the cluster links of a FAT volume from raw sectors and uses them to place clusters and
' read files back. BuildTables scans the first sectors of the open disk, and each 16- or 32-bit
' entry that points to the slot after itself votes for a table start. It takes the width with more
' votes, or the FAT the boot sector names, copies that table into fatLinks, and then has
' ResolveChains fill chainRoots. FindRoot, FindParent and CollectSteps answer lookups from these
' two tables. The change notifications decide when a new scan is allowed.
Partial Friend Module DistanceTables

    Partial Friend MustInherit Class DistanceTable
        Inherits FileSystemDefs.ChangeNotifier

        ''' <summary>
        ''' Set when BuildTables starts, so the scan runs at most once until NotifyAdded or
        ''' NotifyReset clears it, even if that scan ended early.
        ''' </summary>
        Private tablesBuilt As Boolean = False

        ''' <summary>
        ''' Indexed by cluster number, this holds the next-cluster value read from the FAT. Entries
        ''' at or above &amp;HFFF0 (16-bit) or &amp;HFFFFFFF0 (32-bit) are stored as -1. Slots that
        ''' were never read stay 0.
        ''' </summary>
        Private fatLinks(1) As Int64
        ''' <summary>
        ''' Indexed by cluster number, this holds the first cluster of the chain that contains it.
        ''' ResolveChains fills it, and a cluster outside any chain maps to itself.
        ''' </summary>
        Private chainRoots(1) As Int64

        ' The FAT a boot sector names: its first sector (-1 when none was read), its length in
        ' sectors and whether its entries are 32-bit. BuildTables reads it where links are too few.
        Protected bootFatStart As Int64 = -1
        Protected bootFatLength As Int64
        Protected bootFatWide As Boolean

        Public Sub New()
            tablesBuilt = False
            ReDim fatLinks(1)
            ReDim chainRoots(1)
        End Sub

        Friend Overrides Sub NotifyAdded()
            ' A new scan reads the FAT of the disk now open.
            tablesBuilt = False
            bootFatStart = -1
        End Sub

        Friend Overrides Sub NotifyRemoved()
            ' The chain roots only place folders while sectors come in. The links stay:
            ' CollectSteps follows them when a found file is read back.
            ReDim chainRoots(1)
        End Sub

        Friend Overrides Function IsAvailable() As Boolean
            Return True
        End Function

        Friend Overrides Sub NotifyUpdated()
            ' Nothing is held back: the tables are built when the first folder table needs them.
        End Sub

        ''' <summary>
        ''' A cluster number is usable if it is zero or lies within the clusters of the volume.
        ''' </summary>
        Private Function IsWithinClusterRange(ByVal cluster As Int64) _
            As Boolean

            If cluster = 0 Then Return True

            If cluster < 2 Then Return False

            ' The bound uses floating division and is not truncated. With capacity 1000, first
            ' data sector 100 and 4 sectors per cluster, the limit is 900 / 4 + 2 = 225 + 2 = 227,
            ' so cluster 227 still passes.
            If cluster > _
                (GlobalState.ActiveHost.Capacity _
                    - FirstDataSector()) _
                / SectorsPerCluster() + 2 Then Return False

            Return True

        End Function


        ''' <summary>
        ''' Returns the cluster itself when it is below 2, lies past the end of chainRoots, or has a
        ''' stored root outside the volume. Otherwise it returns the root that ResolveChains
        ''' recorded.
        ''' </summary>
        Protected Overridable Function FindRoot(ByVal cluster As Int64) _
            As Int64

            '--- if entry might not exist or was not set...

            If cluster < 2 Then Return cluster

            If cluster > UBound(chainRoots) Then Return cluster

            If IsWithinClusterRange(chainRoots(cluster)) Then
                Return chainRoots(cluster)
            Else
                Return cluster
            End If

        End Function

        ''' <summary>
        ''' Returns fatLinks(cluster), the following cluster of the chain, or -1 when the cluster is
        ''' outside the table or the link is out of range. A stored -1 also comes back as -1. A
        ''' stored 0 passes IsWithinClusterRange and is returned as 0, which CollectSteps takes as
        ''' the end of the chain.
        ''' </summary>
        Protected Overridable Function FindParent(ByVal cluster As Int64) _
            As Int64

            If cluster > 1 And cluster < UBound(fatLinks) Then
                If IsWithinClusterRange(fatLinks(cluster)) Then
                    Return fatLinks(cluster)
                End If
            End If

            Return -1


        End Function

        ''' <summary>
        ''' A cluster that no entry points to and that has a nonzero link starts a chain, and every
        ''' cluster reached from it gets it as root. Example: with fatLinks(5)=6, fatLinks(6)=7 and
        ''' fatLinks(7)=-1, clusters 6 and 7 are referenced, so the walk starts at 5, sets the roots
        ''' of 5, 6 and 7 to 5, and stops at -1.
        ''' </summary>
        Private Sub ResolveChains()
            Dim clusterCount As Int64, current As Int64
            Dim index As Integer
            Dim cluster As Int64
            Dim upper As Int64
            Dim referenced As AppState.BitSet
            Dim visited As AppState.BitSet

            Dim started As Date = Now

            DebugLog.WriteLine(StringTable.Lookup(-1732790181))

            ' This uses integer division. The count falls back to the table length when it comes
            ' out negative, and is capped by the table length and by 10,000,000, which bounds both
            ' bit sets and chainRoots.
            clusterCount = _
                (GlobalState.ActiveHost.Capacity _
                    - FirstDataSector()) _
                \ SectorsPerCluster() + 2
            If clusterCount < 0 Then
                clusterCount = UBound(fatLinks)
            Else
                clusterCount = Math.Min(UBound(fatLinks), clusterCount)
            End If
            clusterCount = Math.Min(clusterCount, 10000000)

            DebugLog.WriteLine(StringTable.Lookup(-1732790198) _
                & clusterCount)

            ' Shrinking the array and collecting first frees the old array before the new one is
            ' allocated.
            ReDim chainRoots(0)

            System.GC.Collect()

            ReDim chainRoots(clusterCount)


            referenced = _
                New AppState.BitSet( _
                    UBound(chainRoots) + 1)
            visited = _
                New AppState.BitSet( _
                    UBound(chainRoots) + 1)

            upper = UBound(chainRoots)
            For index = 0 To upper
                chainRoots(index) = index
            Next

            For index = 0 To upper
                If fatLinks(index) > 0 Then
                    If fatLinks(index) <= upper Then
                        referenced.SetBit(CInt(fatLinks(index)), True)
                    End If
                End If
            Next

            For cluster = 0 To upper

                If Not referenced.GetBit(CInt(cluster)) Then

                    If fatLinks(cluster) = 0 Then
                        visited.SetBit(CInt(cluster), True)
                    Else
                        current = cluster
                        ' The visited bits end a walk on a loop or on a cluster already placed by
                        ' an earlier chain.
                        Do
                            visited.SetBit(CInt(current), True)
                            chainRoots(current) = cluster
                            current = fatLinks(current)
                        Loop While current >= 2 AndAlso current <= upper _
                            AndAlso Not visited.GetBit(CInt(current))
                    End If
                End If
            Next

            DebugLog.WriteLine(StringTable.Lookup(-1732790081) _
                & Now.Subtract(started).TotalMilliseconds _
                & StringTable.Lookup(-1732790103))
        End Sub

        ''' <summary>
        ''' Reads sectors 0 to scanLimit, where scanLimit is three times the smaller of capacity ×
        ''' 1.05 / 128 and 131072. With a capacity of 1,000,000 sectors this is 8203.125 × 3, so
        ''' sectors 0 to 24609 are read.
        ''' </summary>
        Protected Sub BuildTables()

            Dim entry As Integer
            Dim value As Int64
            Dim target As Int64
            Dim tableSize As Integer
            Dim position As Int64

            '----Inits.
            If tablesBuilt Then Exit Sub

            ' The flag is set before any work, so every early exit (IsRunning, too few votes, a
            ' tiny table) leaves the tables as they are until a reset. The Finally block still
            ' clears AppState.Busy.
            tablesBuilt = True
            AppState.Busy = True


            Try

                Dim timer As New AppState.Counter

                Dim scanLimit As Int64
                scanLimit = _
                    CLng(Math.Min( _
                        GlobalState.ActiveHost.Capacity _
                            * 1.05 / 128, 131072 _
                        ) * 3)

                Dim shortEntries(255) As Int64
                Dim longEntries(127) As Int64
                Dim shortHits As New SectorCache( _
                    String.Empty, 0, 0)
                Dim longHits As New SectorCache( _
                    String.Empty, 0, 0)

                Dim buffer As AppInfo.SectorBuffer = Nothing

                Dim sector As Int64
                For sector = 0 To scanLimit
                    If GlobalState.IsRunning Then Exit Sub

                    If GlobalState.ActiveHost.TryReadBlock(sector, buffer) Then
                        ' Each sector is read as 256 16-bit entries. An entry holding v is a vote
                        ' when (v - 1) mod 256 equals its own slot. In that case (v - 1) \ 256 is
                        ' how many sectors into the table the entry lies, and subtracting it gives
                        ' a candidate start. Example: slot 10 of sector 1005 holding 523 gives 522
                        ' mod 256 = 10 and 522 \ 256 = 2, so sector 1003 gets a vote.
                        For entry = 0 To 255
                            shortEntries(entry) = _
                                System.BitConverter.ToUInt16(buffer.Data, (entry * 2))
                            If (shortEntries(entry) <= 1 OrElse shortEntries(entry) >= &HFFF0&) Then
                                '--- Free, bad or end of chain
                            Else
                                shortEntries(entry) -= 1
                                If shortEntries(entry) Mod 256 = entry Then

                                    target = sector - (shortEntries(entry) \ 256)
                                    If target > -scanLimit Then
                                        shortHits.Add((target))
                                    End If
                                End If
                            End If
                        Next

                        ' The same vote for 32-bit entries, 128 to a sector. Slot 5 of sector 2000
                        ' holding 390 gives 389 mod 128 = 5 and 389 \ 128 = 3, so sector 1997 gets
                        ' a vote.
                        For entry = 0 To 127
                            longEntries(entry) = _
                                System.BitConverter.ToUInt32(buffer.Data, (entry * 4))
                            If (longEntries(entry) <= 1 OrElse longEntries(entry) >= &HFFFFFFF0L) Then
                                '--- Free, bad or end of chain
                            Else
                                longEntries(entry) -= 1
                                If longEntries(entry) Mod 128 = entry Then

                                    target = sector - (longEntries(entry) \ 128)
                                    If target > -scanLimit Then
                                        longHits.Add((target))
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next

                Dim shortPeak As Int64, shortPeakCount As Int64
                Dim longPeak As Int64, longPeakCount As Int64
                Dim shortLow As Int64, shortLowCount As Int64
                Dim longLow As Int64, longLowCount As Int64
                Dim shortSpan As Int64, longSpan As Int64

                shortPeak = shortHits.Highest(shortPeakCount)
                longPeak = longHits.Highest(longPeakCount)
                shortLow = shortHits.Lowest(shortLowCount)
                longLow = longHits.Lowest(longLowCount)
                ' These spans, the distance between the Highest and Lowest results, later cap how
                ' many table sectors are copied.
                shortSpan = Math.Abs(shortPeak - shortLow)
                longSpan = Math.Abs(longPeak - longLow)

                DebugLog.WriteLine(StringTable.Lookup(-1732790113) _
                    & shortPeak _
                    & StringTable.Lookup(-1732811603) _
                    & shortPeakCount _
                    & StringTable.Lookup(-1732790127) _
                    & shortSpan _
                    & StringTable.Lookup(-1732790142) _
                    & shortLowCount)

                DebugLog.WriteLine(StringTable.Lookup(-1732790029) _
                    & longPeak _
                    & StringTable.Lookup(-1732811603) _
                    & longPeakCount _
                    & StringTable.Lookup(-1732790127) _
                    & longSpan _
                    & StringTable.Lookup(-1732790142) _
                    & longLowCount)


                ' Too few links to place the FAT (files of one cluster each): the FAT that the boot
                ' sector names is read instead. The counts given to it pass the check below and pick
                ' 16- or 32-bit entries.
                If Math.Max(longPeakCount, shortPeakCount) < 50 AndAlso bootFatStart >= 0 Then
                    shortPeak = bootFatStart : longPeak = bootFatStart
                    shortSpan = bootFatLength : longSpan = bootFatLength
                    shortPeakCount = If(bootFatWide, 0, 50) : longPeakCount = 50 - shortPeakCount
                End If

                ' If both widths have fewer than 50 votes and there is no boot-sector FAT, no
                ' table is placed and fatLinks keeps its old contents.
                If Math.Max(longPeakCount, shortPeakCount) _
                    < 50 Then
                    Exit Sub
                End If


                DebugLog.WriteLine(StringTable.Lookup(-1732790043))

                Dim layout As Orientation2
                ' A tie goes to 32-bit entries.
                If shortPeakCount > longPeakCount Then
                    layout = Orientation2.Left
                Else
                    layout = Orientation2.Right
                End If

                Dim start As Int64
                Dim reach As Int64
                If layout = Orientation2.Left Then
                    start = shortPeak
                    ' Copies at most the span, and at most 65536 / 256 = 256 sectors for 16-bit
                    ' entries or 16777216 / 128 = 131072 sectors for 32-bit entries. Smaller disks
                    ' give less: a capacity of 20480 gives 20480 / 256 = 80 sectors.
                    reach = _
                        CLng(Math.Min( _
                            CDbl(shortSpan), _
                            Math.Min( _
                                CDbl(GlobalState.ActiveHost.Capacity), _
                                65536) _
                            / 256))
                Else
                    start = longPeak
                    reach = _
                        CLng(Math.Min( _
                            CDbl(longSpan), _
                            Math.Min( _
                                CDbl(GlobalState.ActiveHost.Capacity), _
                                16777216) _
                            / 128))
                End If

                ' ProcessBlock does nothing here. Only the 32-bit layout calls it, passing the
                ' peak, the lowest start and the reach.
                If layout = Orientation2.Right Then
                    ProcessBlock(longPeak, longLow, reach)
                End If


                ' One spare sector of slots is allocated: reach 256 with 16-bit entries gives (256
                ' + 1) × 256 = 65792 links, and only 256 × 256 of them are filled. A reach of zero
                ' or less ends the method before fatLinks is replaced.
                tableSize = CInt(reach + 1)
                If tableSize < 2 Then
                    Exit Sub
                End If

                If layout = Orientation2.Left Then
                    tableSize *= 256
                Else
                    tableSize *= 128
                End If


                System.GC.Collect()

                ReDim fatLinks(tableSize - 1)

                Dim fatSector As Int64

                ' A sector that cannot be read is skipped and its slots stay 0, so any chain that
                ' runs through it breaks there.
                For fatSector = start To start + reach - 1

                    If GlobalState.IsRunning Then Exit Sub

                    If Not GlobalState.ActiveHost.TryReadBlock( _
                        fatSector, buffer) _
                        Then
                        Continue For
                    End If

                    If layout = Orientation2.Left Then
                        For entry = 0 To 255
                            value = _
                                System.BitConverter.ToUInt16(buffer.Data, entry * 2)

                            If value >= &HFFF0& Then
                                value = 0 - 1
                            End If

                            ' The slot position is the entry's cluster number. For example, entry
                            ' 7 in the third table sector (fatSector - start = 2) is cluster 2 ×
                            ' 256 + 7 = 519.
                            position = _
                                (fatSector - start) _
                                * 256 + entry

                            fatLinks(position) = value
                        Next
                    Else
                        For entry = 0 To 127
                            value = System.BitConverter.ToUInt32(buffer.Data, (entry * 4))

                            If value >= &HFFFFFFF0L Then
                                value = 0 - 1
                            End If

                            position = _
                                (fatSector - start) _
                                * 128 + entry

                            fatLinks(position) = value
                        Next
                    End If

                Next

                ResolveChains()

                DebugLog.WriteLine(StringTable.Lookup(-1732790059) _
                    & timer.Elapsed().ToString() _
                    & StringTable.Lookup(-1732790103))

            Finally
                AppState.Busy = False
            End Try

        End Sub

        Protected Overridable _
            Sub ProcessBlock( _
            ByVal peak As Int64, _
            ByVal low As Int64, _
            ByVal reach As Int64 _
            )

        End Sub

        ''' <summary>
        ''' Drops both tables back to two slots and lets the next BuildTables call scan again.
        ''' </summary>
        Protected Overrides Sub NotifyReset()
            tablesBuilt = False
            ReDim fatLinks(1)
            ReDim chainRoots(1)
        End Sub

        ''' <summary>
        ''' Maps payloadLength bytes, capped by diskLength when diskLength is not negative, onto
        ''' disk runs of one cluster each, each starting at FindStartSectorOf(cluster) × 512. With 4
        ''' sectors per cluster, 5000 bytes give runs of 2048, 2048 and 904 bytes. A length of 0
        ''' still adds one empty run.
        ''' </summary>
        Protected Function CollectSteps(ByVal cluster As Int64 _
            , ByVal payloadLength As Int64 _
            , ByVal diskLength As Int64) _
            As PreviewWriter.IRandomAccessSource

            Dim remaining As Int64
            Dim nextCluster As Int64
            Dim chunk As Int64
            Dim offset As Int64
            Dim result As New PreviewWriter.IRandomAccessSource

            remaining = payloadLength
            If diskLength >= 0 Then
                remaining = Math.Min(diskLength, remaining)
            End If

            offset = 0
            Dim seen As New AppState.ByteSet(Of Long)()
            Dim chainBroken As Boolean = False

            Do
                chunk = _
                    Math.Min(remaining, _
                        SectorsPerCluster() * 512)

                result.AddRun( _
                    offset, _
                    chunk, _
                    FindStartSectorOf( _
                        cluster) _
                        * 512, _
                    chunk, _
                    PreviewWriter.RunKind.Any, _
                    0 _
                    )

                remaining -= _
                    chunk
                offset += _
                    chunk
                seen.Add( _
                    cluster)
                nextCluster = _
                    FindParent( _
                        cluster)
                ' Once a link is 0, negative or already used, chainBroken stays set. The rest of
                ' the file is then taken from the clusters that follow on disk, one after another.
                If nextCluster <= 0 Or seen.Contains( _
                    nextCluster) _
                    Then
                    chainBroken = True
                End If

                If chainBroken Then
                    cluster += 1
                Else
                    cluster = nextCluster
                End If
            Loop While remaining <> 0

            Return result

        End Function

    End Class

End Module
