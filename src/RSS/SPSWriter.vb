' Collects spectra in memory and saves them as an SPS file. The constructor sizes data as naxis1
' rows of receivercount × naxis2 Short samples. The spectrum setters fill one row per call and
' scale floating-point input into the bitmin–bitmax range; in linear mode they stop when full, in
' circular mode they overwrite the oldest row. export opens a file, writes the header (which in
' linear mode first trims data to the rows filled), writes every row oldest first and closes.
' currentspectrum is the next row to write, which is also the oldest row once the buffer wraps.
Imports System.Buffer
Imports System.IO

Namespace RSS
    Public Class SPSWriter
        Inherits RSSBase
        'A class to write SPS (Spectral Processor Save) format data
        Public dateobs As DateTime
        Public dateend As DateTime
        Public observatory As String = Nothing
        Public location As String = Nothing
        Public latitude As Double = 0.0#
        Public longitude As Double = 0.0#
        Public elevation As Double = 0.0#
        Public timezone As Short = 0
        Public observer As String = Nothing
        Public author As String = Nothing
        Public receivercount As Integer = 1
        Public naxis2 As Short
        ''' <summary>
        ''' A positive newnaxis2 that differs from naxis2 reallocates every row and discards the
        ''' data. Otherwise rows are kept and only new ones are allocated, starting from the old
        ''' count, because naxis1 returns naxis1var until it is updated below. Growing 10 rows to 15
        ''' allocates rows 10–14, and shrinking drops the tail rows. The getter ignores the
        ''' argument.
        ''' </summary>
        Public Overloads Property naxis1(Optional ByVal newnaxis2 As Integer = 0) As Integer
            Get
                Return naxis1var
            End Get

            Set(ByVal value As Integer)
                Dim kx As Integer
                If newnaxis2 > 0 AndAlso naxis2 <> newnaxis2 Then
                    ReDim data(value - 1)
                    naxis2 = newnaxis2
                    For kx = 0 To value - 1
                        ReDim data(kx)(receivercount * naxis2 - 1)
                    Next
                Else
                    ReDim Preserve data(value - 1)
                    For kx = naxis1 To value - 1

                        ReDim data(kx)(receivercount * naxis2 - 1)
                    Next
                End If
                naxis1var = value
                ' After shrinking, the write position must stay inside the rows: a circular buffer
                ' starts over, a linear one is full.
                If circular AndAlso currentspectrum >= naxis1 Then
                    currentspectrum = 0
                ElseIf currentspectrum > naxis1 Then
                    currentspectrum = naxis1
                End If

            End Set
        End Property
        Public freqcent As Double
        Public freqspan As Double
        Private bitmax As Short
        Private bitmin As Short
        Private ext As String
        Public data()() As Short
        Public circular As Boolean = False
        Friend fid As FileStream
        Friend binWriter As BinaryWriter
        Public obs As ObservatoryData
        Private currentspectrum As Integer = 0
        Private naxis1var As Integer
        ''' <summary>
        ''' receivercount is assigned before naxis1 because the row length is receivercount ×
        ''' naxis2. Bipolar samples use the full Short range and a .dat extension; the unsigned
        ''' widths use .sps.
        ''' </summary>
        Sub New(ByVal numberofspectra As Integer, ByVal numberofspectralchannels As Integer, ByVal circularmode As Boolean, Optional ByVal wordsize As ColorRes = ColorRes.twelvebit, Optional ByVal reccount As Integer = 1)
            receivercount = reccount
            c = wordsize
            circular = circularmode
            naxis1(numberofspectralchannels) = numberofspectra

            Select Case c
                Case ColorRes.tenbit
                    bitmax = 1023
                    bitmin = 0
                    ext = ".sps"

                Case ColorRes.twelvebit
                    bitmax = 4095
                    bitmin = 0
                    ext = ".sps"

                Case ColorRes.bipolar
                    bitmax = Short.MaxValue
                    bitmin = Short.MinValue '-32768
                    ext = ".dat"
            End Select
        End Sub
        Public Sub OpenFile(Optional ByVal filename As String = Nothing, Optional ByVal path As String = Nothing)
            Dim realfile As String
            If String.IsNullOrEmpty(filename) Then
                filename = standardfilename()
            End If

            If String.IsNullOrEmpty(path) Then
                realfile = filename
            Else
                realfile = My.Computer.FileSystem.CombinePath(path, filename)
            End If
            ' FileMode.Create replaces any existing file of that name.
            fid = New FileStream(realfile, FileMode.Create)
            binWriter = New BinaryWriter(fid)

        End Sub
        ''' <summary>
        ''' The name is the current UTC time in fileformat plus ext; the overload below formats t as
        ''' given, without converting it.
        ''' </summary>
        Public Function standardfilename()
            Return DateTime.UtcNow.ToString(fileformat) & ext
        End Function
        Public Function standardfilename(t As DateTime, Optional path As String = Nothing)
            Dim retval As String = t.ToString(fileformat) & ext
            If Not String.IsNullOrEmpty(path) Then retval = My.Computer.FileSystem.CombinePath(path, retval)
            Return retval
        End Function
        ''' <summary>
        ''' The obs parameter hides the obs field. author, observatory and location must be set,
        ''' here or by the caller, because PadRight on Nothing throws. They must also fit 20, 20 and
        ''' 40 characters, because PadRight does not truncate and SPSReader reads fixed widths.
        ''' </summary>
        Public Sub WriteHeader(ByVal obs As ObservatoryData.observatory)

            'Writes the standard SPS file header
            If Not IsNothing(obs) Then
                With obs
                    Me.observatory = .f
                    Me.observer = .observer
                    Me.author = .observer
                    Me.timezone = .timezone
                    Me.latitude = .latitude
                    Me.longitude = .longitude
                    Me.location = .location
                End With
            End If
            ' In linear mode an unfilled buffer shrinks to the rows written, so the SWEEPS count
            ' and WriteData cover only filled rows.
            If Not circular AndAlso Not isfull Then
                naxis1(0) = currentspectrum
            End If

            binWriter.Write(sprintf("%05d%02d%03d", majorversion, minorversion, minorminorversion).ToCharArray)
            binWriter.Write(RSSDate(dateobs))          'starttime according to VLA's time base
            binWriter.Write(RSSDate(dateend))            'end time also
            binWriter.Write(latitude)
            binWriter.Write(longitude)
            binWriter.Write(0.0#)                   'no elevation
            binWriter.Write(0.0#)                   'sidereal time 0 since no elevation.
            binWriter.Write(timezone)
            binWriter.Write("0000000000".ToCharArray)       'reserved39 - misc compatibility stuff
            binWriter.Write(author.PadRight(20).ToCharArray)                   'self explanatory
            binWriter.Write(observatory.PadRight(20).ToCharArray)          'also self-explanatory
            binWriter.Write(location.PadRight(40).ToCharArray)            'likewise
            binWriter.Write(naxis2)                     'naxis2 - what makes this mode tick - the number of spectral channels

            Dim s(7) As String

            ' The fields are written in the order SPSReader splits them, each followed by one 255
            ' byte; descrlen + 8 counts those eight separators, so the length prefix covers the
            ' whole block.
            s(0) = sprintf("*[[*SWEEPS%d", naxis1(0))
            s(1) = sprintf("LOWF%d", CInt(freqcent - freqspan / 2))
            s(2) = sprintf("HIF%d", CInt(freqcent + freqspan / 2))
            s(3) = sprintf("STEPS%d", naxis2)
            s(4) = "DUALSPECFILE" & (receivercount <> 1).ToString
            s(5) = sprintf("RCVR%d", receivercount)
            s(6) = sprintf("COLORRES%d", c)
            s(7) = sprintf("*]]*")
            Dim descrlen As Integer = 0
            For k As Integer = 0 To s.Length - 1
                descrlen += s(k).Length
            Next
            binWriter.Write(descrlen + 8)
            For k As Integer = 0 To s.Length - 1
                binWriter.Write(s(k).ToCharArray)
                binWriter.Write(ff)
            Next

        End Sub

        ''' <summary>
        ''' Rows run from currentspectrum and wrap with Mod, so a circular buffer is saved oldest
        ''' first: with 4 rows and currentspectrum 1 the order is 1, 2, 3, 0. In linear mode
        ''' currentspectrum equals naxis1 after trimming, so rows come out from 0 onward.
        ''' </summary>
        Public Sub WriteData()
            'writes the actual data in SPS format
            ' all of our new-style SPS files are 2 bytes per channel.
            Static buff(2 * receivercount * naxis2 - 1) As Byte
            If Not circular AndAlso (currentspectrum < data.Length) Then
                naxis1(0) = currentspectrum
            End If
            Dim linelen As Integer = 2 * receivercount * naxis2
            For n As Integer = currentspectrum To currentspectrum + naxis1(0) - 1
                'this stuff relies on 2's complement representation.
                BlockCopy(data(n Mod naxis1(0)), 0, buff, 0, linelen)
                ' Reversing the row's bytes stores each sample big-endian and the channels in
                ' reverse order: samples 1, 2 in bytes 01 00 02 00 become 00 02 00 01. SPSReader
                ' applies the same reversal to undo it.
                Array.Reverse(buff, 0, linelen)
                binWriter.Write(buff, 0, linelen)
                'the test data apparently has a structure somewhere in the data where 5 zeroes is followed by "255"
                'don't ask me how that made it in there - no solution found!

                binWriter.Write(fefe)
            Next
        End Sub
        ''' <summary>
        ''' Each handle is cleared after closing, so repeated calls do nothing.
        ''' </summary>
        Public Sub close()
            If Not fid Is Nothing Then
                fid.Flush()
                fid.Close()
                fid = Nothing
            End If
            If Not binWriter Is Nothing Then
                binWriter.Close()
                binWriter = Nothing

            End If
        End Sub
        ''' <summary>
        ''' The Finally closes the file even when writing the header or the data throws.
        ''' </summary>
        Public Sub export(ByVal obs As ObservatoryData.observatory, Optional ByVal filename As String = Nothing, Optional ByVal path As String = Nothing)


            OpenFile(filename, path)
            Try
                WriteHeader(obs)
                WriteData()
            Finally
                close()
            End Try

        End Sub
        ''' <summary>
        ''' Folds the shared per-row helpers over all rows; with no rows the results are
        ''' Short.MaxValue and Short.MinValue.
        ''' </summary>
        Public Overloads Function minimum() As Short

            Dim result1 As Short
            Dim result As Short = Short.MaxValue
            For k As Integer = 0 To data.Length - 1
                result1 = minimum(data(k))
                If result1 < result Then
                    result = result1
                End If
            Next
            Return result

        End Function
        Public Overloads Function maximum() As Short
            Dim result As Short = Short.MinValue
            Dim result1 As Short
            For k As Integer = 0 To data.Length - 1
                result1 = maximum(data(k))
                If result1 > result Then
                    result = result1
                End If
            Next
            Return result

        End Function
        ''' <summary>
        ''' Copies value into the current row. Linear mode throws once naxis1 rows are written, and
        ''' circular mode wraps to row 0. A value shorter than a row leaves that row's remaining old
        ''' samples in place.
        ''' </summary>
        Public WriteOnly Property spectrum() As Short()
            Set(value As Short())
                If Not circular AndAlso currentspectrum >= naxis1(0) Then
                    Throw New ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", Me.GetType().Name, currentspectrum + 1, naxis1(0)))
                End If
                Array.Copy(value, data(currentspectrum), value.Length)
                currentspectrum += 1
                If circular Then
                    currentspectrum = currentspectrum Mod naxis1(0)
                End If


            End Set
        End Property
        ''' <summary>
        ''' Stores the next scan for the SPS file.
        ''' </summary>
        ''' <param name="offset">added to spectrum to pre-translate</param>
        ''' <param name="scale">multiplies (data+offset) and scales it</param>
        ''' <value>array of floats giving the spectrum.</value>
        Public WriteOnly Property spectrum(ByVal offset As Single, ByVal scale As Single) As Single()
            'note: this is a CUSTOM function and not in the original
            Set(value As Single())
                If Not circular AndAlso currentspectrum >= naxis1(0) Then
                    Throw New ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", Me.GetType().Name, currentspectrum + 1, naxis1(0)))
                End If
                Dim buff() As Short = data(currentspectrum)
                ' The whole sample range maps onto a unit input: with twelvebit, scale 1 and
                ' offset 0, 0.25 gives 1023.75, which the implicit conversion rounds to 1024.
                ' Bipolar multiplies by scale × 65535 and clamps below bitmin. Unlike the Double
                ' setter, this one does not interleave its input.
                Dim mult As Single = scale * (CSng(bitmax) - bitmin)
                Dim sbmin As Single = bitmin
                Dim sbmax As Single = bitmax
                For k As Integer = 0 To value.Length - 1
                    buff(k) = Math.Min(Math.Max(sbmin, mult * (value(k) + offset)), sbmax)
                Next
                currentspectrum += 1
                If circular Then
                    currentspectrum = currentspectrum Mod naxis1(0)
                End If

            End Set
        End Property
        Private iB() As Double
        Public WriteOnly Property spectrum(ByVal offset As Double, ByVal scale As Double) As Double()
            'note: this is a CUSTOM function and not in the original
            Set(value As Double())
                If Not circular AndAlso currentspectrum >= naxis1(0) Then
                    Throw New ApplicationException(sprintf("%s.spectrum - too many spectra written: %d (max %d).", Me.GetType().Name, currentspectrum + 1, naxis1(0)))
                End If
                ' With more than one receiver, the input is taken as receiver 1's channels
                ' followed by receiver 2's and is interleaved into iB, which is reused while the
                ' length stays the same.
                If receivercount > 1 Then
                    'interleave the data
                    If iB Is Nothing OrElse iB.Length <> value.Length Then
                        ReDim iB(value.Length - 1)
                    End If
                    interleave(value, iB)
                    value = iB
                End If

                Dim buff() As Short = data(currentspectrum)
                Dim mult As Double = scale * (CDbl(bitmax) - bitmin)
                Dim sbmin As Double = bitmin
                Dim sbmax As Double = bitmax
                For k As Integer = 0 To value.Length - 1
                    buff(k) = Math.Min(Math.Max(sbmin, mult * (value(k) + offset)), sbmax)
                Next
                currentspectrum += 1
                If circular Then
                    currentspectrum = currentspectrum Mod naxis1(0)
                End If

            End Set
        End Property
        ''' <summary>
        ''' True only in linear mode once the write position has reached naxis1; a circular buffer
        ''' never reports full.
        ''' </summary>
        Public ReadOnly Property isfull() As Boolean
            Get

                If circular OrElse currentspectrum <> naxis1(0) Then
                    Return False
                End If

                Return True

            End Get
        End Property
    End Class


End Namespace
