''' <summary>
''' The observing site and the SID stations, read from the program's settings file.
''' </summary>
Public Class ObservatoryData
    ''' <summary>
    ''' Plain fields that the constructor fills from the settings; the SPS tests build one directly
    ''' with an object initializer and pass it to the writer's export.
    ''' </summary>
    Public Class observatory
        Public f As String                  ' observatory name
        Public observer As String
        Public email As String
        Public location As String
        Public latitude As Double
        Public longitude As Double
        Public timezone As Short
    End Class

    Public data As New observatory
    ''' <summary>
    ''' One {centre, width} pair for each entry of the sid tag, in the same order as the ids in
    ''' stations.
    ''' </summary>
    Private freqlist()() As Double          ' {centre Hz, width Hz} per station
    Private bg() As Double                  ' {low Hz, high Hz}
    ''' <summary>
    ''' Station ids joined by single spaces, e.g. "ON 1125000 20000; OFF 800000 20000" gives "ON
    ''' OFF".
    ''' </summary>
    Private stations As String

    Sub New(ByVal settings As String)
        With data
            .f = XMLTag(settings, "observatory", False)
            .observer = XMLTag(settings, "observer", False)
            .email = XMLTag(settings, "email", False)
            .location = XMLTag(settings, "location", False)
            ' Val reads the leading number with a period as decimal point on any culture and gives
            ' 0 for empty or non-numeric text.
            .latitude = Val(XMLTag(settings, "latitude", False))
            .longitude = Val(XMLTag(settings, "longitude", False))
            .timezone = Val(XMLTag(settings, "timezone", False))
        End With

        ' Stations as "id centreHz widthHz", separated by ";".
        Dim s() As String = XMLTag(settings, "sid", False).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim p() As String
        ' An empty sid tag gives zero entries, so ReDim to -1 leaves an empty array rather than
        ' Nothing.
        ReDim freqlist(s.Length - 1)
        stations = ""
        For i As Integer = 0 To s.Length - 1
            ' Each entry needs at least three space-separated words, or p(1) or p(2) throws
            ' IndexOutOfRangeException.
            p = s(i).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Trim drops the leading space that the first concatenation adds to the empty string.
            stations = (stations & " " & p(0)).Trim
            freqlist(i) = {Val(p(1)), Val(p(2))}
        Next

        p = XMLTag(settings, "sidbackground", False).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' bg stays Nothing when the tag is empty; a single word still throws at p(1).
        If p.Length > 0 Then bg = {Val(p(0)), Val(p(1))}
    End Sub

    ''' <summary>
    ''' Returns the field itself, so a caller that changes an inner pair changes it for every later
    ''' caller.
    ''' </summary>
    Public Function sidfreqlist() As Double()()
        Return freqlist
    End Function

    Public Function sidbg() As Double()
        Return bg
    End Function

    Public Function sidstations() As String
        Return stations
    End Function
End Class
