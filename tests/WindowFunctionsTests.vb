''' <summary>
''' Checks each wfType window of length 64 by running mult2 over 128 ones; the peak must fall at
''' index 32 and the minimum at index 0, except for FlatTop.
''' </summary>
Public Class WindowFunctionsTests
    <Fact>
    Public Sub EachWindowIsHighestAtTheCentreAndLowestAtTheEdges()
        For Each t As WindowFunctions.wfType In [Enum].GetValues(GetType(WindowFunctions.wfType))
            Dim y() As Double = Enumerable.Repeat(1.0, 128).ToArray()
            Call New WindowFunctions(64, t).mult2(y)
            ' Even positions 0, 2, ..., 126 give the 64 samples compared below.
            Dim w() As Double = Enumerable.Range(0, 64).Select(Function(j) y(2 * j)).ToArray()
            Assert.True(w(32) = w.Max(), t.ToString())
            ' The adjacent positions 10 and 11 must come out equal.
            Assert.Equal(y(2 * 5), y(2 * 5 + 1))
            If t = WindowFunctions.wfType.FlatTop Then
                ' FlatTop dips below zero near the edges.
                Assert.InRange(w(0), -0.01, 0.01)
            Else
                Assert.True(w(0) = w.Min(), t.ToString())
            End If
        Next
    End Sub
End Class
