' Streams spectra to one client over a loopback TCP socket. The constructor records the channel
' grid and sample range, starts listening and starts a one-second forms timer. When a connection
' is pending, a tick accepts it asynchronously and blocks on clientConnected until BASHandler
' stores the socket, signals and sends the ASCII header. After that, each spectrum assignment or
' DataHandler call converts one row to 16-bit samples, appends an FE FE marker and sends it, so
' those calls need a connected client.
Imports System.Threading

Namespace RSS
    Public Class RSSServer
        Inherits System.Net.Sockets.TcpListener
        ''' <summary>
        ''' Shared by every instance; it is reset before each accept and set by BASHandler, so the
        ''' tick handler does not return until clientSocket is assigned.
        ''' </summary>
        Public Shared clientConnected As New ManualResetEvent(False)
        Private stream As System.Net.Sockets.NetworkStream
        ''' <summary>
        ''' A forms timer, so ticks run on the UI message thread; its Enabled state also serves as
        ''' the listening flag.
        ''' </summary>
        Private WithEvents t As New System.Windows.Forms.Timer
        Private clientSocket As System.Net.Sockets.Socket
        Private rectype As ReceiverType
        Private bitmin As Single
        Private bitmax As Single
        Private c As ColorRes = ColorRes.twelvebit
        Public ExportedChannelCount As Integer
        Public chan1var As Integer
        Public chan2var As Integer
        Private fovar As Double
        Public df As Double
        ''' <summary>
        ''' df and ExportedChannelCount are assigned before freqcent because its setter divides by
        ''' df and centres ExportedChannelCount channels. bitmin and bitmax are the clamp range for
        ''' outgoing samples: 0–1023, 0–4095 or the full Short range.
        ''' </summary>
        Sub New(ByVal port As Integer, ByVal fCount As Integer, ByVal dfin As Double, ByVal fCent As Double, Optional ByVal fOffset As Double = 0, Optional ByVal rt As ReceiverType = ReceiverType.RTLDongle, Optional ByVal cx As ColorRes = ColorRes.twelvebit)


            ' Binding to the loopback address accepts connections from the local machine only.
            MyBase.New(New Net.IPEndPoint(Net.IPAddress.Loopback, port))
            Debug.Print(rt.ToString)
            df = dfin
            ExportedChannelCount = fCount
            freqcent = fCent
            FreqOffset = fOffset
            rectype = rt
            c = cx
            Select Case c
                Case ColorRes.tenbit
                    bitmin = 0
                    bitmax = 1023
                Case ColorRes.twelvebit
                    bitmin = 0
                    bitmax = 4095
                Case ColorRes.bipolar
                    bitmin = Short.MinValue '-32768
                    bitmax = Short.MaxValue
            End Select
            Debug.Print("rssserver.new " & rectype.ToString)
            Start()
            Debug.Print("rssserver.new listener started")
            t.Interval = 1000
            t.Start()
        End Sub
        ''' <summary>
        ''' Stopping the timer before accepting keeps later ticks from starting a second accept, and
        ''' listening then reports False, which ends WaitForConnection's second loop.
        ''' </summary>
        Public Sub listenertimerhandler(ByVal x As Object, ByVal y As EventArgs) Handles t.Tick
            If Pending() Then
                t.Stop()
                clientConnected.Reset()
                BeginAcceptSocket(AddressOf BASHandler, Me)
                clientConnected.WaitOne()
            End If


        End Sub
        Public ReadOnly Property listening As Boolean
            Get
                Return t.Enabled
            End Get

        End Property
        ''' <summary>
        ''' AsyncState is this server, passed as Me by the tick handler. The event is set before the
        ''' header is sent, so the waiting tick handler may resume before the client has received
        ''' it.
        ''' </summary>
        Public Sub BASHandler(ByVal u As IAsyncResult)
            Dim listener As System.Net.Sockets.TcpListener = CType(u.AsyncState, Net.Sockets.TcpListener)
            clientSocket = listener.EndAcceptSocket(u)
            clientSocket.Blocking = True
            printf("Client connected completed")
            clientConnected.Set()
            clientSocket.Send(IntroByte())
        End Sub
        ''' <summary>
        ''' The F, S, O, C and R fields carry centre frequency, span, offset, channel count and
        ''' receiver count, the frequencies rounded to integers by CInt, each field closed with '|'.
        ''' </summary>
        Function IntroString() As String
            'converts the header information to the packet to return to the client
            Dim result As String = sprintf("F %d|S %d|O %d|C %d|R %d|", CInt(freqcent), CInt(freqspan), CInt(FreqOffset), ExportedChannelCount, ReceiverCount)
            Debug.Print(result)
            Return result

        End Function
        Function IntroByte() As Byte()
            Return Text.Encoding.ASCII.GetBytes(IntroString)
        End Function
        Private intbytbuff() As Byte
        ''' <summary>
        ''' data must hold exactly ExportedChannelCount × ReceiverCount samples, or it throws after
        ''' sizing the buffer. Array.Reverse reorders the caller's array in place. Samples go out
        ''' little-endian unless bigendian swaps each byte pair, and the last two bytes are FE FE.
        ''' </summary>
        Public Sub DataHandler(ByVal data() As Short, Optional ByVal bigendian As Boolean = False)
            'sends data to the remote. stopall indicates the scan is over and deal with it!
            Dim buflen As Integer = ExportedChannelCount * ReceiverCount

            Dim bytelen As Integer = buflen * 2 + 2
            If intbytbuff Is Nothing OrElse intbytbuff.Length <> bytelen Then
                ReDim intbytbuff(bytelen - 1)
            End If
            If data.Length <> buflen Then
                Throw New ApplicationException(sprintf("%s.DataHandler - array provided (%d) does not have the correct length (%d).", Me.GetType().Name, data.Length, buflen))
            End If
            Array.Reverse(data)
            Buffer.BlockCopy(data, 0, intbytbuff, 0, 2 * data.Length)
            If bigendian Then
                For k As Integer = 0 To intbytbuff.Length - 2 Step 2
                    Dim x = intbytbuff(k)
                    intbytbuff(k) = intbytbuff(k + 1)
                    intbytbuff(k + 1) = x
                Next
            End If
            intbytbuff(intbytbuff.Length - 2) = &HFE
            intbytbuff(intbytbuff.Length - 1) = &HFE
            clientSocket.Send(intbytbuff)
        End Sub
        Private intbuff() As Short
        Private intbuff2() As Byte
        Private buff() As Double
        ''' <summary>
        ''' Each value becomes clamp(scale·bitmax·(value+offset), bitmin, bitmax): with twelvebit,
        ''' scale 1 and offset 0, 0.5 gives 2047.5, which CShort rounds to 2048, and 1.2 clamps to
        ''' 4095. The buffers are reused until the expected length changes, and the FE FE tail is
        ''' copied only when they are reallocated, since the later BlockCopy fills only the bytes
        ''' before it.
        ''' </summary>
        Public WriteOnly Property spectrum(Optional ByVal offset As Double = 0, Optional ByVal scale As Double = 1, Optional ByVal bigendian As Boolean = False) As Double()
            Set(value As Double())
                Dim buflen As Integer = ExportedChannelCount * ReceiverCount
                Dim bytelen As Integer = buflen * 2 + 2
                If intbuff Is Nothing OrElse intbuff.Length <> buflen Then
                    ReDim intbuff(buflen - 1)
                    ReDim intbuff2(bytelen - 1)
                    ReDim buff(buflen - 1)
                    Array.Copy(RSSBase.fefe, 0, intbuff2, intbuff2.Length - 2, 2)
                    printf("RSS.RSSServer.spectrum - chan count %d; rcvrs x cc %d; byte len %d", ExportedChannelCount, buflen, bytelen)
                End If
                If value.Length <> buflen Then
                    Throw New ArgumentException(sprintf("%s.DataHandler - array provided (%d) does not have the correct length (%d).", Me.GetType().Name, value.Length, buflen))
                End If

                Dim f As Double = scale * bitmax
                Dim x As Double
                For k As Integer = 0 To buflen - 1
                    x = Math.Max(bitmin, Math.Min(f * (value(k) + offset), bitmax))
                    intbuff(k) = CShort(x)
                Next
                ' Reversing the samples and then, with bigendian, swapping each byte pair gives
                ' the same byte order as an SPSWriter data row: samples s0, s1 are sent as s1
                ' high, s1 low, s0 high, s0 low.
                Array.Reverse(intbuff)
                Buffer.BlockCopy(intbuff, 0, intbuff2, 0, intbuff2.Length - 2)
                If bigendian Then
                    Dim t As Byte, k2 As Integer
                    For k As Integer = 0 To intbuff2.Length - 3 Step 2
                        t = intbuff2(k)
                        k2 = k + 1
                        intbuff2(k) = intbuff2(k2)
                        intbuff2(k2) = t
                    Next
                End If
                clientSocket.Send(intbuff2)
            End Set
        End Property
        Private buff2() As Short
        ''' <summary>
        ''' Unlike the spectrum property, scale is not multiplied by bitmax: samples are
        ''' clamp((d+offset)·scale, bitmin, bitmax). buff2 is sized once from the first call's d,
        ''' and the Short overload then requires that length to equal ExportedChannelCount ×
        ''' ReceiverCount.
        ''' </summary>
        Public Sub DataHandler(ByVal d() As Single, ByRef offset As Single, ByRef scale As Single, Optional ByVal bigendian As Boolean = False)
            'sends data to the remote. Stopall indicates the scan is over and deal with it!
            If buff2 Is Nothing Then
                ReDim buff2(d.Length - 1)
            End If
            For k As Integer = 0 To d.Length - 1
                buff2(k) = CShort(Math.Min(Math.Max(bitmin, (d(k) + offset) * scale), bitmax))
            Next
            DataHandler(buff2, bigendian)

        End Sub
        Public Sub stopall()
            t.Stop()
            Threading.Thread.Sleep(t.Interval)
            Application.DoEvents()
            If Not clientSocket Is Nothing Then
                clientSocket.Close()
            End If
            MyBase.Stop()
        End Sub
        ''' <summary>
        ''' The getter returns the midpoint of the channel grid, not the value assigned. Setting 100
        ''' with df 1 and 5 channels gives chan1var 98 and chan2var 102, so freq1 is 98, freq2 is
        ''' 102, freqspan is 4 and freqcent is 100; the span is (count−1)·df.
        ''' </summary>
        Public Property freqcent() As Double
            Get
                Return 0.5 * (freq1 + freq2)
            End Get
            Set(ByVal value As Double)

                chan1var = CInt(value / df - 0.5 * (ExportedChannelCount - 1))
                chan2var = chan1var + ExportedChannelCount - 1

            End Set
        End Property
        Public ReadOnly Property chan1() As Integer
            Get
                Return chan1var
            End Get
        End Property
        Public ReadOnly Property chan2() As Integer
            Get
                Return chan2var
            End Get
        End Property
        Public ReadOnly Property freqspan() As Double
            Get
                Return freq2 - freq1
            End Get

        End Property
        Public ReadOnly Property freq1() As Double
            Get
                Return chan1var * df
            End Get
        End Property
        Public ReadOnly Property freq2() As Double
            Get
                Return chan2var * df
            End Get
        End Property
        Public Property FreqOffset() As Double
            Get
                Return fovar
            End Get
            Set(ByVal value As Double)
                fovar = value
            End Set
        End Property
        ''' <summary>
        ''' FSX12bitSwitching and DualReceiver give 2, RTLDongle and SingleReceiver give 1, and any
        ''' other type returns Nothing, which is 0 for Integer and makes the expected row length 0.
        ''' </summary>
        Public ReadOnly Property ReceiverCount() As Integer
            Get
                Select Case rectype
                    Case ReceiverType.FSX12bitSwitching
                        Return 2
                    Case ReceiverType.RTLDongle
                        Return 1
                    Case ReceiverType.SingleReceiver
                        Return 1
                    Case ReceiverType.DualReceiver
                        Return 2

                End Select
                Return Nothing

            End Get
        End Property
        ''' <summary>
        ''' The first loop runs only while the timer is stopped; the second waits while it runs,
        ''' that is until a tick has accepted a client. quit is ByRef so that code run by DoEvents
        ''' can set it and end either loop.
        ''' </summary>
        Sub WaitForConnection(ByRef quit As Boolean, Optional ByVal intervalms As Integer = 300)
            'Puts the program in a loop until a connection is made or the quit variable is true
            While Not listening AndAlso Not quit
                Thread.Sleep(intervalms)
                Application.DoEvents()

            End While
            While listening AndAlso Not quit
                Thread.Sleep(intervalms)
                Application.DoEvents()

            End While

        End Sub

    End Class

End Namespace
