    ''' Класс для перечисления ключей словаря. Реализует IEnumerator.
    Friend Class KeyEnumerator
        Implements IEnumerator(Of CacheKey)

        ''' <summary>
        ''' The dictionary the keys come from. It is only read, at construction and on each Reset.
        ''' </summary>
        Private ReadOnly source As Dictionary(Of CacheKey, Integer)

        ''' <summary>
        ''' A snapshot of the dictionary's keys, so later changes to the dictionary do not affect an
        ''' enumeration until Reset copies the keys again.
        ''' </summary>
        Private keys() As CacheKey

        ''' <summary>
        ''' Index into keys; -1 is the place before the first key.
        ''' </summary>
        Private position As Integer = -1

        Public Sub New(lookup As Dictionary(Of CacheKey, Integer))
            source = lookup
            Reset()
        End Sub

        Friend ReadOnly Property Current As CacheKey Implements IEnumerator(Of CacheKey).Current
            Get
                ' Both checks throw ArgumentException: before the first MoveNext, and once
                ' MoveNext has run past the last key.
                If position < 0 Then Throw New System.ArgumentException
                If position > UBound(keys) Then Throw New System.ArgumentException
                Return keys(position)
            End Get
        End Property

        Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        ''' <summary>
        ''' Position grows on every call, even past the end. With two keys, the calls give 0 and 1
        ''' (True), then 2, 3 and so on (False).
        ''' </summary>
        Friend Function MoveNext() As Boolean
            ' Переходим к следующему ключу.
            position += 1
            ' Если достигли конца, сообщаем об этом.
            Return position <= UBound(keys)
        End Function

        Private Function IEnumerator_MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return MoveNext()
        End Function

        Friend Sub Reset()
            position = -1
            ' An empty dictionary gives ReDim keys(-1), an empty array with UBound -1, so the
            ' first MoveNext returns False.
            ReDim keys(source.Count - 1)
            ' Сохраняем все ключи в массиве.
            source.Keys.CopyTo(keys, 0)
        End Sub

        Private Sub IEnumerator_Reset() Implements IEnumerator.Reset
            Reset()
        End Sub

#Region " IDisposable Support "

        Private disposedValue As Boolean = False

        Protected Sub Dispose(ByVal disposing As Boolean)
            If Not disposedValue Then
                If disposing Then

                End If
            End If
            disposedValue = True
        End Sub

        ' Этот код добавлен Visual Basic для правильной реализации шаблона высвобождаемого класса.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region
    End Class
