' Enumerates the keys of a SortedDictionary from an array copied out of it, so later changes to
' the dictionary are not seen until Reset runs again. The constructor calls Reset, which fills the
' array and sets the position before the first key. MoveNext advances the position, and Current
' reads the key there.
Option Explicit On
Option Infer Off
Imports System.Collections.Generic
Module SortedDictionaryKeys
    Friend NotInheritable Class SortedKeyEnumerator
        Implements IEnumerator(Of DictionaryKey)
        Public Sub New(ByVal source As SortedDictionary(Of DictionaryKey, Integer))
            Me.dictionary = source
            Me.Reset()
        End Sub

        Friend ReadOnly Property Current() As DictionaryKey Implements IEnumerator(Of DictionaryKey).Current
            Get
                ' Current throws before the first MoveNext (index -1) and once MoveNext has
                ' returned False.
                If Me.index < 0 Then
                    Throw New ArgumentException()
                End If
                If Me.index > UBound(Me.keyArray) Then
                    Throw New ArgumentException()
                End If
                Return Me.keyArray(Me.index)
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return Me.Current
            End Get
        End Property

        Friend Function MoveNext() As Boolean
            Me.index = Me.index + 1
            ' With three keys UBound is 2: the third call sets index 2 and returns True, the
            ' fourth sets 3 and returns False.
            Return Me.index <= UBound(Me.keyArray)
        End Function

        Private Function IEnumerator_MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            Return Me.MoveNext()
        End Function

        Friend Sub Reset()
            Me.index = -1
            ' For an empty dictionary this gives an empty array with UBound -1, so the first
            ' MoveNext returns False.
            ReDim Me.keyArray(Me.dictionary.Count - 1)
            ' The keys arrive in the dictionary's comparer order.
            Call Me.dictionary.Keys.CopyTo(Me.keyArray, 0)
        End Sub

        Private Sub IEnumerator_Reset() Implements System.Collections.IEnumerator.Reset
            Call Me.Reset()
        End Sub

        Protected Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposed Then
            End If
            Me.disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            System.GC.SuppressFinalize(Me)
        End Sub

        Private dictionary As SortedDictionary(Of DictionaryKey, Integer)
        Private keyArray() As DictionaryKey
        Private index As Integer = -1
        Private disposed As Boolean = False
    End Class

    ''' <summary>A key of the sorted dictionary; the order comes from the dictionary's comparer.</summary>
    Friend NotInheritable Class DictionaryKey
    End Class

End Module
