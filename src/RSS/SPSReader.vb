' Reads an SPS file in the layout SPSWriter produces. The constructor parses the fixed-width
' header and the description block, which leaves the stream at the first data row. Each spectrum
' read then returns the next row until naxis1 rows have been read, and close releases the stream.
' The header's dates and site fields and the description's sweep count, frequency limits, channel
' count, receiver count and sample width fill the public fields.
Imports System.IO

Namespace RSS
    Public Class SPSReader
        Inherits RSSBase
        'A class to read a SINGLE-RECEIVER SPS (Spectral Processor Save) file with fixed-point bits
        Public dateobs As DateTime
        Public dateend As DateTime
        Public observatory As String
        Public location As String
        Public latitude As Double
        Public longitude As Double
        Public elevation As Double
        Public timezone As Short
        Public observer As String
        Public author As String
        Public receivercount As Integer
        Public naxis1 As Integer
        Public naxis2 As Short
        Public freqcent As Double
        Public freqspan As Double
        Private bitmax As Short
        Private bitmin As Short
        Private currentspectrum As Integer = 0
        Friend fid As FileStream
        Friend binReader As BinaryReader
        Public Sub New(filename As String)
            fid = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
            binReader = New BinaryReader(fid)
            With binReader
                Dim p1 As String
                Dim p2 As Double
                Dim t1, t2 As Double
                Dim f As String
                Dim p() As String
                Dim i As Integer, s As String
                p1 = .ReadChars(10) '5s2s3s 
                ' These two doubles are day counts from the OLE Automation epoch, as RSSDate
                ' writes them; the frequencies taken from them are replaced once the description
                ' is parsed.
                t1 = .ReadDouble() 'VLA z
                t2 = .ReadDouble()
                dateobs = New Date(1899, 12, 30).AddDays(t1)
                dateend = New Date(1899, 12, 30).AddDays(t2)
                freqcent = 0.5 * (t1 + t2)
                freqspan = t2 - t1
                latitude = .ReadDouble()
                longitude = .ReadDouble()
                p2 = .ReadDouble()
                p2 = .ReadDouble()
                timezone = .ReadInt16()
                f = .ReadChars(10)
                author = .ReadChars(20)
                author = author.Trim()
                observatory = .ReadChars(20)
                observatory = observatory.Trim()
                location = .ReadChars(40)
                location = location.Trim
                ' This Int16 is overwritten below by the description's SWEEPS value.
                naxis1 = .ReadInt16()
                ' The description length counts one separator byte per field. ASCII decoding turns
                ' each 255 separator into '?', so '?' is a split character. Substring drops the
                ' four-character opening marker and the last five characters, the closing marker
                ' and its separator.
                i = .ReadInt32
                s = System.Text.Encoding.ASCII.GetString(.ReadBytes(i))
                s = s.Substring(4, s.Length - 9)
                p = s.Split(Chr(255), "?"c)
                ' Each field's number follows a fixed prefix: SWEEPS (6), LOWF (4), HIF (3), STEPS
                ' (5), RCVR (4) and COLORRES (8). Field 4 is not used, and an RCVR field with no
                ' digits means one receiver.
                naxis1 = CInt(p(0).Substring(6))
                t1 = Val(p(1).Substring(4))
                t2 = Val(p(2).Substring(3))
                freqcent = 0.5 * (t1 + t2)
                freqspan = t2 - t1
                naxis2 = CInt(p(3).Substring(5))
                If p(5).Length > 4 Then
                    receivercount = CInt(p(5).Substring(4))
                Else
                    receivercount = 1
                End If
                c = CInt(p(6).Substring(8))
            End With
        End Sub
        Public ReadOnly Property spectrum(Optional ByVal data() As Short = Nothing) As Short()
            'reads the next spectrum
            Get
                Dim result() As Short
                Dim k As Integer
                ' Each row is receivercount × naxis2 Int16 values, and a supplied data array is
                ' filled in place and must have exactly that length. Reversing the whole row's
                ' bytes undoes SPSWriter's reversal, restoring each sample's byte order and the
                ' channel order. Once naxis1 rows have been read, an ArgumentException is thrown.
                If currentspectrum < naxis1 Then
                    If data Is Nothing Then
                        ReDim result(receivercount * naxis2 - 1)
                    Else
                        result = data
                    End If
                    For k = 0 To result.Length - 1
                        result(k) = binReader.ReadInt16()
                    Next
                    ' A Static local in an instance member is kept per instance and is sized on
                    ' the first read only.
                    Static buff(2 * receivercount * naxis2 - 1) As Byte
                    Buffer.BlockCopy(result, 0, buff, 0, 2 * receivercount * naxis2)
                    Array.Reverse(buff)
                    Buffer.BlockCopy(buff, 0, result, 0, 2 * receivercount * naxis2)
                    ' Skips the FE FE that ends each row.
                    binReader.ReadBytes(2)
                    currentspectrum += 1
                    Return result
                Else
                    Throw New ArgumentException(sprintf("%s.spectrum - ran out of spectra.", Me.GetType().Name))
                End If
            End Get
        End Property
        Public Sub close()
            fid.Flush()
            fid.Close()
            binReader.Close()
        End Sub
    End Class

End Namespace
