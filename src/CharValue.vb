''' <summary>
''' Holds one character as a field value, read and written either typed through GetChar and SetChar
''' or as an Object through GetValue and SetValue, and reports type code 21. AssignFrom converts
''' from another field value by switching on its type code, casting it to the matching class and
''' narrowing its content to a character, then copies the source's state id. Clone returns a new
''' instance with the same character and state id.
''' </summary>
Friend NotInheritable Class CharValue
    Inherits FieldValue

    Private _value As Char

    Public Function GetChar() As Char
        Return Me._value
    End Function

    Public Sub SetChar(ByVal value As Char)
        Me._value = value
    End Sub

    Public Overrides Function GetValue() As Object
        Return Me.GetChar()
    End Function

    Public Overrides Sub SetValue(ByVal value As Object)
        ' Convert.ToChar raises an exception for a value it cannot turn into a character, and the
        ' stored character then stays as it was.
        Me.SetChar(Convert.ToChar(value))
    End Sub

    Public Overrides Function GetTypeCode() As Integer
        Return 21
    End Function

    ''' <summary>
    ''' GetStateId is copied after the type switch, so an unknown code throws ArgumentOutOfRangeException
    ''' with SetStateId not yet applied and the character unchanged.
    ''' </summary>
    Public Overrides Function AssignFrom(ByVal value As FieldValue) As FieldValue
        Select Case value.GetTypeCode()
            Case 12
                ' Convert.ToChar raises OverflowException for a negative Int16, whereas the ChrW
                ' cases below wrap negatives, so ChrW(-1) gives U+FFFF.
                Me.SetChar(Convert.ToChar(CType(value, ShortOperand).GetInt16Value()))
            Case 13
                ' Only the low 16 bits are kept, so &H10041 becomes &H41.
                Me.SetChar(ChrW(CInt(CType(value, Int64Value).GetInt64Value() And &HFFFFL)))
            Case 23
                Me.SetChar(ChrW(CType(value, ByteField).GetByteValue()))
            Case 7
                Me.SetChar(ChrW(CType(value, ShortField).GetInt16Value()))
            Case 18
                Me.SetChar(ChrW(CType(value, ByteOperand).GetByteValue()))
            Case 1
                ' ChrW of a Boolean goes through its integer value, so True (-1) gives U+FFFF and
                ' False gives U+0000.
                Me.SetChar(ChrW(CType(value, BoolOperand).GetBooleanValue()))
            Case 6
                Me.SetChar(ChrW(CType(value, Int16Value).GetInt16Value()))
            Case 20
                Me.SetChar(ChrW(CType(CType(value, IntPtrOperand).GetIntPtrValue(), IntPtr).ToInt32() And &HFFFF))
            Case 10
                Me.SetChar(ChrW(CInt(CType(CType(value, UIntPtrOperand).GetUIntPtrValue(), UIntPtr).ToUInt32() And &HFFFFUI)))
            Case 14
                Me.SetChar(Convert.ToChar(CType(value, ObjectBox).GetValue()))
            Case 22
                Me.SetChar(ChrW(CType(value, SByteValue).GetSByteValue()))
            Case 0
                Me.SetChar(ChrW(CType(value, BoolField).GetBooleanValue()))
            Case 21
                Me.SetChar(CType(value, CharValue).GetChar())
            Case 9
                Me.SetChar(Convert.ToChar(CObj(CType(value, EnumWrapper).GetEnumValue())))
            Case Else
                Throw New ArgumentOutOfRangeException
        End Select
        Me.SetStateId(value.GetStateId())
        Return Me
    End Function

    ''' <summary>
    ''' The copy carries both the character and the GetStateId value.
    ''' </summary>
    Public Overrides Function Clone() As FieldValue
        Dim toBeReturned As _
            New CharValue
        toBeReturned.SetChar(Me._value)
        toBeReturned.SetStateId(Me.GetStateId())
        Return toBeReturned
    End Function
End Class
