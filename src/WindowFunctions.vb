''' <summary>
''' Precomputes cosine-sum window weights for N points, applied to interleaved I/Q data.
''' </summary>
Public Class WindowFunctions
    Private N As Integer
    Private ws() As Single = Nothing
    Private wd() As Double = Nothing


    'Window types
    Public Enum wfType
        Hanning          'Cos^2 function
        Hamming           'Does not reach 0 at edges
        Blackman          'symmetric
        Nuttall            'Minimum side-lobe
        BlackmanNuttall
        BlackmanHarris        'Side-lobes as low as possible
        FlatTop                'Flat amplitude vs frequency response
    End Enum


    'Set up the window
    Public Sub New(ByVal Nval As Integer, ByVal t As wfType)
        Dim j, k As Integer
        Dim c As Double
        Dim coeff() As Double = Nothing

        N = Nval
        Select Case t
            Case wfType.Hanning : coeff = {0.5, 0.5}
            Case wfType.Hamming : coeff = {0.54, 0.46}
            Case wfType.Blackman : coeff = {0.4265907136715391, 0.4965606190885641, 0.07684866723989682}
            Case wfType.Nuttall : coeff = {0.355768, 0.487396, 0.144232, 0.012604}
            Case wfType.BlackmanNuttall : coeff = {0.3635819, 0.4891775, 0.1365995, 0.0106411}
            Case wfType.BlackmanHarris : coeff = {0.35875, 0.48829, 0.14128, 0.01168}
            Case wfType.FlatTop : coeff = {0.21557895, 0.41663158, 0.277263158, 0.083578947, 0.006947368}
        End Select

        'Calculate window weights in normalized frequency
        ReDim wd(N - 1), ws(N - 1)
        For j = 0 To N - 1
            c = 0
            For k = 0 To coeff.Length - 1
                ' The window is centred at j = N\2 and scaled by 1.73. For Blackman the centre
                ' weight is 1.73 and the edge weight at j = 0 is about 0.012.
                c = c + 1.73 * coeff(k) * Math.Cos(2 * Math.PI * k * (j - N \ 2) / N)
            Next
            wd(j) = c
            ' The Single copy serves the Single overloads without conversion at use.
            ws(j) = wd(j)
        Next

    End Sub

    'Apply window weights to data
    Public Shared Operator *(ByVal x As WindowFunctions, ByVal y() As Double) As Double()
        For j = 0 To x.N - 1
            y(j) = y(j) * x.wd(j)
        Next
        Return y
    End Operator
    Public Shared Operator *(ByVal x As WindowFunctions, ByVal y() As Single) As Single()
        For j = 0 To x.N - 1
            y(j) = y(j) * x.ws(j)
        Next
        Return y
    End Operator

    'Apply window weights to data
    '(complex arrays have alternate values i value and q value)
    Public Sub mult2(ByVal y() As Double)
        Dim j, k As Integer
        For j = 0 To N - 1
            k = j << 1
            y(k) = y(k) * wd(j)
            ' k is even here, so Or 1 gives k+1, the Q value.
            k = k Or 1
            y(k) = y(k) * wd(j)
        Next
    End Sub
    Public Sub mult2(ByVal y() As Single)
        Dim j, k As Integer
        For j = 0 To N - 1
            k = j << 1
            y(k) = y(k) * ws(j)
            k = k Or 1
            y(k) = y(k) * ws(j)
        Next
    End Sub

End Class
