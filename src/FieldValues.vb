''' <summary>
''' Each class holds one typed value, a Single in FloatValue and an SByte in SByteValue, behind the
''' FieldValue base, which supplies a state id and a boxed get and set. Each class reports its own
''' code through GetTypeCode: 4 for FloatValue and 22 for SByteValue. CopyFrom on the target
''' switches on the source's code, uses DirectCast to cast the source to the class that owns that
''' code, and converts the value into the target's type. Clone and CopyFrom both carry the state id
''' along with the value, and CopyFrom returns the target itself. A source whose code is not listed
''' throws ArgumentOutOfRangeException.
''' </summary>
Friend NotInheritable Class FloatValue
    Inherits FieldValue
    Private _value As Single

    Public Function GetSingleValue() As Single
        Return _value
    End Function
    Public Sub SetSingleValue(ByVal value As Single)
        _value = value
    End Sub
    Public Overrides Function GetBoxedValue() As Object
        Return GetSingleValue()
    End Function
    ''' <summary>
    ''' Convert.ToSingle accepts any IConvertible, so numeric boxes and numeric strings both work,
    ''' and Nothing gives 0.
    ''' </summary>
    Public Overrides Sub SetBoxedValue(ByVal value As Object)
        SetSingleValue(Convert.ToSingle(value))
    End Sub

    ''' <summary>
    ''' Copies both the value and the state id into a new instance, so later sets on either one do
    ''' not touch the other.
    ''' </summary>
    Public Overrides Function Clone() As FieldValue
        Dim copy As New FloatValue
        copy.SetSingleValue(_value)
        copy.SetStateId(GetStateId)
        Return copy
    End Function


    Public Overrides ReadOnly Property GetTypeCode() As Integer
        Get
            Return 4
        End Get
    End Property

    Public Overrides Function CopyFrom(ByVal source As FieldValue) As FieldValue
        ' The state id is set before the switch, so it is taken over even when the source's code
        ' then throws.
        SetStateId(source.GetStateId)
        Select Case source.GetTypeCode()
            Case 4
                SetSingleValue(DirectCast(source, FloatValue).GetSingleValue())
            Case 0
                ' VB converts True to -1, not 1, so a true source gives -1.0 here and in the code
                ' 1 case.
                SetSingleValue(DirectCast(source, BoolField).GetBooleanValue())
            Case 7
                SetSingleValue(DirectCast(source, ShortField).GetInt16Value())
            Case 13
                ' A Single keeps 24 bits of mantissa, so large values round: 16777217 becomes
                ' 16777216.
                SetSingleValue(DirectCast(source, Int64Value).GetInt64Value())
            Case 23
                SetSingleValue(DirectCast(source, ByteField).GetByteValue())
            Case 22
                SetSingleValue(DirectCast(source, SByteValue).GetSByteValue())
            Case 6
                SetSingleValue(DirectCast(source, Int16Value).GetInt16Value())
            Case 18
                SetSingleValue(DirectCast(source, ByteOperand).GetByteValue())
            Case 1
                SetSingleValue(DirectCast(source, BoolOperand).GetBooleanValue())
            Case 11
                SetSingleValue(DirectCast(source, UInt32Value).GetUInt32Value())
            Case 9
                SetSingleValue(Convert.ToSingle(DirectCast(source, EnumWrapper).GetEnumValue()))
            Case 14
                SetSingleValue(DirectCast(source, ObjectBox).GetValue())
            Case Else
                Throw New ArgumentOutOfRangeException()
        End Select
        Return Me

    End Function
End Class
Friend NotInheritable Class SByteValue
    Inherits FieldValue
    Private _value As SByte

    Public Function GetSByteValue() As SByte
        Return _value
    End Function
    Public Sub SetSByteValue(ByVal value As SByte)
        _value = value
    End Sub
    Public Overrides Function GetBoxedValue() As Object
        Return GetSByteValue()
    End Function
    ''' <summary>
    ''' Each numeric box named here goes through VB's checked narrowing, so a value outside -128 to
    ''' 127, such as a Byte of 200, throws OverflowException.
    ''' </summary>
    Public Overrides Sub SetBoxedValue(ByVal value As Object)
        If TypeOf value Is Byte Then
            SetSByteValue(DirectCast(value, Byte))


        ElseIf TypeOf value Is Int16 Then
            SetSByteValue(DirectCast(value, Int16))


        ElseIf TypeOf value Is Int32 Then
            SetSByteValue(DirectCast(value, Int32))


        ElseIf TypeOf value Is Int64 Then
            SetSByteValue(DirectCast(value, Int64))


        ElseIf TypeOf value Is UInt16 Then
            SetSByteValue(DirectCast(value, UInt16))


        ElseIf TypeOf value Is UInt32 Then
            SetSByteValue(DirectCast(value, UInt32))


        ElseIf TypeOf value Is [UInt64] Then
            SetSByteValue(DirectCast(value, [UInt64]))


        ElseIf TypeOf value Is [Single] Then
            ' Fix truncates toward zero first, so 3.7 gives 3 and -3.7 gives -3, where CSByte
            ' alone would round 3.7 to 4.
            SetSByteValue(CSByte(Fix(DirectCast(value, [Single]))))


        ElseIf TypeOf value Is [Double] Then
            SetSByteValue(CSByte(Fix(DirectCast(value, [Double]))))


        Else
            ' Every other type, including strings and Boolean, goes through Convert.ToSByte, so
            ' True gives 1 here but -1 in CopyFrom, and Nothing gives 0.
            SetSByteValue(Convert.ToSByte(value))

        End If

    End Sub

    Public Overrides Function Clone() As FieldValue
        Dim copy As New SByteValue
        copy.SetSByteValue(_value)
        copy.SetStateId(GetStateId)
        Return copy
    End Function

    Public Overrides ReadOnly Property GetTypeCode() As Integer
        Get
            Return 22
        End Get
    End Property


    Public Overrides Function CopyFrom(ByVal source As FieldValue) As FieldValue
        SetStateId(source.GetStateId)
        Select Case source.GetTypeCode()
            Case 12
                SetSByteValue(Convert.ToSByte(DirectCast(source, ShortOperand).GetInt16Value()))
            Case 22
                SetSByteValue(DirectCast(source, SByteValue).GetSByteValue())
            Case 9
                SetSByteValue(Convert.ToSByte(DirectCast(source, EnumWrapper).GetEnumValue()))
            Case 0
                ' The VB conversion makes True -1 and False 0.
                SetSByteValue(DirectCast(source, BoolField).GetBooleanValue())
            Case 7
                SetSByteValue(DirectCast(source, ShortField).GetInt16Value())
            Case 13
                SetSByteValue(DirectCast(source, Int64Value).GetInt64Value())
            Case 6
                SetSByteValue(DirectCast(source, Int16Value).GetInt16Value())
            Case 18
                SetSByteValue(DirectCast(source, ByteOperand).GetByteValue())
            Case 23
                SetSByteValue(DirectCast(source, ByteField).GetByteValue())
            Case 1
                SetSByteValue(DirectCast(source, BoolOperand).GetBooleanValue())
            Case 14
                SetSByteValue(Convert.ToSByte(DirectCast(source, ObjectBox).GetValue()))
            Case 20
                ' The pointer is narrowed first to Integer and then to SByte, and either step
                ' throws when the value does not fit.
                SetSByteValue(CSByte(CInt(DirectCast(source, IntPtrOperand).GetIntPtrValue())))
            Case 4
                SetSByteValue(CSByte(Fix(DirectCast(source, FloatValue).GetSingleValue())))
            Case 11
                ' Under the checked conversion, any UInt32 above 127 throws OverflowException.
                SetSByteValue(DirectCast(source, UInt32Value).GetUInt32Value())
            Case Else
                Throw New ArgumentOutOfRangeException()
        End Select
        Return Me

    End Function
End Class
