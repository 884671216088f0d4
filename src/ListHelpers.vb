''' <summary>
''' Rows of the virtual FileList: one ItemView per found item, filled into a ListViewItem on demand.
''' Columns: name, detail (file system), size, modified, and the path when a fifth column is shown.
''' </summary>
Friend Module ListHelpers

	''' <summary>Set when the rows may show stale text; the next FillItem rebuilds cached texts.</summary>
	Friend Dirty As Boolean = True
	Private _generation As Integer

	Friend ReadOnly NameComparer As IComparer(Of CacheKey) = New DisplayNameComparer()

	Friend NotInheritable Class ItemView
		Private ReadOnly _item As CacheKey
		Private _texts As String()
		Private _stamp As Integer = -1

		Friend Sub New(ByVal item As CacheKey)
			_item = item
		End Sub

		Friend ReadOnly Property Item() As CacheKey
			Get
				Return _item
			End Get
		End Property

		''' <summary>A folder's size is the total of what it holds.</summary>
		Friend ReadOnly Property Size() As Long
			Get
				If TypeOf _item Is FoundFolders.ExplorerItem Then Return DirectCast(_item, FoundFolders.ExplorerItem).GetTotalSize()
				Return _item.Size
			End Get
		End Property

		Friend ReadOnly Property Modified() As Date
			Get
				If _item.LastWriteTime Is Nothing Then Return Date.MinValue
				Return _item.LastWriteTime.Timestamp
			End Get
		End Property

		Friend Function GetTexts() As String()
			If _texts Is Nothing OrElse _stamp <> _generation Then
				Dim modifiedText As String = String.Empty
				If Modified <> Date.MinValue Then modifiedText = Modified.ToString()
				_texts = New String() {_item.GetDisplayName(), _item.GetFsType().ToString(), AppState.FormatSize(Size), modifiedText, _item.GetPath()}
				_stamp = _generation
			End If
			Return _texts
		End Function
	End Class

	''' <summary>Fills one row of a virtual list; the row's Tag is the found item.</summary>
	Friend Sub FillItem(ByVal view As ItemView, ByVal item As ListViewItem, ByVal list As ListView)
		If Dirty Then
			_generation += 1
			Dirty = False
		End If
		Dim texts As String() = view.GetTexts()
		item.Text = texts(0)
		For column As Integer = 1 To Math.Min(list.Columns.Count, texts.Length) - 1
			item.SubItems.Add(texts(column))
		Next
		item.Tag = view.Item
	End Sub

	Private NotInheritable Class DisplayNameComparer
		Implements IComparer(Of CacheKey)
		Public Function Compare(ByVal x As CacheKey, ByVal y As CacheKey) As Integer Implements IComparer(Of CacheKey).Compare
			Return StringComparer.OrdinalIgnoreCase.Compare(x.GetDisplayName(), y.GetDisplayName())
		End Function
	End Class

End Module
