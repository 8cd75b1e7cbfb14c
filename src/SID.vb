''' <summary>
''' Turns dB spectra into per-station power readings and logs them as timestamped rows in a CSV
''' file. The constructor maps each band in freqs (centre frequency and width) and the optional
''' background range bg (low and high frequency) to inclusive bin ranges of a spectrum with
''' specfreqcount bins from specfreq1 to specfreq2, then calls newfile to write the header. Each
''' assignment to spectrum appends one row with one column per band, in the order of freqs. When the
''' UTC date moves past starttime's date, a new file is started.
''' </summary>
Public Class SID
    Public filename As String
    Public freqs()() As Double ' Freq, Width
    Public bg() As Double
    Public stationids As String
    Public indices()() As Integer
    Public bgindices() As Integer
    Public integrationtime As Double
    Public obs As SDRPlay2RSS.ObservatoryData
    Public starttime As DateTime
    Public path As String
    Private Shared fileformat As String = "yyyyMMddTHHmmss\S\I\D\.\c\s\v"
    Private Shared dateformat As String = "yyyy-MM-dd HH:mm:ss.ff"

    Sub New(ByVal specfreq1 As Double, ByVal specfreq2 As Double, ByVal specfreqcount As Double, ByVal filepath As String, _
            ByVal inttime As Double, ByVal obst As SDRPlay2RSS.ObservatoryData)
        path = filepath
        obs = obst
        integrationtime = inttime
        Dim i, l0, h0 As Integer
        If (freqs Is Nothing) Then
            freqs = obs.sidfreqlist()
            bg = obs.sidbg()
            stationids = obs.sidstations()
        End If

        ' newfile has to run after obs and stationids are set, because the header is built from
        ' them.
        newfile()
        ReDim indices(freqs.Length() - 1)
        For i = 0 To freqs.Length() - 1
            ' Example: specfreq1=0, specfreq2=100, specfreqcount=101, band centre 20, width 4
            ' gives l0=18 and h0=22. Assigning to Integer rounds, and both ends are inclusive.
            l0 = (freqs(i)(0) - freqs(i)(1) / 2 - specfreq1) / (specfreq2 - specfreq1) * (specfreqcount - 1)
            h0 = (freqs(i)(0) + freqs(i)(1) / 2 - specfreq1) / (specfreq2 - specfreq1) * (specfreqcount - 1)
            indices(i) = {l0, h0}
        Next i

        If (Not bg Is Nothing) Then
            Dim l, h As Integer
            l = (bg(0) - specfreq1) / (specfreq2 - specfreq1) * (specfreqcount - 1)
            h = (bg(1) - specfreq1) / (specfreq2 - specfreq1) * (specfreqcount - 1)
            bgindices = {l, h}
        End If
    End Sub

    ' Open new file and write file header data.
    Sub newfile()
        starttime = DateTime.UtcNow
        filename = starttime.ToString(fileformat)
        If Not path Is Nothing Then filename = My.Computer.FileSystem.CombinePath(path, filename)

        'Combine station IDs
        Dim idstring As String = "# StationId = " & stationids

        Dim h As String
        With obs
            h = "# Site = " & obs.data.f & vbCrLf
            h &= "# Contact = " & .data.observer & " " & .data.email & vbCrLf
            h &= "# Longitude = " & .data.longitude.ToString() & vbCrLf
            h &= "# Latitude = " & .data.latitude.ToString() & vbCrLf

            h &= "# " & vbCrLf
            h &= "# UTC_Offset = " & .data.timezone.ToString() & vbCrLf
        End With
        h &= "# TimeZone = " & vbCrLf
        h &= "# " & vbCrLf
        h &= "# UTC_StartTime = " & starttime.ToString(dateformat) & vbCrLf
        h &= "# LogInterval = " & vbCrLf
        h &= "# LogType = " & vbCrLf
        h &= "# MonitorID = " & vbCrLf

        ' The sample rate is the reciprocal of the integration time, so 0.5 s gives 2.
        h &= "# SampleRate = " & (1 / integrationtime).ToString() & vbCrLf
        h &= idstring & vbCrLf
        h &= "#UTC_EndTime = " & vbCrLf
        h &= "#DataMin=" & vbCrLf
        h &= "#DataMax=" & vbCrLf
        h &= "#dataquality_average_v0.1=" & vbCrLf
        h &= "#dataquality_max_v0.1=" & vbCrLf

        ' False overwrites any existing file that has the same timestamped name.
        My.Computer.FileSystem.WriteAllText(filename, h, False, System.Text.Encoding.ASCII)

    End Sub


    ' Fill data using a spectrum
    WriteOnly Property spectrum() As Double()
        Set(ByVal value() As Double)
            Dim d As DateTime = DateTime.UtcNow
            ' Starts a new file when the UTC date passes the start date.
            If (d.Date > starttime.Date) Then newfile()
            Dim s As String = d.ToString(dateformat)
            Dim bgl, v As Double
            Dim i As Integer

            bgl = 0
            If (Not bg Is Nothing AndAlso Not bgindices Is Nothing) Then
                For i = bgindices(0) To bgindices(1)
                    ' Each dB bin becomes linear power, and the mean is taken over the inclusive
                    ' range. Bins of 3 and 13 dB give about 2 and 20, so the mean is about 11.
                    bgl = bgl + 10.0 ^ (value(i) / 10.0)
                Next i
                bgl /= (bgindices(1) - bgindices(0) + 1)
            End If

            Dim j As Integer
            For j = 0 To indices.Length() - 1
                v = 0.0
                For i = indices(j)(0) To indices(j)(1)
                    ' bgl is subtracted from every bin, so a band near the noise floor can sum to
                    ' a negative value. With no background, bgl stays 0.
                    v = v + (10.0 ^ (0.1 * value(i)) - bgl)
                Next i
                ' The invariant culture keeps the decimal point from clashing with the comma
                ' separators.
                s &= ", " & v.ToString("0.0####", Globalization.CultureInfo.InvariantCulture)
            Next

            My.Computer.FileSystem.WriteAllText(filename, s & vbCrLf, True, System.Text.Encoding.ASCII)
        End Set
    End Property

End Class
