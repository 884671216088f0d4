' Holds a flags byte, a count and a parent reference behind plain accessors whose setters store
' any value without checks.
Option Strict On

Friend NotInheritable Class ItemInfo
	Private _flags As Byte
	Private _count As Integer
	Private _parent As ItemParent

	Public Function GetFlags() As Byte
		Return _flags
	End Function
	Public Sub SetFlags(ByVal newFlags_ As Byte)
		_flags = newFlags_
	End Sub
	Public Function GetCount() As Integer
		Return _count
	End Function

	Public Sub SetCount(ByVal newCount_ As Integer)
		_count = newCount_
	End Sub

	Public Function GetParent() As ItemParent
		Return _parent
	End Function

	Public Sub SetParent(ByVal newParent_ As ItemParent)
		_parent = newParent_
	End Sub
	''' <summary>
	''' The fields start as 0, 0 and Nothing.
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>What an ItemInfo names as its parent; it holds nothing of its own.</summary>
	Friend NotInheritable Class ItemParent
	End Class
End Class
