''' <summary>
''' Holds a non-null Enum value as a FieldValue of kind 9. Both setters reject Nothing. AssignFrom
''' and SetBoxedValue convert incoming values into the wrapper's current enum type, and AssignFrom
''' accepts ten source kinds.
''' </summary>
Friend NotInheritable Class EnumWrapper
	Inherits FieldValue
	Private _value As [Enum]

	Public Sub New(ByVal value_ As [Enum])
		If value_ Is Nothing Then Throw New ArgumentException()
		_value = value_
	End Sub

	Public Function GetEnumValue() As [Enum]
		Return _value
	End Function

	Public Sub SetEnumValue(ByVal newValue_ As [Enum])
		If newValue_ Is Nothing Then Throw New ArgumentException()

		_value = newValue_

	End Sub

	Public Overrides Function GetBoxedValue() As Object
		Return GetEnumValue()
	End Function

	Public Overrides Sub SetBoxedValue(ByVal newValue_ As Object)
		' Parses the text of newValue_ as a member name or number of the current enum type.
		' Enum.Parse throws on text that matches neither, and a Nothing argument fails at
		' ToString.
		SetEnumValue(DirectCast([Enum].Parse(GetEnumValue().GetType(), newValue_.ToString()), [Enum]))
	End Sub

	Public Overrides Function GetKind() As Integer
		Return 9
	End Function

	Public Overrides Function AssignFrom(ByVal other As FieldValue) As FieldValue
		' The state id is copied after the value, so both stay as they were if a conversion below
		' throws.
		Dim otherId As Integer = other.GetKind()
		Select Case otherId
			Case 9
				'conversion shortcut faster
				Dim ourType As Type = _value.GetType()
				Dim otherValue As [Enum] = DirectCast(other, EnumWrapper).GetEnumValue()
				' An enum of another type is carried over by its numeric value, so a member worth
				' 2 becomes this type's value 2.
				If otherValue.GetType() Is ourType Then
					SetEnumValue(otherValue)
				Else
					'try to convert reflexion
					SetEnumValue(DirectCast([Enum].ToObject(ourType, otherValue), [Enum]))
				End If

			Case 7
				SetEnumValue(DirectCast([Enum].ToObject(_value.GetType(), DirectCast(other, ShortField).GetValue()), [Enum]))

			Case 13
				SetEnumValue(DirectCast([Enum].ToObject(_value.GetType(), DirectCast(other, Int64Value).GetValue()), [Enum]))

			Case 23
				SetEnumValue(DirectCast([Enum].ToObject(_value.GetType(), DirectCast(other, ByteField).GetValue()), [Enum]))

			Case 6
				SetEnumValue(DirectCast([Enum].ToObject(_value.GetType(), DirectCast(other, Int16Value).GetValue()), [Enum]))

			Case 18
				SetEnumValue(DirectCast([Enum].ToObject(_value.GetType(), DirectCast(other, ByteOperand).GetValue()), [Enum]))

			Case 1
				SetEnumValue(DirectCast([Enum].ToObject(_value.GetType(), DirectCast(other, BoolOperand).GetValue()), [Enum]))

			Case 22
				SetEnumValue(DirectCast([Enum].ToObject(_value.GetType(), DirectCast(other, SByteValue).GetSByteValue()), [Enum]))

			Case 0
				SetEnumValue(DirectCast([Enum].ToObject(_value.GetType(), DirectCast(other, BoolField).GetValue()), [Enum]))

			Case 14
				SetEnumValue(DirectCast([Enum].ToObject(_value.GetType(), DirectCast(other, ObjectBox).GetValue()), [Enum]))

			' Any other kind throws here before the value or the state id changes. Enum.ToObject
			' also accepts numbers that name no member, so such values are stored as they are.
			Case Else
				Throw New ArgumentOutOfRangeException()
		End Select
		SetStateId(other.GetStateId())
		Return Me
	End Function

	''' <summary>
	''' The copy holds the same enum value and carries this wrapper's state id.
	''' </summary>
	Public Overrides Function Clone() As FieldValue
		Dim result As New EnumWrapper(_value)
		result.SetStateId(GetStateId())
		Return result
	End Function

End Class
