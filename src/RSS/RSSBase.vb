' Shared helpers and constants for the SPS reader, writer and server: a day-count clock based at
' the OLE Automation epoch, array extremes, decibel conversion, dated directory and file naming,
' and two-channel interleaving. The version constants become the writer's ten-character header
' prefix, ff separates the header's description fields and fefe ends every data row. c is the
' per-instance sample width that derived classes set before they size or describe data.
Namespace RSS
    Public Class RSSBase
        ''' <summary>
        ''' SPSWriter.WriteHeader formats these three into the ten-character version prefix that
        ''' SPSReader reads back as 10 characters.
        ''' </summary>
        Public Const majorversion As Integer = 2
        Public Const minorversion As Integer = 2
        Public Const minorminorversion As Integer = 20
        Public c As ColorRes = ColorRes.twelvebit
        Public Shared fileformat As String = "yyyyMMddTHHmmss"
        Friend Shared ff As Byte = 255
        Friend Shared fefe As Byte() = New Byte() {254, 254}
        ''' <summary>
        ''' Returns fractional days since the OLE Automation epoch, so noon one day after the epoch
        ''' gives 1.5. An omitted or default date compares equal to Nothing and yields the current
        ''' local time instead.
        ''' </summary>
        Public Shared Function RSSDate(Optional ByVal x As DateTime = Nothing) As Double
            If x = Nothing Then Return (Now.Subtract(New Date(1899, 12, 30))).TotalDays
            Return (x.Subtract(New Date(1899, 12, 30))).TotalDays

        End Function
        ''' <summary>
        ''' An empty array returns Short.MaxValue, and maximum likewise returns Short.MinValue, so
        ''' results can be folded across rows as SPSWriter does.
        ''' </summary>
        Public Shared Function minimum(ByVal data() As Short) As Short
            Dim result As Short = Short.MaxValue
            For k As Integer = 0 To data.Length - 1
                If data(k) < result Then
                    result = data(k)
                End If
            Next
            Return result
        End Function
        Public Shared Function maximum(ByVal data() As Short) As Short
            Dim result As Short = Short.MinValue
            For k As Integer = 0 To data.Length - 1
                If data(k) > result Then
                    result = data(k)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' power=True treats x as a power ratio (10·log10), otherwise as an amplitude ratio
        ''' (20·log10): x=100 gives 20 or 40. Zero gives negative infinity and a negative x gives
        ''' NaN.
        ''' </summary>
        Public Shared Function dB(ByVal x As Single, Optional ByVal power As Boolean = True) As Single
            If power Then
                Return 10.0# * Math.Log10(x)
            Else
                Return 20.0# * Math.Log10(x)
            End If
        End Function

        Public Shared Function datafilename(ByVal path As String, ByVal curtime As DateTime, Optional ByVal ext As String = ".sps") As String
            'returns the filename for the SPS file based on the day represented by curtime
            'inside of path, CREATING and/or VERIFYING that the correct directory exists
            Dim x As String
            x = path
            If String.IsNullOrEmpty(path) Then
                x = curtime.ToString("yyMM")
            Else
                x = My.Computer.FileSystem.CombinePath(x, curtime.ToString("yyMM"))
            End If
            If Not My.Computer.FileSystem.DirectoryExists(x) Then
                My.Computer.FileSystem.CreateDirectory(x)
            End If
            ' The result has the form path\yyMM\yyMMdd\yyMMddHHmmss plus ext. An empty path makes
            ' it relative to the current directory.
            x = My.Computer.FileSystem.CombinePath(x, curtime.ToString("yyMMdd"))
            If Not My.Computer.FileSystem.DirectoryExists(x) Then
                My.Computer.FileSystem.CreateDirectory(x)
            End If
            x = My.Computer.FileSystem.CombinePath(x, curtime.ToString("yyMMddHHmmss") & ext)
            Return x
        End Function

        ''' <summary>
        ''' data holds channel 1 in its first half and channel 2 in its second, so data {a,b,c,d}
        ''' yields buffer {a,c,b,d}. An odd trailing element is skipped, and buffer must hold at
        ''' least (data.Length\2)*2 values.
        ''' </summary>
        Public Shared Sub interleave(ByVal data() As Double, ByVal buffer() As Double)
            'Copies data from data into the buffer as [ch1 x1, ch2,x1, ch1 x2, ch2 x2, ... ]
            Dim halflength As Integer = data.Length \ 2
            Dim i1 As Integer = 0
            Dim i2 As Integer = halflength
            Dim bufindex As Integer = 0
            For k As Integer = 0 To halflength - 1
                buffer(bufindex) = data(i1)
                i1 += 1
                bufindex += 1
                buffer(bufindex) = data(i2)
                i2 += 1
                bufindex += 1
            Next

        End Sub
        ''' <summary>
        ''' Single-precision copy of the overload above, with the same layout and length rules.
        ''' </summary>
        Public Shared Sub interleave(ByVal data() As Single, ByVal buffer() As Single)
            'Copies data from data into the buffer as [ch1 x1, ch2,x1, ch1 x2, ch2 x2, ... ]
            Dim halflength As Integer = data.Length \ 2
            Dim i1 As Integer = 0
            Dim i2 As Integer = halflength
            Dim bufindex As Integer = 0
            For k As Integer = 0 To halflength - 1
                buffer(bufindex) = data(i1)
                i1 += 1
                bufindex += 1
                buffer(bufindex) = data(i2)
                i2 += 1
                bufindex += 1
            Next

        End Sub
    End Class


End Namespace
