''' <summary>
''' Reads an OLE2 compound file (the container of Word 97-2003 documents): header, FAT and DIFAT,
''' mini FAT and mini stream, and the directory, so that a stream can be read by name.
''' </summary>
Friend Module PackageReader

	Friend NotInheritable Class ArchiveStream

		Private Const FreeSector As Integer = -1
		Private Const NoStream As Integer = -1

		Private Structure DirectoryEntry
			Friend Name As String
			Friend Kind As Byte
			Friend Left As Integer
			Friend Right As Integer
			Friend Child As Integer
			Friend Start As Integer
			Friend Size As Long
		End Structure

		Private ReadOnly _data As Byte()
		Private ReadOnly _sectorSize As Integer
		Private ReadOnly _miniSectorSize As Integer
		Private ReadOnly _miniCutoff As Long
		Private ReadOnly _fat As New List(Of Integer)
		Private ReadOnly _miniFat As New List(Of Integer)
		Private ReadOnly _entries As New List(Of DirectoryEntry)
		Private ReadOnly _miniStream As Byte()

		''' <summary>
		''' Reads the whole compound file from reader. Streams are looked up among the children of
		''' the root (the one caller passes an empty storageName).
		''' </summary>
		Friend Sub New(ByVal reader As IO.BinaryReader, ByVal storageName As String)
			reader.BaseStream.Seek(0, IO.SeekOrigin.Begin)
			_data = reader.ReadBytes(CInt(Math.Min(reader.BaseStream.Length, Integer.MaxValue)))
			If _data.Length < 512 OrElse BitConverter.ToUInt64(_data, 0) <> &HE11AB1A1E011CFD0UL Then
				Throw New IO.InvalidDataException()
			End If
			_sectorSize = 1 << BitConverter.ToUInt16(_data, &H1E)
			_miniSectorSize = 1 << BitConverter.ToUInt16(_data, &H20)
			_miniCutoff = BitConverter.ToUInt32(_data, &H38)

			' The sector numbers of the FAT: 109 in the header, the rest in the DIFAT chain.
			Dim fatSectors As New List(Of Integer)
			For i As Integer = 0 To 108
				Dim sector As Integer = BitConverter.ToInt32(_data, &H4C + i * 4)
				If sector >= 0 Then fatSectors.Add(sector)
			Next
			Dim difat As Integer = BitConverter.ToInt32(_data, &H44)
			Dim difatCount As Integer = BitConverter.ToInt32(_data, &H48)
			Dim perSector As Integer = _sectorSize \ 4
			Do While difat >= 0 AndAlso difatCount > 0
				For i As Integer = 0 To perSector - 2
					Dim sector As Integer = ReadInt(difat, i * 4)
					If sector >= 0 Then fatSectors.Add(sector)
				Next
				difat = ReadInt(difat, (perSector - 1) * 4)
				difatCount -= 1
			Loop
			For Each sector As Integer In fatSectors
				For i As Integer = 0 To perSector - 1
					_fat.Add(ReadInt(sector, i * 4))
				Next
			Next

			Dim miniFat As Byte() = ReadChain(BitConverter.ToInt32(_data, &H3C), -1)
			For i As Integer = 0 To miniFat.Length - 4 Step 4
				_miniFat.Add(BitConverter.ToInt32(miniFat, i))
			Next

			Dim directory As Byte() = ReadChain(BitConverter.ToInt32(_data, &H30), -1)
			For offset As Integer = 0 To directory.Length - 128 Step 128
				Dim entry As New DirectoryEntry
				Dim nameLength As Integer = Math.Min(BitConverter.ToUInt16(directory, offset + &H40), 64)
				entry.Name = System.Text.Encoding.Unicode.GetString(directory, offset, Math.Max(nameLength - 2, 0))
				entry.Kind = directory(offset + &H42)
				entry.Left = BitConverter.ToInt32(directory, offset + &H44)
				entry.Right = BitConverter.ToInt32(directory, offset + &H48)
				entry.Child = BitConverter.ToInt32(directory, offset + &H4C)
				entry.Start = BitConverter.ToInt32(directory, offset + &H74)
				entry.Size = BitConverter.ToInt64(directory, offset + &H78)
				' Version 3 files (512-byte sectors) may leave garbage in the high half of the size.
				If _sectorSize = 512 Then entry.Size = entry.Size And &HFFFFFFFFL
				_entries.Add(entry)
			Next
			If _entries.Count = 0 Then Throw New IO.InvalidDataException()

			' The root entry holds the mini stream in regular sectors.
			_miniStream = ReadChain(_entries(0).Start, _entries(0).Size)
		End Sub

		Private Function ReadInt(ByVal sector As Integer, ByVal offset As Integer) As Integer
			Dim position As Long = CLng(sector + 1) * _sectorSize + offset
			If position + 4 > _data.Length Then Return FreeSector
			Return BitConverter.ToInt32(_data, CInt(position))
		End Function

		''' <summary>The bytes of a chain of regular sectors, cut to size when size is not -1.</summary>
		Private Function ReadChain(ByVal start As Integer, ByVal size As Long) As Byte()
			Dim out As New IO.MemoryStream
			Dim sector As Integer = start
			Dim steps As Integer = 0
			Do While sector >= 0 AndAlso sector < _fat.Count AndAlso steps <= _fat.Count
				Dim position As Long = CLng(sector + 1) * _sectorSize
				If position >= _data.Length Then Exit Do
				out.Write(_data, CInt(position), CInt(Math.Min(_sectorSize, _data.Length - position)))
				If size >= 0 AndAlso out.Length >= size Then Exit Do
				sector = _fat(sector)
				steps += 1
			Loop
			If size >= 0 AndAlso out.Length > size Then out.SetLength(size)
			Return out.ToArray()
		End Function

		Private Function ReadMiniChain(ByVal start As Integer, ByVal size As Long) As Byte()
			Dim out As New IO.MemoryStream
			Dim sector As Integer = start
			Dim steps As Integer = 0
			Do While sector >= 0 AndAlso out.Length < size AndAlso steps <= _miniFat.Count
				Dim position As Long = CLng(sector) * _miniSectorSize
				If position >= _miniStream.Length Then Exit Do
				out.Write(_miniStream, CInt(position), CInt(Math.Min(_miniSectorSize, _miniStream.Length - position)))
				If sector >= _miniFat.Count Then Exit Do
				sector = _miniFat(sector)
				steps += 1
			Loop
			If out.Length > size Then out.SetLength(size)
			Return out.ToArray()
		End Function

		''' <summary>Walks the red-black tree of siblings under a storage for a stream entry (kind 2).</summary>
		Private Function FindChild(ByVal node As Integer, ByVal name As String) As Integer
			Dim pending As New Stack(Of Integer)
			Dim seen As New HashSet(Of Integer)
			pending.Push(node)
			Do While pending.Count > 0
				Dim index As Integer = pending.Pop()
				If index < 0 OrElse index >= _entries.Count OrElse Not seen.Add(index) Then Continue Do
				Dim entry As DirectoryEntry = _entries(index)
				If entry.Kind = 2 AndAlso String.Equals(entry.Name, name, StringComparison.OrdinalIgnoreCase) Then Return index
				pending.Push(entry.Left)
				pending.Push(entry.Right)
			Loop
			Return NoStream
		End Function

		''' <summary>The bytes of the named stream, or Nothing when the storage holds no such stream.</summary>
		Friend Function ReadStream(ByVal streamName As String) As Byte()
			Dim index As Integer = FindChild(_entries(0).Child, streamName)
			If index < 0 Then Return Nothing
			Dim entry As DirectoryEntry = _entries(index)
			If entry.Size < _miniCutoff Then Return ReadMiniChain(entry.Start, entry.Size)
			Return ReadChain(entry.Start, entry.Size)
		End Function

	End Class

End Module
