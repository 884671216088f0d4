''' <summary>
''' Declares an integer X/Y pair and a binder contract that fills tree nodes and list views and
''' returns or clones child binders.
''' </summary>
Friend Structure Point2
    Public X As Integer
    Public Y As Integer
End Structure

Friend Interface ITreeBinder
    Sub BindNode(node As TreeNode)
    Sub FillListView(view As ListView, items As List(Of ListHelpers.ItemView))
    Sub FillListView2(view As ListView, items As List(Of ListHelpers.ItemView))
    ReadOnly Property IsFolder() As Boolean

    Function GetChildren() As List(Of ITreeBinder)
    Function Clone() As ITreeBinder
End Interface
