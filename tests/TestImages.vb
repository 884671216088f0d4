''' <summary>
''' Disk images made at test time (mkfs.fat/mtools, hfsutils, makefs) and a scan run on them the way
''' MainForm2.opendisk runs it. Entries are made in the order given; deleted ones are removed last.
''' </summary>
Friend Module TestImages

	''' <summary>One entry of an image: a folder when Data is Nothing. Path parts are split by "/".</summary>
	Friend Class Entry
		Friend Path As String
		Friend Data As Byte()
		Friend Deleted As Boolean
	End Class

	Friend Function Folder(ByVal path As String) As Entry
		Return New Entry With {.Path = path}
	End Function

	Friend Function FileOf(ByVal path As String, ByVal data As Byte(), Optional ByVal deleted As Boolean = False) As Entry
		Return New Entry With {.Path = path, .Data = data, .Deleted = deleted}
	End Function

	''' <summary>count bytes of seeded random data.</summary>
	Friend Function Bytes(ByVal count As Integer, Optional ByVal seed As Integer = 1) As Byte()
		Dim data(count - 1) As Byte
		Call New Random(seed).NextBytes(data)
		Return data
	End Function

	Private ReadOnly made As New List(Of String)

	''' <summary>A new empty folder under the temp folder (EndScan removes it).</summary>
	Friend Function NewFolder() As String
		Dim dir As String = Path.Combine(Path.GetTempPath(), "scantest-" & Guid.NewGuid().ToString("N").Substring(0, 12))
		Directory.CreateDirectory(dir)
		made.Add(dir)
		Return dir
	End Function

	''' <summary>Runs a tool (looked up in PATH and the sbin folders) with HOME set to home; throws when it fails.</summary>
	Friend Sub Tool(ByVal home As String, ByVal name As String, ByVal args As String)
		Dim exe As String = name
		For Each place As String In (Environment.GetEnvironmentVariable("PATH") & ":/usr/sbin:/sbin").Split(":"c)
			If place <> "" AndAlso File.Exists(Path.Combine(place, name)) Then exe = Path.Combine(place, name) : Exit For
		Next
		Dim info As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
		info.EnvironmentVariables("HOME") = home
		info.EnvironmentVariables("MTOOLS_SKIP_CHECK") = "1"
		Using p As Process = Process.Start(info)
			Dim err = p.StandardError.ReadToEndAsync()
			Dim out As String = p.StandardOutput.ReadToEnd()
			p.WaitForExit()
			If p.ExitCode <> 0 Then Throw New InvalidOperationException(name & " " & args & ": " & out & err.Result)
		End Using
	End Sub

	Private Function Q(ByVal s As String) As String
		Return """" & s & """"
	End Function

	''' <summary>A file of sizeMiB zero bytes in a new folder.</summary>
	Private Function Blank(ByVal name As String, ByVal sizeMiB As Integer) As String
		Dim img As String = Path.Combine(NewFolder(), name)
		Using fs As FileStream = File.Create(img)
			fs.SetLength(sizeMiB * 1048576L)
		End Using
		Return img
	End Function

	''' <summary>Writes the files of entries under dir (and makes their folders).</summary>
	Private Sub Stage(ByVal dir As String, ByVal entries As Entry())
		For Each e In entries
			Dim target As String = Path.Combine(dir, e.Path.Replace("/"c, Path.DirectorySeparatorChar))
			If e.Data Is Nothing Then
				Directory.CreateDirectory(target)
			Else
				Directory.CreateDirectory(Path.GetDirectoryName(target))
				File.WriteAllBytes(target, e.Data)
			End If
		Next
	End Sub

	''' <summary>The folder part of an entry path, ending in "/" ("" for the root).</summary>
	Private Function ParentOf(ByVal entryPath As String) As String
		Return entryPath.Substring(0, entryPath.LastIndexOf("/"c) + 1)
	End Function

	''' <summary>
	''' A FAT12 (2 MiB), FAT16 (16 MiB) or FAT32 (34 MiB, one sector a cluster) image by mkfs.fat and
	''' mtools. Its boot sector records hidden sectors before it, as a partition's volume does.
	''' </summary>
	Friend Function MakeFat(ByVal fatBits As Integer, ByVal hidden As Integer, ByVal ParamArray entries As Entry()) As String
		Dim img As String = Blank("fat" & fatBits & ".img", If(fatBits = 32, 34, If(fatBits = 16, 16, 2)))
		Dim home As String = Path.GetDirectoryName(img)
		Tool(home, "mkfs.fat", "-F " & fatBits & If(fatBits = 32, " -s 1", "") & " -h " & hidden & " " & Q(img))
		Dim staged As String = Path.Combine(home, "files")
		Stage(staged, entries)
		Dim i As Integer = 0
		While i < entries.Length
			If entries(i).Data Is Nothing Then
				Tool(home, "mmd", "-i " & Q(img) & " " & Q("::/" & entries(i).Path))
				i += 1
				Continue While
			End If
			' Files next to each other in one folder go in one mcopy call, in their order.
			Dim parent As String = ParentOf(entries(i).Path), sources As String = ""
			While i < entries.Length AndAlso entries(i).Data IsNot Nothing AndAlso ParentOf(entries(i).Path) = parent
				sources &= Q(Path.Combine(staged, entries(i).Path)) & " "
				i += 1
			End While
			Tool(home, "mcopy", "-i " & Q(img) & " " & sources & Q("::/" & parent))
		End While
		For Each e In entries.Where(Function(x) x.Deleted)
			Tool(home, "mdel", "-i " & Q(img) & " " & Q("::/" & e.Path))
		Next
		Return img
	End Function

	''' <summary>A 4 MiB HFS image by hformat, hmkdir, hcopy -r (raw data fork) and hdel.</summary>
	Friend Function MakeHfs(ByVal ParamArray entries As Entry()) As String
		Dim img As String = Blank("hfs.img", 4)
		Dim home As String = Path.GetDirectoryName(img)
		Tool(home, "hformat", "-l Test " & Q(img))
		Dim staged As String = Path.Combine(home, "files")
		Stage(staged, entries)
		For Each e In entries
			Dim target As String = ":" & e.Path.Replace("/"c, ":"c)
			If e.Data Is Nothing Then
				Tool(home, "hmkdir", Q(target))
			Else
				Tool(home, "hcopy", "-r " & Q(Path.Combine(staged, e.Path)) & " " & Q(target))
			End If
		Next
		For Each e In entries.Where(Function(x) x.Deleted)
			Tool(home, "hdel", Q(":" & e.Path.Replace("/"c, ":"c)))
		Next
		Tool(home, "humount", "")
		Return img
	End Function

	''' <summary>A 16 MiB big-endian UFS image by makefs (4 KiB blocks, 512-byte fragments); no deleted entries.</summary>
	Friend Function MakeUfs(ByVal ParamArray entries As Entry()) As String
		Dim dir As String = NewFolder()
		Dim img As String = Path.Combine(dir, "ufs.img")
		Dim staged As String = Path.Combine(dir, "files")
		Directory.CreateDirectory(staged)
		Stage(staged, entries)
		Tool(dir, "makefs", "-t ffs -B be -s 16m -o bsize=4096,fsize=512 " & Q(img) & " " & Q(staged))
		Return img
	End Function

	''' <summary>
	''' Scans disk as opendisk does (ActiveHost, CreateDrivers, BindDrivers, ResetDrivers,
	''' BlockWriter.Start). With wait, returns when the scan has ended.
	''' </summary>
	Friend Sub Scan(ByVal disk As AppInfo.Disk, Optional ByVal wait As Boolean = True)
		GlobalState.ActiveHost = disk
		GlobalState.CreateDrivers()
		GlobalState.BindDrivers()
		GlobalState.ResetDrivers()
		GlobalState.IsRunning = False
		BlockWriter.Start()
		If wait Then WaitForScan()
	End Sub

	''' <summary>Waits (at most a minute) until the running scan has ended.</summary>
	Friend Sub WaitForScan()
		Dim until As Date = Now.AddMinutes(1)
		While GlobalState.IsCancelled AndAlso Now < until
			Threading.Thread.Sleep(20)
		End While
		Assert.False(GlobalState.IsCancelled, "the scan did not end")
	End Sub

	''' <summary>Stops a running scan, unpauses, closes the disk, clears GlobalState.ActiveHost and removes the made folders.</summary>
	Friend Sub EndScan()
		BlockWriter.Suspended = False
		If GlobalState.IsCancelled Then
			GlobalState.IsRunning = True
			WaitForScan()
		End If
		GlobalState.IsRunning = False
		Dim disk = TryCast(GlobalState.ActiveHost, AppInfo.SizedFileEntry)
		If disk IsNot Nothing Then disk.Close()
		GlobalState.ActiveHost = Nothing
		For Each place As String In made
			If Directory.Exists(place) Then Directory.Delete(place, True)
		Next
		made.Clear()
	End Sub

	''' <summary>The entry reached from folder by the names in path, or Nothing.</summary>
	Friend Function Find(ByVal folder As FoundFolders.ExplorerItem, ByVal ParamArray path As String()) As CacheKey
		Dim item As CacheKey = folder
		For Each name In path
			Dim f = TryCast(item, FoundFolders.ExplorerItem)
			If f Is Nothing Then Return Nothing
			item = f.GetMatches().FirstOrDefault(Function(c) c.GetDisplayName() = name)
		Next
		Return item
	End Function

	''' <summary>The one folder directly in folder.</summary>
	Friend Function SubFolder(ByVal folder As FoundFolders.ExplorerItem) As FoundFolders.ExplorerItem
		Return folder.GetMatches().OfType(Of FoundFolders.ExplorerItem)().Single()
	End Function

	''' <summary>The sorted names of the entries directly in folder.</summary>
	Friend Function Names(ByVal folder As CacheKey) As String()
		Return DirectCast(folder, FoundFolders.ExplorerItem).GetMatches().Select(Function(c) c.GetDisplayName()).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
	End Function

	''' <summary>A found file's bytes, read through the driver in its slot as saving does.</summary>
	Friend Function ReadBack(ByVal key As CacheKey) As Byte()
		Using ms As New MemoryStream()
			GlobalState.Drivers(CInt(key.GetFsType())).Read(key, ms, Long.MaxValue, Nothing)
			Return ms.ToArray()
		End Using
	End Function

	''' <summary>Writes the low size bytes of value at offset.</summary>
	Friend Sub Put(ByVal img As Byte(), ByVal offset As Long, ByVal value As Long, ByVal size As Integer)
		Array.Copy(BitConverter.GetBytes(value), 0, img, offset, size)
	End Sub

	' md members, in sectors: chunk, where member data starts (v1.2 superblock at sector 8), data per member.
	Friend Const Chunk As Integer = 16, DataOff As Integer = 16, DataSize As Integer = 256

	''' <summary>Member images with an md v1.2 superblock (uuid id, role = device number).</summary>
	Friend Function V12Members(ByVal level As Integer, ByVal layout As Integer, ByVal n As Integer, ByVal id As Integer) As Byte()()
		Dim imgs(n - 1)() As Byte
		For role = 0 To n - 1
			Dim img((DataOff + DataSize) * 512 - 1) As Byte, sb = 8 * 512
			Put(img, sb, &HA92B4EFCL, 4) : Put(img, sb + 4, 1, 4) : Put(img, sb + 16, id, 4)
			Put(img, sb + 72, level, 4) : Put(img, sb + 76, layout, 4) : Put(img, sb + 80, DataSize, 8)
			Put(img, sb + 88, Chunk, 4) : Put(img, sb + 92, n, 4) : Put(img, sb + 128, DataOff, 8)
			Put(img, sb + 136, DataSize, 8) : Put(img, sb + 144, 8, 8) : Put(img, sb + 160, role, 4)
			Put(img, sb + 220, 384, 4)
			For slot = 0 To n - 1
				Put(img, sb + 256 + 2 * slot, slot, 2)
			Next
			imgs(role) = img
		Next
		Return imgs
	End Function

	''' <summary>Calls a private method of form by name.</summary>
	Friend Function Invoke(ByVal form As MainForm2, ByVal name As String, ByVal ParamArray args As Object()) As Object
		Return GetType(MainForm2).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, args)
	End Function

End Module
