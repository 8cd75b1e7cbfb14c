Public Class Module1Tests
    <Theory>
    <InlineData("%05d%02d%03d", "0000202020", 2, 2, 20)>
    <InlineData("LPF%06d%02d.fcf", "LPF00025604.fcf", 256, 4, Nothing)>
    <InlineData("%s.New - %d", "x.New - 7", "x", 7, Nothing)>
    <InlineData("%4.1f MHz (%4.1f MHz)", "12.3 MHz ( 2.0 MHz)", 12.345, 2.0, Nothing)>
    <InlineData("%d\p", "100%", 100, Nothing, Nothing)>
    Public Sub SprintfFormats(ByVal format As String, ByVal expected As String, ByVal a As Object, ByVal b As Object, ByVal c As Object)
        Dim values As Object() = {a, b, c}.Where(Function(v) v IsNot Nothing).ToArray()
        Assert.Equal(expected, sprintf(format, values))
    End Sub
End Class
