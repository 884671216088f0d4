''' <summary>
''' Checks that IsZeroBuffer accepts an all-zero buffer and rejects one nonzero byte.
''' </summary>
Public Class BufferUtilTests

	<Fact>
	Public Sub ZeroBufferIsToldFromOneWithData()
		Dim data(4095) As Byte
		Assert.True(BufferUtil.IsZeroBuffer(data))
		data(4000) = 1
		Assert.False(BufferUtil.IsZeroBuffer(data))
	End Sub

End Class
