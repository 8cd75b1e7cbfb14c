Public Class SpectralProcessingTests
    ' Int16 I/Q frames holding a complex tone at bin b of n.
    Private Shared Function toneframes(ByVal n As Integer, ByVal b As Integer, ByVal frames As Integer) As Byte()
        Dim s(2 * n * frames - 1) As Short
        For j As Integer = 0 To n * frames - 1
            s(2 * j) = CShort(1000 * Math.Cos(2 * Math.PI * b * j / n))
            s(2 * j + 1) = CShort(1000 * Math.Sin(2 * Math.PI * b * j / n))
        Next
        Dim bytes(4 * n * frames - 1) As Byte
        Buffer.BlockCopy(s, 0, bytes, 0, bytes.Length)
        Return bytes
    End Function

    <Fact>
    Public Sub ToneComesBackAtItsBinAfterThePipelineLatency()
        Dim spec As New SpectralProcessing(64, 2, 0.1)
        Dim r0(63), r1(63) As Double
        Assert.Null(spec.run(toneframes(64, 5, 8), r0))
        Dim first() As Double = spec.run(toneframes(64, 20, 8), r1)
        spec.close()
        Assert.Same(r0, first)
        Assert.Equal(5, Array.IndexOf(first, first.Max()))
        Assert.True(first(5) > 1000 * first(20))
    End Sub
End Class
