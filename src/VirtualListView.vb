''' <summary>FileList: a ListView in virtual mode, double-buffered so redrawing many rows does not flicker.</summary>
Friend Class VirtualListView
	Inherits ListView

	Public Sub New()
		MyBase.New()
		Me.DoubleBuffered = True
	End Sub

End Class
