Imports System.Threading.Thread
Imports FFTWSharp
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Management

''' <summary>
''' Keeps separate buffers and a separate FFTW plan for each worker slot, so queued work items never
''' share memory. Slots are used round robin, and a result comes back threadcount calls after its
''' input.
''' </summary>
Public Class SpectralProcessing

    ' General Parameters for Fourier processing
    '===================================
    Public bytespersample As Integer = 4                ' 4 bytes per sample (1 I value + 1 Q value for real or complex data)
    Public Delegate Sub elog(ByVal a As String, ByVal b As String, ByVal c As Boolean, ByVal d As System.Text.Encoding)


    ' Public Fourier processing parameters
    '===================================
    Public N As Integer = 256                           ' Number of complex samples per spectrum
    Public k As Integer = 1                             ' Number of Fourier frames for each imported time-domain frame (k=1 default for no FP)
    Public threadcount As Integer                       ' Number of threads. threadcount = latency = k * (latency used for an entire Fourier processing step)
    Public corecount As Integer                         ' Number of CPU cores


    ' Private / Internal Parameters for Fourier processing
    '===================================
    Private filtertaps()() As Double                    ' First dimension = tap index in range 0<=m<k, Second dimension = filter coefficient index in range 0<=n<N
    Private currentthread As Integer                    ' Index of thread to use and check when queueing next item for Fourier processing/filtering 

    ' Internal parameters appended to the Fourier processing threadpool queue that can change every time the queue is run. Each Fourier processing thread
    '     with index 0<=currentthread<threadcount has a "frameinfo" structure which is sent to the threadpool for processing data
    '     and an index "currentthread" to know when each thread is ready. The public property "run" can be used to set
    '     the parameters and run the threading process.
    Structure frameinfo
        Public corecount As Integer                     ' Number of cores available (used in case we call Threading.ThreadPool.GetAvailableThreads(corecount, threadcount))
        Public buf1a() As Byte                          ' Time domain signal: Input buffer 1a (byte integers), length = bytespersample * N * (could be any multiple of (k-1) if frames are sent that way)
        Public buf1b() As Double                        ' Time domain signal: Input buffer 1b (real double precision), length = 2 * N * (could be any multiple of (k-1) if frames are sent that way)
        Public buf2() As Short                          ' Time domain signal: Internal buffer 2 (16-bit integers), length = 2 * N
        Public buf3()() As Double                       ' Time domain signal: Buffer 3 for each k-th frame (double precision), length = k frames & each frame length = 2 * N
        Public buf4() As Double                         ' Frequency domain signal: Input buffer with padded zeros, length = 2 * N
        Public buf5() As Double                         ' Frequency domain signal: Output buffer, length = 2 * N
        Public buf6() As Double                         ' Frequency domain signal: Unique buffer for averaging power signal (final step, not needed for FFTW), length = N
        Public taps()() As Double                       ' taps(k frames, N)
        Public fftwplan As IntPtr                       ' Pointer to FFTW plan
        Public timelimit As Double                      ' time limit for further processing
    End Structure

    ' Member variables for this class
    Private buf2()() As Short                           ' buf2(threadcount, 2*N)
    Private buf3()()() As Double                        ' buf3(threadcount, k frames, 2*N)
    Private buf4()() As Double                          ' buf4(threadcount, 2*N), which stores the FFTW input for the padded spectrum
    Private buf5()() As Double                          ' buf5(threadcount, 2*N), which stores the FFTW output for the padded spectrum
    Private taps()()() As Double                        ' taps(threadcount, k frames, N)
    Private fftwhin(), fftwhout() As GCHandle           ' fftwhin(threadcount), fftwhout(threadcount), used as input/output for FFTW
    Private fftwplan() As IntPtr                        ' We will create one plan per thread, which is easier than trying to serialize the threads.
    Private info() As frameinfo                         ' Data to be sent to the threaded orocedures.
    Public filterpath As String = ""                    ' Accessible from main.vb -- filter path for loading taps
    Public pollinterval As Integer = 20                 ' Number of frames after which thread timers are checked in the 'watch the clock' scheme

    ' Window options
    '========================================
    Public WindowFlag As Boolean = False                ' Flag to turn on or off the windowing function
    Private win As WindowFunctions

    Sub New(ByVal Nin As Integer, ByVal threadcountin As Integer, ByVal inttime As Double, Optional ByVal kin As Integer = 1, Optional ByVal bps As Integer = 4, Optional ByVal tapspath As String = Nothing)
        N = Nin                         ' Note, N is the complex number of samples used to create the PSD for one data frame.
        threadcount = threadcountin
        k = kin
        bytespersample = bps
        integrationtime = inttime

        ' Load filter file if N and the number of frames is large.
        ' The raw INT16 text files actually have twice the number of samples.
        ' The starting number in the filename is 2*N.
        If (k > 1) Then
            ' Filtering with k > 1 accepts N only up to 2048.
            If (N > 2048) Then Throw New ArgumentException(sprintf("%s.New - Fourier frame %d is too large.", Me.GetType.Name, N))
            ' For N = 1024 and k = 4 this gives "LPF00102404.fcf".
            Dim strTaps As String = sprintf("LPF%06d%02d.fcf", N, k)
            If (Not tapspath Is Nothing) Then strTaps = My.Computer.FileSystem.CombinePath(tapspath, strTaps)
            filtertaps = LoadFilterTaps(strTaps, k, N)
        End If

        Dim i, j As Integer
        ReDim buf2(threadcount - 1), buf3(threadcount - 1), buf4(threadcount - 1), buf5(threadcount - 1), taps(threadcount - 1)
        For i = 0 To threadcount - 1
            ReDim buf3(i)(k - 1), taps(i)(k - 1)
        Next
        ReDim fftwhin(threadcount - 1), fftwhout(threadcount - 1), fftwplan(threadcount - 1)
        ReDim info(threadcount - 1)

        Dim n1 As Integer
        n1 = 2 * N
        For i = 0 To threadcount - 1
            ReDim buf2(i)(n1 - 1)                                   ' fftw buffers
            For j = 0 To k - 1                                      ' For each k frame
                ReDim buf3(i)(j)(n1 - 1)                            ' fftw buffers
            Next
            ReDim buf4(i)(n1 - 1), buf5(i)(n1 - 1)                  ' fftw buffers
            If (k > 1) Then                                         ' Prepare taps if k > 1 (if k=1 then no filtering is done)
                For j = 0 To k - 1
                    ReDim taps(i)(j)(N - 1)                         ' Each FFT frame is N points in length, N = number of Fourier samples
                    Array.Copy(filtertaps(j), taps(i)(j), N)        ' Copy taps from file to the taps(i, :, :) buffer
                Next
            End If
            ' Pinned so the addresses given to FFTW stay valid when the GC moves objects. close
            ' frees them.
            fftwhin(i) = GCHandle.Alloc(buf4(i), GCHandleType.Pinned)
            fftwhout(i) = GCHandle.Alloc(buf5(i), GCHandleType.Pinned)
            ' The plan is bound to this slot's buf4 and buf5 and works on N interleaved I/Q
            ' points, which is 2N doubles. Measure times trial FFTs here, so construction is slow.
            fftwplan(i) = fftw.dft_1d(N, fftwhin(i).AddrOfPinnedObject(), fftwhout(i).AddrOfPinnedObject(), fftw_direction.Forward, fftw_flags.Measure)        ' create plan
        Next

        win = New WindowFunctions(N, WindowFunctions.wfType.Blackman)

        ' Collect the number of cores for time control of integration
        corecount = 0
        Dim objvar As ManagementBaseObject
        ' Sums physical cores over all processors. This caps the time limit computed in run.
        For Each objvar In New ManagementObjectSearcher("Select * from Win32_Processor").Get()
            corecount = corecount + Val(objvar("NumberOfCores").ToString())
        Next
    End Sub


    Public Function LoadFilterTaps(ByVal filename As String, k As Integer, N As Integer) As Double()()
        Dim f As String
        f = My.Computer.FileSystem.ReadAllText(filename, System.Text.Encoding.ASCII)

        Dim sa() As String
        sa = f.Split(vbLf)

        ' The file needs 17 lines besides at least 4*N tap lines.
        If (sa.Length - 17 < 4 * N) Then
            Throw New ArgumentException(sprintf("%s.process - incorrect number %d of taps found in the filter file %s; %d expected.", Me.GetType.Name, sa.Length - 17, filename, 4 * N))
        End If

        Dim taps As Double()() = New Double(k - 1)() {}
        Dim j, ti, m As Integer
        Dim row() As Double
        j = 0
        ' Taps start after the "Numerator:" line. Frame m takes the next N lines in order.
        While (Not sa(j).StartsWith("Numerator:"))
            j = j + 1
        End While
        Dim mi As Double = -1.0

        For m = 0 To k - 1
            ReDim taps(m)(N - 1)
            row = taps(m)
            For ti = 0 To N - 1
                j = j + 1
                row(ti) = Val(sa(j))
                If (Math.Abs(row(ti)) > mi) Then mi = Math.Abs(row(ti))
            Next ti
        Next m

        For m = 0 To k - 1
            row = taps(m)
            For ti = 0 To N - 1
                ' Scales so the largest absolute tap becomes 1.5. A maximum of 0.02 gives a
                ' divisor of 0.0133.
                row(ti) = row(ti) / (mi / 1.5)
            Next ti
        Next m

        Return taps
    End Function

    ' Process data
    Private Sub process(ByVal info As Object)
        Dim ix_batch As Integer                         ' Number of Fourier frames in data frame
        Dim i, j, nf As Integer
        Dim idx, b1, b2 As Integer
        Dim buf2() As Short
        Dim buf3(), buf4(), buf5(), buf6() As Double
        Dim ix As Integer
        Dim ix1 As Integer
        Dim starttime As Date = Now

        Dim imax As Integer = N - 1
        Dim n1 As Integer = N << 1
        Dim nmax As Integer = n1 - 1
        Dim divider As Double = Math.Sqrt(N)
        ix = 0

        b1 = bytespersample * N
        buf2 = info.buf2
        buf4 = info.buf4
        buf5 = info.buf5
        buf6 = info.buf6
        ' buf6 is the caller's result array, so old contents must not enter the sum.
        Array.Clear(buf6, 0, buf6.Length)   ' Make sure the averaging buffer is empty.

        If (info.buf1a IsNot Nothing) Then
            Dim buf1a() As Byte = info.buf1a
            ix_batch = buf1a.Length \ (bytespersample * N)  ' Set the number of FFTs in the batch
            ' Preloads the first k-1 frames into the buf3 ring, so the filter has full history
            ' when the main loop starts.
            For nf = 0 To k - 2
                Buffer.BlockCopy(buf1a, ix * b1, info.buf2, 0, b1)
                buf3 = info.buf3(ix)
                For j = 0 To n1 - 1
                    buf3(j) = buf2(j)
                Next
                ix = ix + 1
            Next nf

        Else
            Dim buf1b() As Double = info.buf1b
            ix_batch = buf1b.Length \ n1
            For nf = 0 To k - 2
                Array.Copy(buf1b, ix * n1, info.buf3(ix), 0, n1)
                ix = ix + 1
            Next nf
        End If

        ix1 = 0
        idx = ix * b1
        ' Gives ix_batch-k+1 spectra, so 10 frames with k = 4 give 7.
        For nf = 0 To ix_batch - k
            Dim tb3() As Double
            If (k > 1) Then
                tb3 = info.buf3(ix)
            Else
                tb3 = buf4
            End If

            If (Not info.buf1a Is Nothing) Then

                ' Convert input to doubles
                Buffer.BlockCopy(info.buf1a, idx, buf2, 0, b1)
                For i = 0 To nmax
                    tb3(i) = buf2(i)
                Next

            Else

                ' Copy the time series into the Fourier buffer.
                b2 = N << 4
                ' b2 = 16N bytes, which is 2N doubles, one complex frame. The first k-1 frames are
                ' already in the buf3 ring.
                Buffer.BlockCopy(info.buf1b, (nf + k - 1) * b2, tb3, 0, b2)
            End If

            If (k > 1) Then

                ' Filter (make sure that the filtered values are cleared)
                Array.Clear(buf4, 0, n1)
                Dim m As Integer
                For m = 0 To k - 1
                    ' Walks the ring from the oldest frame (m = 0) to the newest one just written
                    ' (m = k-1). With k = 4 and ix = 1, m = 0..3 reads slots 2, 3, 0, 1.
                    Dim km As Integer = (ix + m + 1) Mod k
                    Dim j1 As Integer = 0
                    Dim b3() As Double = info.buf3(km)
                    Dim tap() As Double = info.taps(m)
                    For j = 0 To imax
                        Dim tapo As Double = tap(j)
                        buf4(j1) = buf4(j1) + (tapo * b3(j1))
                        j1 = j1 + 1
                        buf4(j1) = buf4(j1) + (tapo * b3(j1))
                        j1 = j1 + 1
                    Next j
                Next

            Else
                ' The window is applied only without filtering. With k > 1 the taps shape the
                ' frame instead.
                If (WindowFlag) Then win.mult2(tb3)
            End If

            ' Compute an FFT
            ix = (ix + 1) Mod k
            Dim fftwplan As IntPtr = info.fftwplan
            fftw.execute(fftwplan)
            For j = 0 To imax
                Dim jj As Integer = j << 1
                Dim b4 As Double = buf5(jj)                ' Get i
                Dim b5 As Double = buf5(jj + 1)            ' Get q
                ' Adds |X|² per bin in FFTW output order, starting at DC.
                buf6(j) = buf6(j) + (b4 * b4 + b5 * b5)
            Next
            idx = idx + b1

            ' Time control.
            If (nf Mod pollinterval) = 0 Then
                If (Now.Subtract(starttime).TotalSeconds > info.timelimit) Then
                    ix1 = nf + 1
                    Exit For
                End If
            End If
        Next nf
        ' ix1 stays 0 only when the loop ran to the end.
        If (ix1 = 0) Then ix1 = ix_batch - k + 1

        ' average the power
        Dim d As Double = 1.0 / (ix1 * N)
        For i = 0 To imax
            buf6(i) = buf6(i) * d
        Next

    End Sub

    'Spectrum function. Input: byte array and double-precision array. One of them must be empty.
    'Output double array as power spectral density.
    Public Function run(ByVal data() As Byte, ByVal result() As Double) As Double()
        info(currentthread).buf1a = data
        info(currentthread).buf1b = Nothing
        info(currentthread).buf2 = buf2(currentthread)
        info(currentthread).buf3 = buf3(currentthread)
        If (k > 1) Then
            info(currentthread).taps = taps(currentthread)
        Else
            info(currentthread).taps = Nothing
        End If
        info(currentthread).buf4 = buf4(currentthread)
        info(currentthread).buf5 = buf5(currentthread)
        info(currentthread).buf6 = result
        info(currentthread).fftwplan = fftwplan(currentthread)
        ' With 1 s integration, 8 cores and 4 threads the limit is 4*0.85-0.4 = 3.0 s. With one
        ' thread it is 0.45 s.
        info(currentthread).timelimit = integrationtime * (Math.Min(corecount, threadcount) * 0.85 - 0.4)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf process, info(currentthread))
        currentthread = (currentthread + 1) Mod threadcount
        ' currentthread has already advanced, so this returns the result array queued threadcount
        ' calls ago. With threadcount 1 that is the array just passed in.
        Return (info(currentthread).buf6)
    End Function

    Public Function run(ByVal data() As Double, ByVal result() As Double) As Double()
        info(currentthread).buf1a = Nothing
        info(currentthread).buf1b = data
        ' The double path never reads buf2.
        info(currentthread).buf2 = Nothing
        info(currentthread).buf3 = buf3(currentthread)
        If (k > 1) Then
            info(currentthread).taps = taps(currentthread)
        Else
            info(currentthread).taps = Nothing
        End If
        info(currentthread).buf4 = buf4(currentthread)
        info(currentthread).buf5 = buf5(currentthread)
        info(currentthread).buf6 = result
        info(currentthread).fftwplan = fftwplan(currentthread)
        info(currentthread).timelimit = integrationtime * (Math.Min(corecount, threadcount) * 0.85 - 0.4)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf process, info(currentthread))
        currentthread = (currentthread + 1) Mod threadcount
        Return (info(currentthread).buf6)
    End Function

    Protected Overrides Sub Finalize()
        close()
        MyBase.Finalize()
        Return
    End Sub

    Public Sub close()
        Dim i As Integer
        ' Waits first so that no queued item runs on a destroyed plan or an unpinned buffer.
        waittofinish()
        For i = 0 To threadcount - 1
            fftw.destroy_plan(fftwplan(i))
            fftwhin(i).Free()
            fftwhout(i).Free()
        Next
        ' Closed once: the finalizer must not destroy the plans again.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The number of run calls between an input and its returned spectrum.
    ''' </summary>
    ReadOnly Property Latency()
        Get
            Return (threadcount)
        End Get
    End Property

    'Wait for a complete integration round
    Sub waittofinish()
        ' A fixed sleep with no signal from the workers. 4 threads at 1 s sleep 4.12 s.
        Thread.Sleep(threadcount * (integrationtime + 0.03) * 1000)
    End Sub

    Private integrationtime As Double

End Class
