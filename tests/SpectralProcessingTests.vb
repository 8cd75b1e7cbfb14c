Public Class SpectralProcessingTests
    ' Int16 I/Q frames holding a complex tone at bin b of n.
    Private Shared Function toneframes(ByVal n As Integer, ByVal b As Double, ByVal frames As Integer) As Byte()
        Dim s(2 * n * frames - 1) As Short
        For j As Integer = 0 To n * frames - 1
            s(2 * j) = CShort(1000 * Math.Cos(2 * Math.PI * b * j / n))
            s(2 * j + 1) = CShort(1000 * Math.Sin(2 * Math.PI * b * j / n))
        Next
        Dim bytes(4 * n * frames - 1) As Byte
        Buffer.BlockCopy(s, 0, bytes, 0, bytes.Length)
        Return bytes
    End Function

    ' One spectrum of byte or double frames, from one worker, waited for.
    Private Shared Function psd(ByVal n As Integer, ByVal k As Integer, ByVal frames As Object, ByVal window As Boolean) As Double()
        Dim spec As New SpectralProcessing(n, 1, 0.1, k, 4, AppDomain.CurrentDomain.BaseDirectory)
        spec.WindowFlag = window
        Dim result(n - 1) As Double
        spec.run(frames, result)
        spec.close()
        Return result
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

    <Fact>
    Public Sub WindowCutsLeakageOfAnOffBinTone()
        Dim frames() As Byte = toneframes(64, 5.5, 8)
        Assert.True(psd(64, 1, frames, True)(30) < psd(64, 1, frames, False)(30) / 1000)
    End Sub

    <Fact>
    Public Sub FilteredDoubleFramesGiveWhatByteFramesGive()
        ' The shipped taps (N = 256, k = 4), over frames whose tone moves from bin 5 to bin 40.
        Dim frames() As Byte = toneframes(256, 5, 4).Concat(toneframes(256, 40, 4)).ToArray()
        Dim s(frames.Length \ 2 - 1) As Short
        Buffer.BlockCopy(frames, 0, s, 0, frames.Length)
        Dim fromdoubles() As Double = psd(256, 4, s.Select(Function(v) CDbl(v)).ToArray(), False)
        ' FFTW's measured plans may differ in the last digits.
        Assert.All(psd(256, 4, frames, False).Zip(fromdoubles, Function(a, b) Math.Abs(a - b) / a), Sub(d) Assert.InRange(d, 0, 0.000001))
    End Sub
End Class
