Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

' The program run as a user runs it, on the shipped settings with a few tags changed.
Public Class MainTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own empty folder, which
    ''' Dispose deletes.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
        ' Clearing the tone variables keeps one test's tones out of the next, which the assembly's
        ' no-parallel setting makes possible.
        Environment.SetEnvironmentVariable("MIR_SDR_TONES", Nothing)
        Environment.SetEnvironmentVariable("MIR_SDR_TONES_B", Nothing)
    End Sub

    ' 1 MHz sampled around 1 MHz in 64 channels, 2 s of 0.25 s spectra; the device's tone at
    ' +125 kHz falls in channel 40.
    Private Sub runmain(ParamArray tags() As String)
        Dim s As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SDRPlay2RSS.xml"))
        ' The defaults come first and the caller's tags after, so a caller's tag is replaced later
        ' and wins, e.g. "framesize", "256" overrides 64.
        Dim all() As String = {"samplerate", "1000000", "bandwidth", "mir_sdr_BW_0_600", "framesize", "64", "channels", "0 63", "duration", "2000", "integrationtime", "0.25", "path", dir}.Concat(tags).ToArray()
        For i As Integer = 0 To all.Length - 1 Step 2
            ' ".*" does not cross a newline, so a tag is only changed when it opens and closes on
            ' one line of the shipped file; an absent tag stays absent.
            s = Regex.Replace(s, "<" & all(i) & ">.*</" & all(i) & ">", "<" & all(i) & ">" & all(i + 1) & "</" & all(i) & ">")
        Next
        File.WriteAllText(Path.Combine(dir, "settings.xml"), s)
        ' With 64 channels over 1 MHz each is 15625 Hz wide, so +125000 Hz is 8 channels above the
        ' centre channel 32, which gives 40.
        Environment.SetEnvironmentVariable("MIR_SDR_TONES", "125000")
        main.Main({Path.Combine(dir, "settings.xml")})
    End Sub

    Private Function spsrows(ParamArray tags() As String) As Short()()
        ' "SPS" comes before the caller's tags, so a caller could still override it.
        runmain({"datasink", "SPS"}.Concat(tags).ToArray())
        ' Single fails if the run wrote no file or more than one.
        Dim file As String = Directory.GetFiles(dir, "*.sps", SearchOption.AllDirectories).Single()
        ' The name has the same four-, six- and twelve-digit layout as RSSBase.datafilename gives;
        ' backslashes are turned into slashes so the pattern matches on either platform.
        Assert.Matches("/\d{4}/\d{6}/\d{12}\.sps$", file.Replace("\", "/"))
        Dim reader As New RSS.SPSReader(file)
        Assert.True(reader.dateend > reader.dateobs)
        Dim result()() As Short = SPSTests.rows(reader)
        ' 2000 ms at 0.25 s per spectrum gives at most 8 rows.
        Assert.InRange(result.Length, 3, 8)
        Return result
    End Function

    Private Shared Function highest(ByVal values As IEnumerable(Of Short)) As Integer
        ' IndexOf finds the first maximum, so a tie goes to the lowest channel.
        Return Array.IndexOf(values.ToArray(), values.Max())
    End Function

    <Fact>
    Public Sub StreamsToAnRSSClient()
        Dim port As Integer = RSSServerTests.freeport()
        Dim failure As Exception = Nothing
        ' Main blocks until streaming ends, so it runs on its own thread while this one acts as
        ' the client.
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              ' Mono starts a WinForms timer only on a thread with a message queue,
                                              ' as the program's main thread has; DoEvents makes one.
                                              Application.DoEvents()
                                              runmain("datasink", "RSS", "port", port.ToString())
                                          Catch ex As Exception
                                              failure = ex
                                          End Try
                                      End Sub)
        t.Start()
        Dim received As New MemoryStream
        ' Up to 100 tries 100 ms apart, because the server may not be listening yet; a refused
        ' connection raises SocketException, and CopyTo reads until the server closes the stream.
        For tries As Integer = 1 To 100
            Try
                Using client As New TcpClient
                    client.Connect(IPAddress.Loopback, port)
                    client.GetStream().CopyTo(received)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Join comes before the check so that any exception from Main has been stored in failure.
        t.Join()
        Assert.Null(failure)

        Dim bytes() As Byte = received.ToArray()
        ' The intro is five fields each ending in "|", so the index of the fifth bar plus one is
        ' its length.
        Dim introlength As Integer = Enumerable.Range(0, bytes.Length).Where(Function(i) bytes(i) = AscW("|"c)).ElementAt(4) + 1
        Assert.Equal("F 992188|S 984375|O 0|C 64|R 1|", Text.Encoding.ASCII.GetString(bytes, 0, introlength))
        ' Each scan is 64 Shorts, 128 bytes, followed by the two-byte 0xFE 0xFE marker, 130 bytes
        ' in all.
        Dim scans As Integer = (bytes.Length - introlength) \ 130
        Assert.InRange(scans, 3, 100)
        ' No partial scan may trail the last whole one.
        Assert.Equal(introlength + scans * 130, bytes.Length)
        For n As Integer = 0 To scans - 1
            Dim scan(63) As Short
            Buffer.BlockCopy(bytes, introlength + n * 130, scan, 0, 128)
            Assert.Equal({&HFE, &HFE}, {bytes(introlength + n * 130 + 128), bytes(introlength + n * 130 + 129)})
            ' Channels come last to first.
            Assert.Equal(63 - 40, highest(scan))
        Next
    End Sub

    <Fact>
    Public Sub WritesAnSPSFile()
        For Each row As Short() In spsrows()
            Assert.Equal(64, row.Length)
            ' SPS rows keep channel order, unlike the reversed RSS scans, so the tone stays at 40.
            Assert.Equal(40, highest(row))
        Next
    End Sub

    <Fact>
    Public Sub WritesASIDLog()
        ' On a comma-locale machine too, each value is one field of the line.
        Module1Tests.OnACommaLocale(Sub() runmain("datasink", "SID", "sid", "ON 1125000 20000; OFF 800000 20000", "sidbackground", "1300000 1400000", "logscale", "False"))
        ' Exactly one file ending in SID.csv must have been written.
        Dim lines() As String = File.ReadAllLines(Directory.GetFiles(dir, "*SID.csv").Single())
        Assert.Contains("# StationId = ON OFF", lines)
        Dim data = lines.Where(Function(x) Not x.StartsWith("#")).ToArray()
        Assert.InRange(data.Length, 3, 8)
        For Each line As String In data
            Dim v() As String = line.Split(","c)
            ' On a comma locale, a value written with a comma decimal would split into extra
            ' fields.
            Assert.Equal(3, v.Length)
            ' With logscale False the values are linear; ON at 1125000 Hz sits on the 125 kHz tone
            ' above the 1 MHz centre while OFF at 800000 Hz has none, so v(1) far exceeds v(2).
            Assert.True(CDbl(v(1)) > 1000 * Math.Abs(CDbl(v(2))), line)
        Next
    End Sub

    <Fact>
    Public Sub SIDLogStartsANewFileOnANewUTCDate()
        ' The shipped settings supply the observatory for the log header.
        Dim sid As New SID(0, 100000, 1001, dir, 0.5, New ObservatoryData(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SDRPlay2RSS.xml"))))
        ' Started in the last hour of the year before.
        sid.starttime = New DateTime(DateTime.UtcNow.Year - 1, 12, 31, 23, 0, 0)
        ' Storing a spectrum is what must move starttime onto today's UTC date, which the next
        ' line checks.
        sid.spectrum = New Double(1000) {}
        Assert.Equal(DateTime.UtcNow.Date, sid.starttime.Date)
    End Sub

    <Fact>
    Public Sub SwitchedAntennasGiveTwoReceivers()
        ' -250000 Hz is 16 channels of 15625 Hz below channel 32, which gives channel 16.
        Environment.SetEnvironmentVariable("MIR_SDR_TONES_B", "-250000")
        For Each row As Short() In spsrows("switched", "True", "pausesamples", "1000")
            ' A and B alternate in each row; B's tone falls in channel 16.
            Assert.Equal(128, row.Length)
            ' Even indices hold receiver A and odd indices receiver B, so a 128-value row holds 64
            ' channels of each.
            Assert.Equal(40, highest(row.Where(Function(v, i) i Mod 2 = 0)))
            Assert.Equal(16, highest(row.Where(Function(v, i) i Mod 2 = 1)))
        Next
    End Sub

    <Fact>
    Public Sub BackgroundSubtractionFlattensASteadyTone()
        ' 0 dB after subtraction lands at half the colour range.
        For Each row As Short() In spsrows("backgroundsubtraction", "True", "backgroundcount", "2", "offset", "10", "scale", "0.05")
            ' Every channel, channel 40 included, must sit in one narrow band, so the tone no
            ' longer stands out.
            Assert.All(row, Sub(v) Assert.InRange(v, 1800S, 2300S))
        Next
    End Sub

    <Fact>
    Public Sub FilterBankUsesTheShippedTaps()
        ' 256 channels over 1 MHz are 3906.25 Hz wide, so the 125 kHz tone lies 32 channels above
        ' the centre channel 128, which gives 160.
        For Each row As Short() In spsrows("pfb", "True", "k", "4", "threads", "1", "framesize", "256", "channels", "0 255", "filterpath", AppDomain.CurrentDomain.BaseDirectory)
            Assert.Equal(160, highest(row))
        Next
    End Sub
End Class
