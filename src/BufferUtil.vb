' Byte-buffer helpers for zero and fill checks, 256-bucket byte histograms with Shannon entropy in
' bits, and in-place XOR. IsZeroBuffer compares against a shared all-zero array through the C
' runtime memcmp; the other checks loop in managed code. Each entropy function counts byte values,
' then sums -p*log2(p) over the non-empty buckets.
Imports System.Runtime.InteropServices

Friend Module BufferUtil
  <DllImport("msvcrt.dll", EntryPoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)>
  Friend Function Memcmp(ByVal buf1 As Byte(), ByVal buf2 As Byte(), ByVal count As UIntPtr) As Integer
  End Function

  ''' <summary>
  ''' Serialises IsZeroBuffer, which may replace zeroBuffer with a larger array while another thread
  ''' is comparing against it.
  ''' </summary>
  Private syncRoot As New Object
  Private zeroBuffer(100000) As Byte
  Friend Function IsZeroBuffer(ByVal buffer() As Byte) As Boolean

    'Dieses API ist 200x schneller QueueCluster die VB "For/next" Schleife
    'Eine try Catch Prüfung habe ich mir vorerst gespart, für Massenumwandlungen adden.
    ' This API is 200x more faster as a 'for/step' loop
    ' Firther The 'Try/Catch'-check is not used - the User has to be sure not to  add irregular input


    SyncLock syncRoot
      If buffer.Length = 0 Then
        Return True
      Else
        ' Keeps the zero array longer than the compared length; ReDim without Preserve gives fresh
        ' zeroed elements, so a 200000-byte buffer gets a 200033-element array.
        If (buffer.Length + 32) > zeroBuffer.Length Then
          ReDim zeroBuffer(buffer.Length + 32)
        End If
        ' memcmp returns 0 only when every byte matches the zero array, meaning the whole buffer
        ' is zero.
        Return Memcmp(buffer, zeroBuffer, buffer.Length) = 0
      End If
    End SyncLock

  End Function

  Friend Function IsZeroRange(ByVal buffer() As Byte, ByVal start As Int32, ByVal count As Int32) As Boolean

    'Dieses Unterprogramm Das schnellste was ich kenne um einen Vergleich vorzunehmen


    For i As Int32 = start To (start + count - 1)
      ' A nonzero byte converts to True, so the scan stops at the first set byte.
      If buffer(i) Then Return False
    Next
    Return True

  End Function

  Friend Function IsConstantFillByte(ByVal buffer() As Byte) As Boolean

    ' Only buffers filled entirely with 0x00 or 0xFF count as constant; any other first byte fails
    ' at once.
    If Not buffer(0) = 0 And Not buffer(0) = &HFF Then Return False
    Dim fillByte As Byte = buffer(0)
    For index As Integer = 1 To buffer.Length - 1
      If buffer(index) <> fillByte Then Return False
    Next
    Return True
  End Function

  Friend Function IsConstantFill(ByVal buffer() As Byte) As Boolean
    Return IsConstantFillByte(buffer)
  End Function

  Friend Sub AccumulateHistogram(ByVal histogram() As Long, ByVal data() As Byte)
    Trace.Assert(histogram.Length = 256)
    Dim len As Int32 = data.Length
    For index As Int32 = 0 To len - 1
      histogram(data(index)) += 1
    Next

  End Sub
  Friend Function ComputeEntropy(ByVal histogram() As Long, ByVal total As Long) As Double

    Dim entropy As Double = 0
    For index As Integer = LBound(histogram) To UBound(histogram)

      Dim probability As Double = histogram(index) / CDbl(total)

      ' Empty buckets are skipped because log2(0) is undefined. For example, two buckets of 5 with
      ' a total of 10 give p = 0.5 each and 1.0 bit.
      If histogram(index) = 0 Then Continue For
      entropy -= probability * Math.Log(probability, 2)

    Next
    Return entropy

  End Function

  Friend Function ComputeEntropyOfPrefix(ByVal data() As Byte, ByVal maxLength As Int32) As Double 'Die Shannon Entropie

    Dim counts(255) As Long
    Dim mx As Int32 = Math.Min(maxLength, data.Length)

    For index As Int32 = 0 To mx - 1
      counts(data(index)) += 1
    Next

    Dim pb As Double = 0

    For i As Integer = LBound(counts) To UBound(counts)


      Dim pbx As Double = counts(i) / CDbl(mx)

      If counts(i) = 0 Then Continue For
      pb -= pbx * Math.Log(pbx, 2)
    Next

    Return pb
  End Function

  ''' <summary>
  ''' The caller owns histogram and totalCount and passes them back on every call, so the result is
  ''' the entropy of all data seen so far. Each chunk contributes at most maxLength bytes.
  ''' </summary>
  Friend Function ComputeIncrementalEntropy(ByVal histogram() As Long, ByVal data() As Byte, ByRef totalCount As Long, ByVal maxLength As Int32) As Double 'Die Shannon Entropie

    Trace.Assert(histogram.Length = 256)
    Dim mx As Int32 = Math.Min(maxLength, data.Length)

    totalCount += mx

    For index As Int32 = 0 To mx - 1
      histogram(data(index)) += 1
    Next

    Dim pb As Double = 0

    For bucket As Integer = LBound(histogram) To UBound(histogram)

      Dim pbx As Double = histogram(bucket) / CDbl(totalCount)

      If histogram(bucket) = 0 Then Continue For
      pb -= pbx * Math.Log(pbx, 2)

    Next

    Return pb
  End Function

  Friend Sub XorInPlace(ByVal target() As Byte, ByVal key() As Byte)

    For i As Int32 = 0 To target.Length - 1
      ' key must be at least as long as target; any key bytes beyond target's length are ignored.
      target(i) = target(i) Xor key(i)
    Next

  End Sub
End Module
