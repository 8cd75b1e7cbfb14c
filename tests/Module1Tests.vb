Imports System.IO

''' <summary>
''' These tests cover the unqualified helpers the program calls, such as XMLTag, which reads every
''' settings tag.
''' </summary>
Public Class Module1Tests
    <Theory>
    <InlineData("%05d%02d%03d", "0000202020", 2, 2, 20)>
    <InlineData("[%5d|%-5d]", "[   45|45   ]", 45, 45, Nothing)>
    <InlineData("%+06d %+.1f", "-00070 +2.5", -70, 2.54, Nothing)>
    <InlineData("%s.New - %d", "x.New - 7", "x", 7, Nothing)>
    <InlineData("%x %X %#x", "ff FF 0xff", 255, 255, 255)>
    <InlineData("%o", "10", 8, Nothing, Nothing)>
    <InlineData("%f|%4.1f|%4.1f", "3.141593|12.3| 2.0", 3.14159265, 12.345, 2.0)>
    <InlineData("%d %f %10f", "-5 -1.500000   3.141593", -5, -1.5, 3.14159265)>
    <InlineData("%d\p\nx", "100%" & vbCrLf & "x", 100, Nothing, Nothing)>
    Public Sub SprintfFormats(ByVal format As String, ByVal expected As String, ByVal a As Object, ByVal b As Object, ByVal c As Object)
        ' InlineData always passes three values, so Nothing entries are dropped and each case
        ' supplies only as many values as it has specifiers.
        Dim values As Object() = {a, b, c}.Where(Function(v) v IsNot Nothing).ToArray()
        ' The last case shows that \p gives a percent sign and \n gives vbCrLf.
        Assert.Equal(expected, sprintf(format, values))
    End Sub

    ' Runs a on this thread as on a machine whose decimal separator is a comma.
    Friend Shared Sub OnACommaLocale(ByVal a As Action)
        ' Restoring the culture in Finally keeps a failing assertion from leaving de-DE on this
        ' thread for later tests.
        Dim was As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes a comma as the decimal separator.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            a()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = was
        End Try
    End Sub

    <Fact>
    Public Sub SprintfReadsTheWidthAsWrittenOnACommaLocale()
        ' Only the width is checked: " 2,0" and " 2.0" are both four characters.
        OnACommaLocale(Sub() Assert.Equal(4, sprintf("%4.1f", 2.0).Length))
    End Sub

    <Fact>
    Public Sub CFormattingPadsTheFirstSpecifier()
        ' "%4d" pads 7 with zeros to "0007", unlike sprintf, which pads with spaces as in "[
        ' 45".
        Assert.Equal("ch0007 MHz", CFormatting("ch%4d MHz", 7))
        Assert.Equal("ff", CFormatting("%x", 255))
        Assert.Equal("10", CFormatting("%o", 8))
        Assert.Equal("7", CFormatting("%d", 7))
        ' Text with no specifier comes back unchanged.
        Assert.Equal("no spec", CFormatting("no spec", 7))
    End Sub

    <Fact>
    Public Sub StringHelpers()
        ' Only letters are counted: "a1B-c" gives a and B as the first two.
        Assert.Equal("aB", StringFirstLetters("a1B-c", 2))
        Assert.Equal("a-b-c", StringReplace("a.b.c", ".", "-"))
        Dim l As String = "AB  CDE"
        ' StringTake takes l by reference: it returns the first 4 characters trimmed ("AB  "
        ' becomes "AB") and cuts them from l.
        Assert.Equal("AB", StringTake(l, 4))
        Assert.Equal("CDE", l)
        Assert.Equal("CDE", StringTake(l, 3))
        Assert.Equal("", l)
        ' Each word, and the part after the period, gets a capital first letter and lower case
        ' after it.
        Assert.Equal("Hello World.Txt", adjustcase("hello WORLD.TXT"))
        Assert.Equal("abc", removechars("a,b,c,", ","))
        Assert.Equal({"Data", "DATA"}, {noperiod("data.TXT"), noperiod("DATA")})
        ' Only "/" counts as a separator: "a\b" comes back whole and "a/" gives "".
        Assert.Equal({"c", "", "a\b"}, {LastSlash("a/b/c"), LastSlash("a/"), LastSlash("a\b")})
    End Sub

    <Fact>
    Public Sub StringBoundedAndXMLTag()
        Dim s As String = "x=1;y=2"
        ' The text between the first "=" and the next ";" is returned, and s loses everything
        ' through that ";".
        Assert.Equal("1", StringBounded(s, "=", ";"))
        Assert.Equal("y=2", s)
        ' When the opening marker is missing, the result is "" and s is left as it was.
        Assert.Equal("", StringBounded(s, "#", ";"))
        ' "y=2" has an opening "=" but no closing ";", which throws.
        Assert.Throws(Of ApplicationException)(Function() StringBounded(s, "=", ";"))

        ' "\n" here is a literal backslash and n; XMLTag trims " 1\n " to "1\n" first and only
        ' then turns \n into vbLf.
        s = "<a> 1\n </a><b>2</b>"
        Assert.Equal("1" & vbLf, XMLTag(s, "a", False))
        Assert.Equal("2", XMLTag(s, "b", False))
        ' Without False the element is removed from s, leaving "<b>2</b>".
        XMLTag(s, "a")
        Assert.Equal("<b>2</b>", s)
        ' An absent tag gives "", and without False it also empties s.
        Assert.Equal("", XMLTag(s, "c"))
        Assert.Equal("", s)
        Assert.Equal("<a>1</a>", XMLEnclose("1", "a"))
    End Sub

    <Fact>
    Public Sub TemplatesAndEnvironmentVariables()
        ' %1"00" pads the value to two digits, and the ?1:5 suffix is left out of the text and
        ' read as the iteration limits 1 to 5.
        Assert.Equal("ch07MHz", StringTemplate("ch%1""00""MHz?1:5", 7))
        Assert.Equal({1, 5}, StringIterationLimits("ch%1""00""MHz?1:5"))
        Assert.Empty(StringIterationLimits("ch%1""00""MHz"))
        Environment.SetEnvironmentVariable("SDRPLAY2RSS_TEST", "abc")
        ' Every %NAME% occurrence is replaced, not only the first.
        Assert.Equal("abc/x/abc", InsertEnvironmentVariable("%SDRPLAY2RSS_TEST%/x/%SDRPLAY2RSS_TEST%"))
        Assert.Equal("no vars", InsertEnvironmentVariable("no vars"))
    End Sub

    <Fact>
    Public Sub DirectoryStackAndLineEnds()
        Dim here As String = Directory.GetCurrentDirectory()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        Environment.SetEnvironmentVariable("SDRPLAY2RSS_DIR", dir)
        pushdir("%SDRPLAY2RSS_DIR%")
        ' Pushing Nothing stacks the current folder without moving, so the first popdir stays in
        ' dir and only the second returns to here.
        pushdir(Nothing)
        Try
            Assert.Equal(dir, Directory.GetCurrentDirectory())
            File.WriteAllText("u.txt", "a" & vbLf & "b" & vbCr & "c" & vbCrLf & "d")
            ' A lone LF and a lone CR each become CrLf, while an existing CrLf stays a single line
            ' end.
            U2D("u.txt")
            Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf & "d", File.ReadAllText("u.txt"))
        Finally
            popdir()
            Assert.Equal(dir, Directory.GetCurrentDirectory())
            popdir()
            Directory.Delete(dir, True)
        End Try
        Assert.Equal(here, Directory.GetCurrentDirectory())
    End Sub

    <Fact>
    Public Sub RSSBaseHelpers()
        ' 1899-12-31 at noon gives 1.5, as for OLE Automation dates, which count days from
        ' 1899-12-30.
        Assert.Equal(1.5, RSS.RSSBase.RSSDate(New Date(1899, 12, 31, 12, 0, 0)))
        Assert.Equal({-2S, 5S}, {RSS.RSSBase.minimum({3, -2, 5}), RSS.RSSBase.maximum({3, -2, 5})})
        ' dB(100) is 10·log10(100) = 20, and with False it is 20·log10(100) = 40.
        Assert.Equal({20.0F, 40.0F}, {RSS.RSSBase.dB(100), RSS.RSSBase.dB(100, False)})
        Dim d(3) As Double
        ' The first and second halves are taken alternately: {1,2,3,4} gives {1,3,2,4}.
        RSS.RSSBase.interleave({1.0, 2.0, 3.0, 4.0}, d)
        Assert.Equal({1.0, 3.0, 2.0, 4.0}, d)
        Dim f(3) As Single
        RSS.RSSBase.interleave({1.0F, 2.0F, 3.0F, 4.0F}, f)
        Assert.Equal({1.0F, 3.0F, 2.0F, 4.0F}, f)

        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        ' The path is yyMM, then yyMMdd, then yyMMddHHmmss.sps, and the folders are created on the
        ' way.
        Dim name As String = RSS.RSSBase.datafilename(dir, New DateTime(2026, 3, 4, 15, 6, 0))
        Assert.Equal(Path.Combine(dir, "2603", "260304", "260304150600.sps"), name)
        Assert.True(Directory.Exists(Path.GetDirectoryName(name)))
        Directory.Delete(dir, True)
    End Sub
End Class
