Imports System.IO

Public Class SPSTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder, created in the constructor and deleted in Dispose.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly start As New DateTime(2026, 3, 4, 15, 6, 0)

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ' Row r, channel c holds first + 100 r + 2 c.
    Private Function row(ByVal first As Integer, ByVal r As Integer, ByVal channels As Integer) As Short()
        ' For example, row(1000, 2, 5) is {1200, 1202, 1204, 1206, 1208}.
        Return Enumerable.Range(0, channels).Select(Function(c) CShort(first + 100 * r + 2 * c)).ToArray()
    End Function

    ' Exports rows 0..3 over 4 minutes from start + offset minutes.
    Private Function writefile(ByVal name As String, ByVal first As Integer, ByVal offset As Integer) As String
        ' Four rows of five channels: the read-back shows naxis2 = 5 and four rows.
        Dim w As New RSS.SPSWriter(4, 5, False)
        w.dateobs = start.AddMinutes(offset)
        ' Each file spans four minutes, one minute per row, which the merge tests rely on.
        w.dateend = w.dateobs.AddMinutes(4)
        w.freqcent = 1000000
        w.freqspan = 2000
        For r As Integer = 0 To 3
            w.spectrum = row(first, r, 5)
        Next
        Dim obs As New ObservatoryData.observatory With {.f = "Site", .observer = "Me", .location = "Town", .latitude = 52.5, .longitude = -1.25, .timezone = 2}
        w.export(obs, Path.Combine(dir, name))
        Return Path.Combine(dir, name)
    End Function

    Friend Shared Function rows(ByVal reader As RSS.SPSReader) As Short()()
        ' In these files naxis1 counts rows and naxis2 counts channels.
        Dim result(reader.naxis1 - 1)() As Short
        For r As Integer = 0 To reader.naxis1 - 1
            ' Each read of spectrum returns the next row, so rows come back in file order.
            result(r) = reader.spectrum
        Next
        ' The reader is closed here so that Dispose can delete the folder afterwards.
        reader.close()
        Return result
    End Function

    Private Shared Sub SameTime(ByVal expected As DateTime, ByVal actual As DateTime)
        ' A tolerance of one millisecond either way is allowed when comparing times.
        Assert.InRange((actual - expected).TotalMilliseconds, -1, 1)
    End Sub

    <Fact>
    Public Sub WrittenFileReadsBack()
        Dim reader As New RSS.SPSReader(writefile("a.sps", 0, 0))
        Assert.Equal(5, reader.naxis2)
        Assert.Equal(1, reader.receivercount)
        Assert.Equal(1000000.0, reader.freqcent)
        Assert.Equal(2000.0, reader.freqspan)
        Assert.Equal({"Me", "Site", "Town"}, {reader.author, reader.observatory, reader.location})
        Assert.Equal({52.5, -1.25}, {reader.latitude, reader.longitude})
        Assert.Equal(2S, reader.timezone)
        SameTime(start, reader.dateobs)
        SameTime(start.AddMinutes(4), reader.dateend)
        Assert.Equal(Enumerable.Range(0, 4).Select(Function(r) row(0, r, 5)).ToArray(), rows(reader))

        ' Frequencies with decimals read the same on a comma-locale machine.
        Dim file As String = writefile("d.sps", 0, 0)
        ' Latin-1 maps each byte to one character and back, so the binary rows survive the string
        ' round trip.
        Dim latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        ' Each replacement has the same ten characters as what it replaces, so the header layout
        ' is kept; low 999.75 and high 1000.25 must read as centre 1000 and span 0.5.
        IO.File.WriteAllBytes(file, latin1.GetBytes(latin1.GetString(IO.File.ReadAllBytes(file)).Replace("LOWF999000", "LOWF999.75").Replace("HIF1001000", "HIF1000.25")))
        Module1Tests.OnACommaLocale(Sub()
                                        reader = New RSS.SPSReader(file)
                                        Assert.Equal({1000.0, 0.5}, {reader.freqcent, reader.freqspan})
                                        reader.close()
                                    End Sub)
    End Sub

    <Fact>
    Public Sub MergeCommandJoinsTheFilesInOrder()
        Dim a As String = writefile("a.sps", 0, 0), b As String = writefile("b.sps", 1000, 4)
        ' b starts 4 minutes after a, just as a ends.
        main.Main({"merge", Path.Combine(dir, "m.sps"), a, b})
        Dim reader As New RSS.SPSReader(Path.Combine(dir, "m.sps"))
        SameTime(start, reader.dateobs)
        ' The merged file runs from a's start to b's end, 8 minutes, with a's rows before b's.
        SameTime(start.AddMinutes(8), reader.dateend)
        Dim expected = Enumerable.Range(0, 4).Select(Function(r) row(0, r, 5)).Concat(Enumerable.Range(0, 4).Select(Function(r) row(1000, r, 5)))
        Assert.Equal(expected.ToArray(), rows(reader))
    End Sub

    <Fact>
    Public Sub MergeCutsInTimeAndFrequencyAndSubtractsABackground()
        ' b's rows are 400 + 100 r + 2 c = 100 (r + 4) + 2 c, so they go on from a's.
        Dim a As String = writefile("a.sps", 0, 0), b As String = writefile("b.sps", 400, 4)
        ' Rows 0..7 hold 100 r + 2 c.
        Dim m As New RSS.SPSMerge(a, b)
        ' Minutes 2 to 5 are rows 2 to 5, four rows of one minute each.
        m.timesegment(2, 5)
        m.export(Nothing, Path.Combine(dir, "t.sps"))
        Dim reader As New RSS.SPSReader(Path.Combine(dir, "t.sps"))
        SameTime(start.AddMinutes(2), reader.dateobs)
        SameTime(start.AddMinutes(5), reader.dateend)
        Assert.Equal(Enumerable.Range(2, 4).Select(Function(r) row(0, r, 5)).ToArray(), rows(reader))

        m = New RSS.SPSMerge(a, b)
        ' Pairs of channels are averaged: (0 + 2) / 2 = 1 and (4 + 6) / 2 = 5 plus 100 r, and the
        ' fifth channel is dropped.
        m.frequencysegment(2)
        m.export(Nothing, Path.Combine(dir, "f.sps"))
        reader = New RSS.SPSReader(Path.Combine(dir, "f.sps"))
        Assert.Equal(2, reader.naxis2)
        Assert.Equal(Enumerable.Range(0, 8).Select(Function(r) New Short() {100 * r + 1, 100 * r + 5}).ToArray(), rows(reader))

        ' The average of rows 2 and 3 is 250 + 2 c.
        m = New RSS.SPSMerge(a, b)
        ' For row 0 each channel becomes 2 c - (250 + 2 c) = -250, the same across the row.
        m.subtractbackground({2, 3})
        m.export(Nothing, Path.Combine(dir, "s.sps"))
        Assert.Equal(Enumerable.Range(0, 8).Select(Function(r) Enumerable.Repeat(CShort(100 * r - 250), 5).ToArray()).ToArray(), rows(New RSS.SPSReader(Path.Combine(dir, "s.sps"))))

        ' A difference beyond the Short range is clamped to it.
        m = New RSS.SPSMerge(writefile("lo.sps", -32000, 0), writefile("hi.sps", 31600, 4))
        m.subtractbackground({0, 1})
        m.export(Nothing, Path.Combine(dir, "c.sps"))
        Assert.Equal(Enumerable.Repeat(32767S, 5), rows(New RSS.SPSReader(Path.Combine(dir, "c.sps"))).Last())

        ' Cancelling the file dialog merges and exports nothing.
        AddHandler Application.Idle, AddressOf closeforms
        Try
            m = New RSS.SPSMerge()
        Finally
            RemoveHandler Application.Idle, AddressOf closeforms
        End Try
        m.export(Nothing, Path.Combine(dir, "none.sps"))
        Assert.False(IO.File.Exists(Path.Combine(dir, "none.sps")))
    End Sub

    Private Shared Sub closeforms(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            f.Close()
        Next
    End Sub

    <Fact>
    Public Sub CircularWriterExportsOldestRowFirst()
        ' Five rows go into a three-row circular writer, so only rows 2, 3 and 4 remain, exported
        ' oldest first.
        Dim w As New RSS.SPSWriter(3, 5, True)
        For r As Integer = 0 To 4
            w.spectrum = row(0, r, 5)
        Next
        ' The observatory fields are empty strings here, and the file still reads back.
        w.export(New ObservatoryData.observatory With {.f = "", .observer = "", .location = ""}, Path.Combine(dir, "c.sps"))
        Assert.Equal(Enumerable.Range(2, 3).Select(Function(r) row(0, r, 5)).ToArray(), rows(New RSS.SPSReader(Path.Combine(dir, "c.sps"))))
    End Sub
End Class
