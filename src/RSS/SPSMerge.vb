' Merges several SPS recordings into one SPSWriter by appending each file's spectra along the time
' axis, then offers in-place edits before export. The constructor sizes the writer from the first
' file, grows naxis1 for each later file, copies spectra until the writer is full, and takes the
' metadata from the last file. subtractbackground, frequencysegment and timesegment rewrite
' writer.data and shrink naxis1 or naxis2 in place, so they belong between construction and
' export.
Namespace RSS
Public Class SPSMerge
    ''' <summary>
    ''' Stays Nothing when the dialog is cancelled, which export checks.
    ''' </summary>
    Private writer As SPSWriter

    Public Sub subtractbackground(limits As Integer())
        'subtract average from each row
        With writer
            ' limits is an inclusive range of time rows, e.g. {10, 19} gives count 10; each
            ' channel's average over those rows is the background.
            Dim count As Integer = limits(1) - limits(0) + 1
            Dim avg(.naxis2 - 1) As Single
            For k = 0 To .naxis2 - 1
                Dim avgk As Single = 0.0
                For j = 0 To count - 1
                    avgk += .data(limits(0) + j)(k)
                Next
                avg(k) = avgk
            Next
            Dim daverage As Single = 1.0F / count
            Dim s(.naxis2 - 1) As Short
            For j = 0 To .naxis2 - 1
                s(j) = avg(j) * daverage
            Next
            For k = 0 To .naxis1 - 1
                Dim row() As Short = .data(k)
                For j = 0 To .naxis2 - 1
                    ' Subtracting in Integer and clamping means -30000 minus a background of 5000
                    ' gives -32768 instead of overflowing.
                    row(j) = CShort(Math.Max(Short.MinValue, Math.Min(CInt(row(j)) - s(j), Short.MaxValue)))
                Next
            Next
        End With
    End Sub

    Public Sub frequencysegment(Optional decimation As Integer = 1, Optional clip As Integer = 1000000000)
        'decimate each row
        With writer
            ' Kept because .naxis2 shrinks while the first row is handled, but later rows still
            ' hold every channel until truncated.
            Dim fullnaxis As Integer = .naxis2
            For k = 0 To .naxis1 - 1
                If decimation > 1 Then
                    Dim row() As Short = .data(k)
                    ' Each block of decimation channels is averaged into slot j \ decimation,
                    ' never ahead of unread data; 1002 channels with decimation 4 keep 250 blocks
                    ' and drop channels 1000 and 1001.
                    For j = 0 To fullnaxis - decimation Step decimation
                        Dim avgj As Integer = 0
                        For i = j To j + decimation - 1
                            avgj += row(i)
                        Next
                        row(j \ decimation) = avgj / decimation
                    Next
                End If
                Dim _naxis As Integer = Math.Min(clip, fullnaxis \ decimation)
                'adjust last naxis2 field
                If _naxis < fullnaxis Then
                    .naxis2 = _naxis
                    ReDim Preserve .data(k)(.naxis2 - 1)
                End If
            Next
        End With
    End Sub

    Public Sub timesegment(startindex As Integer, Optional endindex As Integer = 1000000000, Optional decimation As Integer = 1)
        With writer
            Dim span As TimeSpan = .dateend.Subtract(.dateobs)
            ' The end is moved before dateobs, both from the original span: with naxis1 1000, a
            ' 1000 s span, start 100 and end 500, the range becomes original start +100 s to +500
            ' s.
            .dateend = .dateobs.Add(New TimeSpan(CLng(span.Ticks * Math.Min(endindex, .naxis1) / .naxis1)))
            .dateobs = .dateobs.Add(New TimeSpan(CLng(span.Ticks * startindex / .naxis1)))

            'decimate array in-place
            Dim k As Integer = 0
            ' Output row k takes row j's array, averaged with the following decimation-1 rows; k
            ' never passes j, so no unread row is overwritten.
            For j As Integer = startindex To Math.Min(endindex, .naxis1 - decimation) Step decimation
                Dim row() As Short = .data(j)
                If decimation > 1 Then
                    For i As Integer = 0 To .naxis2 - 1
                        Dim avgi As Integer = 0
                        For j2 As Integer = j To j + decimation - 1
                            avgi += .data(j2)(i)
                        Next
                        row(i) = avgi / decimation
                    Next
                End If
                .data(k) = row
                k += 1
            Next
            If k < .naxis1 Then
                .naxis1 = k
                ReDim Preserve .data(.naxis1 - 1)
            End If
        End With
    End Sub

    Public Sub New(ParamArray filenames As String())
        'select filenames
        If UBound(filenames) < 0 Then
            Dim ofd As New OpenFileDialog
            With ofd
                .CheckFileExists = True
                .Filter = "RSS files|*.sps"
                .Title = "Load configuration"
                .Multiselect = True
                .ShowDialog()
                filenames = ofd.FileNames
            End With
            ' Nothing is merged, or exported, when the dialog is cancelled.
            If UBound(filenames) < 0 Then Return
        End If

        Dim reader As SPSReader = Nothing
        For Each filename As String In filenames
            reader = New SPSReader(filename)
            With reader
                ' The first file sets the channel count and start time; each later file only
                ' lengthens the time axis by its own row count.
                If writer Is Nothing Then
                    writer = New SPSWriter(.naxis1, .naxis2, False, .c, .receivercount)
                    writer.dateobs = reader.dateobs
                Else
                    writer.naxis1 += .naxis1
                End If
                Try
                    ' Because naxis1 grew by exactly this file's rows, filling until isfull copies
                    ' only this file's spectra.
                    Do While Not writer.isfull
                        writer.spectrum = .spectrum
                    Loop
                Finally
                    reader.close()
                End Try
            End With
        Next
        With writer
            ' Metadata comes from the last file, so dateend is its end while dateobs keeps the
            ' first file's start.
            .dateend = reader.dateend
            .author = reader.author
            .observer = reader.observer
            .circular = False 'always for now
            .freqcent = reader.freqcent
            .freqspan = reader.freqspan
            .observatory = reader.observatory
            .latitude = reader.latitude
            .location = reader.location
            .longitude = reader.longitude
            .elevation = reader.elevation
            .receivercount = reader.receivercount
            .timezone = reader.timezone
        End With
    End Sub

    Public Sub export(obs As ObservatoryData.observatory, Optional filename As String = Nothing, Optional path As String = Nothing)
        If writer IsNot Nothing Then writer.export(obs, filename, path)
    End Sub

End Class
End Namespace
