Partial Friend NotInheritable Class MergedDictionary(Of T0, T1)
	Implements IEnumerable(Of KeyValuePair(Of T0, T1))

    ''' <summary>The merged dictionaries, enumerated one after another.</summary>
    Private ReadOnly parts As New List(Of Dictionary(Of T0, T1))

    ''' <summary>Adds to the last dictionary, making one if there is none.</summary>
    Friend Sub Add(ByVal key As T0, ByVal value As T1)
        If parts.Count = 0 Then parts.Add(New Dictionary(Of T0, T1))
        parts(parts.Count - 1).Add(key, value)
    End Sub

    Friend Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of T0, T1)) Implements IEnumerable(Of KeyValuePair(Of T0, T1)).GetEnumerator
        Return New Enumerator2(parts)
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' Класс для последовательного перечисления элементов вложенных коллекций. Реализует IEnumerator.
    Friend Class Enumerator2
        Implements IEnumerator(Of KeyValuePair(Of T0, T1))

        ''' <summary>
        ''' Keeps the caller's list itself. Dictionaries added to or removed from it during
        ''' enumeration change what MoveNext visits.
        ''' </summary>
        Private ReadOnly dictionaries As List(Of Dictionary(Of T0, T1))

        Private index As Integer = 0 ' В этом индексном поле хранится номер
        '                           ' текущей последовательности (вложенной коллекции), из которой в данный
        '                           ' момент выбираются элементы. Номера последовательностей идут по возрастанию
        '                           ' и соответствуют порядку элементов в dictionaries.

        Private currentEnumerator As IEnumerator ' Энумератор текущей последовательности.

        ''' <summary>
        ''' Calling Reset puts a new enumerator in the same state as one that has been reset: index
        ''' -1 and no current enumerator.
        ''' </summary>
        Public Sub New(lists As List(Of Dictionary(Of T0, T1)))
            dictionaries = lists
            Reset()
        End Sub

        ''' Gets the current element in the collection.
        Friend ReadOnly Property Current As KeyValuePair(Of T0, T1) Implements IEnumerator(Of KeyValuePair(Of T0, T1)).Current
            Get
                ' index -1 means MoveNext has not been called since construction or Reset.
                If index < 0 Then _
                    Throw New InvalidOperationException(StringTable.GetString(-1732816583))
                If currentEnumerator Is Nothing Then _
                    Throw New InvalidOperationException(StringTable.GetString(-1732816605))

                Dim result As Object = currentEnumerator.Current
                ' Current is a structure, so returning Nothing gives a pair with default key and
                ' default value.
                If result Is Nothing Then
                    Return Nothing
                Else
                    Return DirectCast(result, KeyValuePair(Of T0, T1))
                End If
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object _
            Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        ''' Advances the enumerator to the next element of the collection.
        Friend Function MoveNext() As Boolean
            ' Before the first MoveNext there must be no inner enumerator. The assert checks the
            ' state Reset leaves.
            If index < 0 Then
                Trace.Assert(currentEnumerator Is Nothing)
            End If

            ' Пробуем получить следующий элемент в текущей последовательности.
            If currentEnumerator IsNot Nothing AndAlso currentEnumerator.MoveNext() Then
                Return True ' Нашли элемент в текущей последовательности - 
                '             это возврат.
            End If
            currentEnumerator = Nothing ' Теперь выполняем переход на следующую последоват-
            '             ельность, сбрасывая энумератор текущей.

            ' Если следующей последовательности нет, перечисление закончено, возвращаем False.
            If index = dictionaries.Count - 1 Then Return False

            ' Example: with three dictionaries index goes -1, 0, 1, 2. At 2 the check above ends
            ' the enumeration, and with an empty list it ends at -1 on the first call.
            index += 1
            currentEnumerator = dictionaries(index).GetEnumerator() ' Получаем энумератор следующей последовательности.

            ' Делаем в новой последовательности первый доступный
            ' элемент текущим; пустая последовательность пропускается.
            Return MoveNext()
        End Function

        ''' <summary>
        ''' MoveNext is Friend and not itself the interface member, so the interface call is
        ''' forwarded here.
        ''' </summary>
        Private Function IEnumerator_MoveNext() As Boolean _
            Implements IEnumerator.MoveNext
            Return MoveNext()
        End Function

        ''' Sets the enumerator to its initial position, which is before the first element in the collection.
        Friend Sub Reset()
            currentEnumerator = Nothing
            ' -1 means no dictionary selected yet, and the next MoveNext moves to dictionary 0.
            index = -1
        End Sub

        '''  Sets the enumerator to its initial position, which is before the first element in the collection.
        Private Sub IEnumerator_Reset() Implements IEnumerator.Reset
            Reset()
        End Sub

        Private disposedValue As Boolean
        ''' <summary>
        ''' Only sets the flag. Nothing is released, so Dispose does not change how the enumerator
        ''' behaves.
        ''' </summary>
        Protected Sub Dispose(ByVal disposing As Boolean)
            If Not disposedValue Then
                If disposing Then

                End If
            End If
            disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Этот код добавлен Visual Basic для правильной реализации шаблона высвобождаемого класса.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Class
