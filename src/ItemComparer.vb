''' <summary>
''' Sorts the rows of FileList. Sorter keeps the clicked column and direction (1 or -1); ties fall
''' back to the previous column and direction, then to the name.
''' </summary>
Friend NotInheritable Class ItemComparer
	Implements IComparer(Of ListHelpers.ItemView)

	''' <summary>FileList's column indices.</summary>
	Friend Enum SortColumn
		Name = 0
		Detail = 1
		Size = 2
		Modified = 3
		Path = 4
	End Enum

	Friend Shared ReadOnly Sorter As New ItemComparer()

	Friend Column As SortColumn = SortColumn.Name
	Friend Direction As Integer = 1
	Friend PreviousColumn As SortColumn = SortColumn.Name
	Friend PreviousDirection As Integer = 1

	Private Shared Function CompareBy(ByVal column As SortColumn, ByVal x As ListHelpers.ItemView, ByVal y As ListHelpers.ItemView) As Integer
		Select Case column
			Case SortColumn.Size
				Return x.Size.CompareTo(y.Size)
			Case SortColumn.Modified
				Return x.Modified.CompareTo(y.Modified)
			Case SortColumn.Detail
				Return x.Item.GetFsType().CompareTo(y.Item.GetFsType())
			Case SortColumn.Path
				Return StringComparer.OrdinalIgnoreCase.Compare(x.Item.GetPath(), y.Item.GetPath())
			Case Else
				Return StringComparer.OrdinalIgnoreCase.Compare(x.Item.GetDisplayName(), y.Item.GetDisplayName())
		End Select
	End Function

	Public Function Compare(ByVal x As ListHelpers.ItemView, ByVal y As ListHelpers.ItemView) As Integer Implements IComparer(Of ListHelpers.ItemView).Compare
		Dim result As Integer = CompareBy(Column, x, y) * Direction
		If result = 0 Then result = CompareBy(PreviousColumn, x, y) * PreviousDirection
		If result = 0 Then result = CompareBy(SortColumn.Name, x, y)
		Return result
	End Function

End Class
