' Stand-in for the FFTWSharp wrapper (not served by the NuGet registry here): only what
' SpectralProcessing calls, handed on to Debian's FFTW (libfftw3.so.3).
Namespace FFTWSharp
    Public Enum fftw_direction
        Forward = -1
    End Enum

    Public Enum fftw_flags As UInteger
        Measure = 0
    End Enum

    Public Class fftw
        Private Declare Function fftw_plan_dft_1d Lib "libfftw3.so.3" (ByVal n As Integer, ByVal input As IntPtr, ByVal output As IntPtr, ByVal sign As Integer, ByVal flags As UInteger) As IntPtr
        Private Declare Sub fftw_destroy_plan Lib "libfftw3.so.3" (ByVal plan As IntPtr)
        Private Declare Sub fftw_execute Lib "libfftw3.so.3" (ByVal plan As IntPtr)

        ' A complex 1-d plan on N interleaved re/im doubles.
        Public Shared Function dft_1d(ByVal n As Integer, ByVal input As IntPtr, ByVal output As IntPtr, ByVal direction As fftw_direction, ByVal flags As fftw_flags) As IntPtr
            Return fftw_plan_dft_1d(n, input, output, direction, flags)
        End Function

        Public Shared Sub destroy_plan(ByVal plan As IntPtr)
            fftw_destroy_plan(plan)
        End Sub

        Public Shared Sub execute(ByVal plan As IntPtr)
            fftw_execute(plan)
        End Sub
    End Class
End Namespace
