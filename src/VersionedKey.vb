''' <summary>
''' An integer key that carries a fixed version alongside a value that can change. Equality, the =
''' and &lt;&gt; operators, the hash and ToString all use only the value, so keys that differ only
''' in version are equal.
''' </summary>
Friend NotInheritable Class VersionedKey

	Private _value As Integer
	Private ReadOnly _version As Integer

	Public Sub New(ByVal value_ As Integer, ByVal version_ As Integer)
		SetValue(value_)
		_version = version_
	End Sub

	Public Function GetValue() As Integer
		Return _value
	End Function

	Public Sub SetValue(ByVal newValue_ As Integer)
		_value = newValue_
	End Sub

	Public Function GetVersion() As Integer
		Return _version
	End Function

	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		Dim other As VersionedKey = TryCast(obj, VersionedKey)
		If other Is Nothing Then
			Return False
		Else
			Return IsSameValue(other)
		End If
	End Function

	''' <summary>
	''' other must not be Nothing; Equals screens that case out first.
	''' </summary>
	Public Function IsSameValue(ByVal other As VersionedKey) As Boolean
		Return other.GetValue() = GetValue()
	End Function

	''' <summary>
	''' Two Nothing operands are equal. A Nothing left operand with a non-Nothing right one is not,
	''' and a Nothing right operand reaches Equals, which returns False.
	''' </summary>
	Public Shared Operator =(ByVal leftHand_ As VersionedKey, ByVal rightHand_ As VersionedKey) As Boolean
		If leftHand_ Is Nothing Then Return rightHand_ Is Nothing
		Return leftHand_.Equals(rightHand_)
	End Operator

	Public Shared Operator <>(ByVal leftHand_ As VersionedKey, ByVal rightHand_ As VersionedKey) As Boolean
		Return Not leftHand_ = rightHand_
	End Operator

	''' <summary>
	''' The hash follows the current value, so SetValue changes the hash of an existing key.
	''' </summary>
	Public Overrides Function GetHashCode() As Integer
		Return GetValue().GetHashCode()
	End Function

	Public Overrides Function ToString() As String
		Return GetValue().ToString()
	End Function
End Class
