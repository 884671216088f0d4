' Turns saved search settings and sets of number tables into text and back. Each Serialize writes
' its fields in a fixed order and ends every field with "|". Items inside a field are each
' followed by a backtick, and "*" stands for a list or array that is Nothing. The matching
' Deserialize splits on "|" and reads the fields by position, so both sides must keep the same
' order.
Imports System.Text

Partial Public Module Persistence

    Friend NotInheritable Class SearchState
        Friend Category As Kind
        Friend IsFlagged As Boolean
        Friend Weight As Int64
        Friend Items As New List(Of Integer)

        ''' <summary>The category of a saved search, stored as its number.</summary>
        Friend Enum Kind
            None = 0
        End Enum

        ''' <summary>
        ''' Example: Category 0, flagged, Weight 7 and Items {3, 5} give "0|1|7|2|3`5`|". With Items
        ''' set to Nothing the output is "0|1|7|*|".
        ''' </summary>
        Friend Function Serialize() As String
            Dim builder As New StringBuilder

            builder.Append((CInt(Category)).ToString & "|")
            If IsFlagged Then
                builder.Append("1")
            Else
                builder.Append("0")
            End If
            builder.Append("|"c)
            builder.Append(Weight.ToString & "|")

            If Items Is Nothing Then
                builder.Append("*|")
            Else
                builder.Append(Items.Count.ToString() & "|")
                For i = 0 To Items.Count - 1
                    builder.Append(Items(i).ToString & "`")
                Next
                builder.Append("|")
            End If



            Return builder.ToString()

        End Function

        Friend Shared Function Deserialize(ByVal text As String) As SearchState
            Dim result As New SearchState

            Dim parts() As String = Split(text, "|")

            result.Category = CType(CInt(parts(0)), Kind)
            result.IsFlagged = (parts(1) = "1")
            result.Weight = CLng(parts(2))

            ' "*" is the marker Serialize writes for an item list that is Nothing.
            If parts(3) = "*" Then
                result.Items = Nothing
                Return result
            End If
            Dim howMany As Integer = CInt(parts(3))

            ' The trailing backtick leaves an empty last piece, and the loop skips it by reading
            ' only the stored count.
            Dim values() As String = Split(parts(4), "`")

            For i = 0 To howMany - 1
                result.Items.Add(CInt(values(i)))
            Next

            Return result
        End Function
    End Class

    Friend NotInheritable Class ValueTableSet
        Friend Label As String = "*"
        Friend Version As Int64 = 0
        Friend Size As Int64 = 0
        Friend IsFinal As Boolean
        Friend LowScalars() As Double = Nothing
        Friend HighScalars() As Double = Nothing
        Friend LowMatrix(,) As Double = Nothing
        Friend HighMatrix(,) As Double = Nothing

        ''' <summary>
        ''' Writes dimension² values, not dimension values, each with eight decimals in the
        ''' invariant culture so the text parses the same on any machine.
        ''' </summary>
        Private Sub AppendVector(ByVal out As StringBuilder, ByVal values() As Double, ByVal dimension As Integer)
            If values Is Nothing Then
                If values Is Nothing Then
                    out.Append("*|")
                End If
            Else
                For i As Integer = 0 To CInt((dimension ^ 2) - 1)
                    out.Append(values(i).ToString("0.00000000", System.Globalization.CultureInfo.InvariantCulture))
                    out.Append("`"c)
                Next
                out.Append("|"c)
            End If
        End Sub
        Private Sub AppendMatrix(ByVal out As StringBuilder, ByVal values(,) As Double, ByVal dimension As Integer)
            If values Is Nothing Then
                out.Append("*|")
            Else
                ' Rows are written in order, and each row holds 2 × dimension values, which is the
                ' order ParseMatrix reads them back.
                For i As Integer = 0 To CInt((dimension ^ 2) - 1)
                    For j As Integer = 0 To (2 * dimension) - 1
                        out.Append(values(i, j).ToString("0.00000000", System.Globalization.CultureInfo.InvariantCulture))
                        out.Append("`"c)
                    Next
                Next
                out.Append("|"c)
            End If
        End Sub

        Friend Function Serialize() As String
            Dim builder As New StringBuilder

            builder.Append(Label & "|")
            builder.Append(Version.ToString & "|")
            builder.Append(Size.ToString & "|")
            If IsFinal Then
                builder.Append("1")
            Else
                builder.Append("0")
            End If
            builder.Append("|"c)

            ' The low tables use Size - 1 and the high tables use Size. With Size 3 this writes 4,
            ' 9, 4 × 4 = 16 and 9 × 6 = 54 values.
            AppendVector(builder, LowScalars, CInt(Size - 1))
            AppendVector(builder, HighScalars, CInt(Size))
            AppendMatrix(builder, LowMatrix, CInt(Size - 1))
            AppendMatrix(builder, HighMatrix, CInt(Size))

            Return builder.ToString()
        End Function

        Private Shared Sub ParseVector(ByVal fromS As String, ByVal dimension As Integer, ByRef values() As Double)
            If fromS = "*" Then
                values = Nothing
                Exit Sub
            End If

            ReDim values(CInt((dimension ^ 2) - 1))
            Dim list() As String = Split(fromS, "`")

            ' The count includes the empty piece after the last backtick, and the next line drops
            ' that piece.
            Trace.Assert(list.Length = (dimension ^ 2) + 1)

            ReDim Preserve list(UBound(list) - 1)

            For i As Integer = 0 To CInt((dimension ^ 2) - 1)
                values(i) = Double.Parse(list(i), System.Globalization.CultureInfo.InvariantCulture)
            Next

        End Sub

        Private Shared Sub ParseMatrix(ByVal fromS As String, ByVal dimension As Integer, ByRef values(,) As Double)
            If fromS = "*" Then
                values = Nothing
                Exit Sub
            End If

            ReDim values(CInt((dimension ^ 2) - 1), (2 * dimension) - 1)
            Dim list() As String = Split(fromS, "`")

            ReDim Preserve list(UBound(list) - 1)

            Dim i As Integer, j As Integer, index As Integer
            index = 0
            For i = 0 To CInt((dimension ^ 2) - 1)
                For j = 0 To (2 * dimension) - 1
                    values(i, j) = Double.Parse(list(index), System.Globalization.CultureInfo.InvariantCulture)
                    index += 1
                Next
            Next
        End Sub

        Friend Shared Function Deserialize(ByVal text As String) As ValueTableSet
            Dim vars() As String = Split(text, "|")
            Dim result As New ValueTableSet

            result.Label = vars(0)
            result.Version = CLng(vars(1))
            result.Size = CLng(vars(2))
            If vars(3) = "1" Then
                result.IsFinal = True
            Else
                result.IsFinal = False
            End If

            ' The fields are read in the order Serialize wrote them, with the same dimension for
            ' each one.
            ParseVector(vars(4), CInt(result.Size - 1), result.LowScalars)
            ParseVector(vars(5), CInt(result.Size), result.HighScalars)
            ParseMatrix(vars(6), CInt(result.Size - 1), result.LowMatrix)
            ParseMatrix(vars(7), CInt(result.Size), result.HighMatrix)

            Return result
        End Function
    End Class

    Friend NotInheritable Class DataFormatException
        Inherits Exception
        Public Sub New(ByVal msg As String)
            MyBase.New(msg)

        End Sub

    End Class

End Module
