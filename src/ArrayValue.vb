' Holds an Array as a field value and moves it to and from other field values. ReadValue and
' WriteValue go through GetItems and SetItems. Clone makes a new holder with the same array
' reference and the same dirty mark. CopyFrom takes the array from a kind-14 ObjectBox or a
' kind-17 ArrayValue and throws for any other kind.
Option Strict On

Friend NotInheritable Class ArrayValue
    Inherits FieldValue
    Private storedItems As Array
    Public Function GetItems() As Array
        Return storedItems
    End Function
    Public Sub SetItems(ByVal value As Array)
        storedItems = value

    End Sub

    Public Overrides Function ReadValue() As Object
        Return GetItems()
    End Function

    Public Overrides Sub WriteValue(ByVal value As Object)
        SetItems(CType(value, Array))
    End Sub

    Public Overrides Function Clone() As FieldValue
        Dim copy As New ArrayValue
        copy.SetItems(storedItems)
        copy.WriteDirtyPartHere(WrittenDirtyPartHere())

        Return copy

    End Function

    Public Overrides Function KindCode() As Integer
        Return 17
    End Function

    Public Overrides Function CopyFrom( _
        ByVal source As FieldValue) As FieldValue

        ' The dirty mark is copied before the kind is checked, so a source of another kind still
        ' changes it before the exception is thrown.
        Me.WriteDirtyPartHere( _
            source.WrittenDirtyPartHere())

        Select Case source.KindCode()
            Case 14
                Me.SetItems( _
                    CType(CType(source, ObjectBox).GetValue(), Array))

            Case 17
                Me.SetItems( _
                    CType(source, ArrayValue).GetItems())

            Case Else
                Throw New ArgumentOutOfRangeException()

        End Select

        Return Me

    End Function

End Class
