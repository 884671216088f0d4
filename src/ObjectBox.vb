''' <summary>
''' Field value that holds any object reference and reports type code 14.
''' </summary>
Friend NotInheritable Class ObjectBox
    Inherits FieldValue

    Private boxedValue As Object

    Public Function GetValue() As Object
        Return Me.boxedValue
    End Function

    Public Sub SetValue(ByVal value As Object)
        Me.boxedValue = value
    End Sub

    Public Overrides Function ReadValue() As Object
        Return GetValue()
    End Function

    Public Overrides Sub WriteValue(ByVal value As Object)
        SetValue(value)
    End Sub

    Public Overrides Function GetTypeCode() As Integer
        Return 14
    End Function

    Public Overrides Function CopyFrom(ByVal [source] As FieldValue) As FieldValue
        ' The GetStateId value is carried over along with the value; Clone assigns the same object
        ' reference, so both boxes share it.
        Me.SetStateId([source].GetStateId())
        Me.SetValue([source].ReadValue())
        Return Me
    End Function

    Public Overrides Function Clone() As FieldValue
        Dim box As New ObjectBox
        box.SetValue(Me.boxedValue)
        box.SetStateId(Me.GetStateId())
        Return box

    End Function

End Class
