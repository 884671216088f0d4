''' <summary>
''' Keeps a set of Long values as sorted, disjoint inclusive ranges stored flat in one list, each
''' range being a start at an even index followed by its end. The add methods merge overlapping or
''' adjacent ranges to keep this order. Every lookup can therefore binary search and read membership
''' from the parity of the found or insertion index. The total count is cached until a change clears
''' it, and Save and Load move the list through LongIO behind a fixed marker.
''' </summary>
Friend NotInheritable Class IntervalSet

  Private list As List(Of Long)
  ''' <summary>
  ''' Total number of values held; -1 marks it stale so CountValues recomputes, while RemoveFirst
  ''' decrements it in place.
  ''' </summary>
  Private CachedValue As Long = -1

  Public Sub New()

    list = New List(Of Long)(1024)

  End Sub

  Friend Sub Save()

    ' Fixed marker that Load asserts before reading, followed by the entry count and then the
    ' entries in order.
    LongIO.WriteLong(9626517791733640L)
    LongIO.WriteLong(list.Count)
    For i As Integer = 0 To list.Count - 1
      LongIO.WriteLong(list(i))
    Next i

  End Sub

  Friend Shared Function Load() As IntervalSet

    Trace.Assert(LongIO.ReadLong() = 9626517791733640L)
    Dim n As Integer = CInt(LongIO.ReadLong())
    Dim il As New IntervalSet
    il.CachedValue = -1
    il.list.Capacity = n
    For i As Integer = 0 To n - 1
      il.list.Add(LongIO.ReadLong())
    Next i
    Return il

  End Function

  ' check if list is empty
  Friend Function IsEmpty() As Boolean

    Return list.Count = 0

  End Function

  ' get the first value, starting at Value, that is not in one of the ranges
  Friend Function NextMissing(ByVal Value As Long) As Long

    ' an empty list is a special case
    If list.Count = 0 Then Return Value

    ' A hit at an even index means Value starts a range and at an odd index that it ends one;
    ' either way the first missing value follows that range's end.
    Dim index As Integer = list.BinarySearch(Value)
    If index >= 0 Then
      If (index And 1) = 0 Then
        Return list(index + 1) + 1
      Else
        Return list(index) + 1
      End If
    End If
    ' The complement of a miss is the insertion point: even means Value lies in a gap and is
    ' missing itself, odd means it sits inside the range ending at list(index); with {3,5,9,9},
    ' NextMissing(4) gets index 1 and returns 6.
    index = index Xor -1
    If (index And 1) = 0 Then Return Value
    Return list(index) + 1

  End Function

  Private Sub IncListCapacityIfNeeded()

    ' Grows by 20% once fewer than 10 free slots remain, ahead of the two-entry inserts.
    If list.Capacity < list.Count + 10 Then
      list.Capacity = CInt(list.Capacity * 1.2) ' inc capacity by 20%
    End If

  End Sub

  ' add a single number
  Friend Sub AddValue(ByVal Value As Long)

    ' an empty list is a special case
    If list.Count = 0 Then
      CachedValue = -1
      list.Add(Value)
      list.Add(Value)
      Return
    End If

    Dim index As Integer = list.BinarySearch(Value)
    ' Value equals a range bound, so it is already held and the cache stays valid.
    If index >= 0 Then Return
    CachedValue = -1
    index = index Xor -1
    ' An odd insertion point lies inside a range, so nothing changes.
    If (index And 1) = 0 Then
      ' Extend the previous range's end, then merge with the next range if they now touch;
      ' {3,5,7,9} plus 6 sets the end to 6, sees 7 follows, and removes entries 2 and 1 to give
      ' {3,9}.
      If index - 1 >= 0 AndAlso list(index - 1) = Value - 1 Then
        list(index - 1) = Value
        If index < list.Count Then
          If list(index - 1) + 1 = list(index) Then
            list.RemoveAt(index)
            list.RemoveAt(index - 1)
          End If
          Return
        End If
      Else
        If index < list.Count AndAlso list(index) = Value + 1 Then
          list(index) = Value
          Return
        End If
        IncListCapacityIfNeeded()
        list.InsertRange(index, New Long() {Value, Value})
      End If
    End If

  End Sub

  ' add a range of numbers 
  Friend Sub AddRange(ByVal Value As Long, ByVal Count As Long)

    CachedValue = -1
    Trace.Assert(Count > 0)

    If Count = 1 Then
      AddValue(Value)
      Return
    End If

    Dim lo As Long = Value
    Dim hi As Long = Value + Count - 1
    If list.Count = 0 Then
      list.Add(lo)
      list.Add(hi)
      Return
    End If
    ' Afterwards list(index) is the start of the range that will hold lo: an existing range
    ' containing or adjoining lo, or a newly inserted {lo, lo}.
    Dim index As Integer = list.BinarySearch(lo)
    If index >= 0 Then
      If (index And 1) <> 0 Then
        lo = list(index - 1)
        index -= 1
      End If
    Else
      index = index Xor -1
      If (index And 1) = 0 Then
        If index > 0 AndAlso list(index - 1) = lo - 1 Then
          index -= 2
          lo = list(index)
        Else
          IncListCapacityIfNeeded()
          list.InsertRange(index, New Long() {lo, lo})
        End If
      Else
        lo = list(index - 1)
        index -= 1
      End If
    End If
    ' Likewise list(index2) becomes the end of the range holding hi; this search runs after any
    ' insert above, so its index accounts for it.
    Dim index2 As Integer = list.BinarySearch(hi)
    If index2 >= 0 Then
      If (index2 And 1) <> 1 Then
        hi = list(index2 + 1)
        index2 += 1
      End If
    Else
      index2 = index2 Xor -1
      If (index2 And 1) = 0 Then
        If index2 < list.Count AndAlso list(index2) = hi + 1 Then
          index2 += 1
          hi = list(index2)
        Else
          IncListCapacityIfNeeded()
          list.InsertRange(index2, New Long() {hi, hi})
          index2 += 1
        End If
      Else
        hi = list(index2)
      End If
    End If
    Trace.Assert((index And 1) = 0)
    Trace.Assert((index2 And 1) <> 0)
    ' Dropping every entry between the two joins all covered ranges into one pair; {1,2,10,12}
    ' plus 4..6 becomes {1,2,4,4,6,6,10,12} with index 2 and index2 5, and removing entries 3 and
    ' 4 leaves {1,2,4,6,10,12}.
    Dim n As Integer = index2 - index - 1
    If n > 0 Then
      list.RemoveRange(index + 1, n)
    End If

  End Sub

  ' check if a value is in one of the intervals
  Friend Function ContainsValue(ByVal Value As Long) As Boolean

    ' an empty list is a special case
    If list.Count = 0 Then Return False

    Dim index As Integer = list.BinarySearch(Value)
    ' A bound always lies in its own range.
    If index >= 0 Then Return True
    index = index Xor -1
    Return (index And 1) <> 0

  End Function

  ' enumerate all intervals
  Friend Function GetRanges() As List(Of ValueRange)

    If list.Count = 0 Then Return New List(Of ValueRange)()

    Trace.Assert((list.Count And 1) = 0)

    Dim result As New List(Of ValueRange)(list.Count \ 2)
    For i As Integer = 0 To list.Count - 1 Step 2
      result.Add(New ValueRange(list(i), list(i + 1) - list(i) + 1))
    Next i

    Return result

  End Function

  ' clear all
  Friend Sub Reset()

    list.Clear()
    CachedValue = -1

  End Sub

  ' get the number of all elements
  Friend Function CountValues() As Long

    If CachedValue >= 0 Then Return CachedValue
    If list.Count = 0 Then Return 0
    Trace.Assert((list.Count And 1) = 0)

    Dim n As Long = 0
    For i As Integer = 0 To list.Count - 1 Step 2
      ' Bounds are inclusive, so {3,5,9,9} counts 3 plus 1, giving 4.
      n += list(i + 1) - list(i) + 1
    Next i
    CachedValue = n

    Return n

  End Function

  ' get and remove the smallest element
  Public Function RemoveFirst() As Long

    ' CountValues refreshes the cache first, so the decrement below keeps it exact.
    Trace.Assert(CountValues() > 0)

    Trace.Assert(list.Count >= 2)
    Dim Value As Long = list(0)

    CachedValue -= 1

    ' Bump the first range's start, or drop the pair when it held one value.
    If list(0) < list(1) Then
      list(0) += 1
    ElseIf list(0) = list(1) Then
      list.RemoveRange(0, 2)
    Else
      Trace.Assert(False)
    End If

    Return Value

  End Function

End Class

''' <summary>One range of an IntervalSet: its first value and how many values it holds.</summary>
Friend Structure ValueRange
  Friend Start As Long
  Friend Count As Long

  Friend Sub New(ByVal start As Long, ByVal count As Long)
    Me.Start = start
    Me.Count = count
  End Sub
End Structure
