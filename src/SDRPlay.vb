' Wraps the receiver API in mir_sdr_api.dll for a single device. The constructor opens the device
' once with default settings to read hwver. It then applies the bias-tee, antenna and notch
' settings that depend on that version, closes the device and reopens it at the requested sample
' rate, bandwidth and tuning. Properties pass corrections, gain map, LNA and gain reduction to the
' API, most of them branching on hwver first. run reads interleaved I/Q packets into frames, feeds
' them in turn to a pipelined SpectralProcessing, cuts the chosen bin range out of each finished
' spectrum and sends it to an RSS server, an SPS file or a SID log. No declared native call takes
' a device handle, so all of them act on state held inside the DLL rather than by the object.
Imports FFTWSharp
Imports System.Text
Imports Microsoft.VisualBasic.DateAndTime
Imports System.IO

Public Class SDRPlay
    ''' <summary>
    ''' Passed as the first argument of mir_sdr_SetDcMode; the constructor selects oneshot.
    ''' </summary>
    Public Enum DCOffsetCorrectionMode
        staticmode = 0
        periodic6ms = 1
        periodic12ms = 2
        periodic24ms = 3
        oneshot = 4
        continuous = 5
    End Enum

    ''' <summary>
    ''' disable and enable are sent to the API as their numeric values 0 and 1. reset is never
    ''' stored; it selects a separate parameter call in DCCorrection and IQCorrection.
    ''' </summary>
    Public Enum EnableDisable
        disable = 0
        enable = 1
        reset = 2
    End Enum

    Public Enum GRRelAbs
        relative
        absolute
    End Enum

    Public Enum GRUpdate
        immediate
        synchronous
    End Enum

    Public Enum GainMapSettings
        defaultset
        newset
    End Enum

    Public Delegate Sub changecontroltextdelegate(ByVal text As String)

    Public Delegate Sub elog(ByVal fileName As String, ByVal message As String, ByVal append As Boolean, ByVal encoding As Encoding)

    ''' <summary>
    ''' onsetting and offsetting fix the LNA state for one GainReduction call and are remembered.
    ''' currentsetting reuses whichever of the two was remembered last.
    ''' </summary>
    Public Enum lnaoptions
        onsetting
        offsetting
        currentsetting
    End Enum


    Public Enum DataSinkType
        None = 0
        File = 1
        RSS = 2
        SPS = 3
        FITS = 4
        SID = 5
    End Enum

    ''' <summary>
    ''' Every native call returns one of these codes. mir_sdr_Success (0) is the only one the code
    ''' treats as success.
    ''' </summary>
    Public Enum mir_sdr_ErrT
        mir_sdr_Success = 0
        mir_sdr_Fail
        mir_sdr_InvalidParam
        mir_sdr_OutOfRange
        mir_sdr_GainUpdateError
        mir_sdr_RfUpdateError
        mir_sdr_FsUpdateError
        mir_sdr_HwError
        mir_sdr_AliasingError
        mir_sdr_AlreadyInitialised
        mir_sdr_NotInitialised
        mir_sdr_NotEnabled
        mir_sdr_HwVerError
        mir_sdr_OutOfMemError
    End Enum

    Public Enum mir_sdr_BandT
        mir_sdr_BAND_AM_LO = 0
        mir_sdr_BAND_AM_MID
        mir_sdr_BAND_AM_HI
        mir_sdr_BAND_VHF
        mir_sdr_BAND_3
        mir_sdr_BAND_X
        mir_sdr_BAND_4_5
        mir_sdr_BAND_L
    End Enum

    ''' <summary>
    ''' Despite the MHz name, the values are in kHz: bandwidth() and the constructor's check both
    ''' multiply by 1000 to compare with a rate in Hz.
    ''' </summary>
    Public Enum mir_sdr_Bw_MHzT
        mir_sdr_BW_0_200 = 200
        mir_sdr_BW_0_300 = 300
        mir_sdr_BW_0_600 = 600
        mir_sdr_BW_1_536 = 1536
        mir_sdr_BW_5_000 = 5000
        mir_sdr_BW_6_000 = 6000
        mir_sdr_BW_7_000 = 7000
        mir_sdr_BW_8_000 = 8000
    End Enum

    Public Enum mir_sdr_AgcControlT
        mir_sdr_AGC_DISABLE = 0
        mir_sdr_AGC_100HZ
        mir_sdr_AGC_50HZ
        mir_sdr_AGC_5HZ
    End Enum

    Public Enum mir_sdr_LoModeT
        mir_sdr_LO_Undefined = 0
        mir_sdr_LO_Auto
        mir_sdr_LO_120MHz
        mir_sdr_LO_144MHz
        mir_sdr_LO_168MHz
    End Enum

    Public Enum mir_sdr_If_kHzT
        mir_sdr_IF_Zero = 0
        mir_sdr_IF_0_450 = 450
        mir_sdr_IF_1_620 = 1620
        mir_sdr_IF_2_048 = 2048
    End Enum

    Public Enum mir_sdr_GainMessageIdT
        ''' <summary>
        ''' &amp;H80000000 is an Integer literal in Visual Basic, so it equals Integer.MinValue, and
        ''' the next two members are MinValue + 1 and MinValue + 2.
        ''' </summary>
        mir_sdr_GAIN_MESSAGE_START_ID = &H80000000
        mir_sdr_ADC_OVERLOAD_DETECTED = 1 + mir_sdr_GAIN_MESSAGE_START_ID
        mir_sdr_ADC_OVERLOAD_CORRECTED = 2 + mir_sdr_GAIN_MESSAGE_START_ID
    End Enum

    Public Enum mir_sdr_RSPII_AntennaSelectT
        mir_sdr_RSPII_ANTENNA_A = 5
        mir_sdr_RSPII_ANTENNA_B = 6
        mir_sdr_RSPII_HiZ = 7
    End Enum

    ''' <summary>
    ''' The values are single bits, so several reasons can be combined with Or into one value.
    ''' </summary>
    Public Enum mir_sdr_ReasonForReinitT
        mir_sdr_CHANGE_NONE = 0
        mir_sdr_CHANGE_GR = 1
        mir_sdr_CHANGE_FS_FREQ = 2
        mir_sdr_CHANGE_RF_FREQ = 4
        mir_sdr_CHANGE_BW_TYPE = 8
        mir_sdr_CHANGE_IF_TYPE = 16
        mir_sdr_CHANGE_LO_MODE = 32
        mir_sdr_CHANGE_AM_PORT = 64
    End Enum

    ' V2.13 New GR mode, used in call to mir_sdr_SetGr()
    Public Enum mir_sdr_SetGrModeT
        mir_sdr_USE_SET_GR = 0
        mir_sdr_USE_SET_GR_ALT_MODE = 1
        mir_sdr_USE_RSP_SET_GR = 2
    End Enum

    Public Enum mir_sdr_RSPII_BandT
        mir_sdr_RSPII_BAND_UNKNOWN = 0
        mir_sdr_RSPII_BAND_AM_LO
        mir_sdr_RSPII_BAND_AM_MID
        mir_sdr_RSPII_BAND_AM_HI
        mir_sdr_RSPII_BAND_VHF
        mir_sdr_RSPII_BAND_3
        mir_sdr_RSPII_BAND_X_LO
        mir_sdr_RSPII_BAND_X_MID
        mir_sdr_RSPII_BAND_X_HI
        mir_sdr_RSPII_BAND_4_5
        mir_sdr_RSPII_BAND_L
    End Enum

    Public Enum mir_sdr_TransferModeT
        mir_sdr_ISOCH = 0
        mir_sdr_BULK
    End Enum

    Public Enum mir_sdr_MinGainReductionT
        mir_sdr_EXTENDED_MIN_GR = 0
        mir_sdr_NORMAL_MIN_GR = 20
    End Enum

    ' Device Meta data type
    Public Structure mir_sdr_DeviceT
        Dim SerNo() As Char '[MIR_SDR_SER_NO_LEN];
        Dim DevNm() As Char '[MIR_SDR_DEV_NM_LEN];
        Dim hwVer As Byte
        Dim devAvail As Byte
    End Structure

    ' V2.13 Gain value structure
    Public Structure mir_sdr_GainValuesT
        Dim curr As Single
        Dim max As Single
        Dim min As Single
    End Structure

    Public Enum mir_sdr_JavaReqT
        mir_sdr_GetFd = 0
        mir_sdr_FreeFd
        mir_sdr_DevNotFound
        mir_sdr_DevRemoved
    End Enum

    ''' <summary>
    ''' run takes this ByRef and tests do_exit on every pass of its loop, so setting do_exit on the
    ''' caller's variable stops streaming. backgroundsubtraction and pfb are read only once, when
    ''' run starts.
    ''' </summary>
    Public Structure rspConfig
        Dim biasT As Boolean
        Dim rsp2notchEnable As Boolean
        Dim rsp1adabnotchEnable As Boolean
        Dim rsp1abroadcastnotchEnable As Boolean
        Dim antennaSelect As mir_sdr_RSPII_AntennaSelectT
        Dim do_exit As Boolean
        Dim backgroundsubtraction As Boolean
        Dim pfb As Boolean
    End Structure

    ''' <summary>
    ''' Centre tuning in Hz; it is divided by MHz before it reaches mir_sdr_Init.
    ''' </summary>
    Public frequency As Double
    Public rfBW As mir_sdr_Bw_MHzT
    ''' <summary>
    ''' Sample rate in Hz; the constructor checks it against limits that depend on hwver.
    ''' </summary>
    Public SampleRate As Double
    Public ifBW As mir_sdr_If_kHzT = mir_sdr_If_kHzT.mir_sdr_IF_Zero
    Public N As Integer
    Private N2 As Integer
    ''' <summary>
    ''' Holds the result of the most recent native call made through a property or the constructor.
    ''' </summary>
    Public r As mir_sdr_ErrT
    ''' <summary>
    ''' Inclusive range of spectrum bins, counted from the lowest frequency, that run sends to the
    ''' sink. For example, 100 to 199 sends 100 values per receiver.
    ''' </summary>
    Public recordindexstart As Integer
    Public recordindexend As Integer
    ''' <summary>
    ''' Frame count passed to SpectralProcessing only when devconfig.pfb is set; otherwise run uses
    ''' 1.
    ''' </summary>
    Public k As Integer = 1
    ''' <summary>
    ''' Filled by mir_sdr_Init through its ByRef argument, and used to size the packet buffers in
    ''' run.
    ''' </summary>
    Public samplesperpacket As Integer
    Public datasink As DataSinkType
    ''' <summary>
    ''' Offset and RSSScale are passed unchanged with each spectrum to the RSS and SPS sinks.
    ''' </summary>
    Public Offset As Double = 0.1
    Public RSSScale As Double = 1
    Public TrigThreshold As Single = 0
    Public backgroundaveragecount As Integer = 10
    ''' <summary>
    ''' Length of a run in milliseconds. It also sets the SPS writer's capacity and the percentage
    ''' shown in the status callback.
    ''' </summary>
    Public StreamingDuration As Long = 40000
    Public LogScale As Boolean = False
    Private Const c As RSS.ColorRes = RSS.ColorRes.twelvebit
    ''' <summary>
    ''' Shared scale factors: percent turns a fraction of StreamingDuration into a percentage, and
    ''' MHz turns Hz into the MHz units the API expects.
    ''' </summary>
    Private Shared percent As Double = 100
    Private Shared MHz As Double = 1000000
    Private spec As SpectralProcessing
    Private windowflag As Boolean
    Public statuscallback As changecontroltextdelegate

    Public hwver As Byte

    Private SwitchedAntennas As Boolean
    ''' <summary>
    ''' Number of samples read and thrown away after each antenna switch in run. They are rounded up
    ''' to whole packets.
    ''' </summary>
    Public switchedpausesamples As Integer = 150000
    Public retries As Integer = 1
    ''' <summary>
    ''' hwver is compared with this value to select the RSP1A branches of the properties and the
    ''' sample-rate limits.
    ''' </summary>
    Private Const rsp1aver As Byte = &HFF
    Public dcc As EnableDisable = EnableDisable.disable
    Public iqc As EnableDisable = EnableDisable.disable
    Private gm As GainMapSettings = GainMapSettings.defaultset
    Private lnavar As EnableDisable
    ''' <summary>
    ''' Last gain reduction the API accepted. The constructor passes it (initially 40) to
    ''' mir_sdr_Init through the GainReduction getter.
    ''' </summary>
    Private gr As Integer = 40
    Private lnasetting As lnaoptions = lnaoptions.offsetting
    Private dabvar As Boolean
    Private bcastvar As Boolean

    Declare Auto Function mir_sdr_SetGrAltMode Lib "mir_sdr_api.dll" (ByRef gRidx As Integer, ByVal LNAstate As Integer, ByRef gRdBsystem As Integer, ByVal grDbsystem As Integer, ByVal syncUpdate As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_ApiVersion Lib "mir_sdr_api.dll" (ByRef version As Single) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_DebugEnable Lib "mir_sdr_api.dll" (ByVal enable As UInteger) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_GetHwVersion Lib "mir_sdr_api.dll" (ByRef ver As Byte) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_AmPortSelect Lib "mir_sdr_api.dll" (ByVal port As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_RSPII_BiasTControl Lib "mir_sdr_api.dll" (ByVal enable As UInteger) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_rsp1a_DabNotch Lib "mir_sdr_api.dll" (ByVal enable As UInteger) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_RSPII_RfNotchEnable Lib "mir_sdr_api.dll" (ByVal en As UInteger) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_rsp1a_BroadcastNotch Lib "mir_sdr_api.dll" (ByVal enable As UInteger) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_rsp1a_BiasT Lib "mir_sdr_api.dll" (ByVal enable As UInteger) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_RSPII_AntennaControl Lib "mir_sdr_api.dll" (ByVal selectx As mir_sdr_RSPII_AntennaSelectT) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_SetParam Lib "mir_sdr_api.dll" (ByVal ParameterId As Integer, ByVal value As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_Init Lib "mir_sdr_api.dll" (ByVal gRdB As Integer, ByVal fsMHz As Double, ByVal rfMHz As Double, ByVal bwType As mir_sdr_Bw_MHzT, ByVal ifType As mir_sdr_If_kHzT, ByRef samplesPerPacket As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_SetDcMode Lib "mir_sdr_api.dll" (ByVal dcCal As DCOffsetCorrectionMode, ByVal speedup As EnableDisable) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_SetDcTrackTime Lib "mir_sdr_api.dll" (ByVal trackTime As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_ReadPacket Lib "mir_sdr_api.dll" (ByVal xi() As Short, ByVal xq() As Short, ByRef firstSampleNum As UInteger, ByRef grChanged As Integer, ByRef rfChanged As Integer, ByRef fsChanged As Integer) As mir_sdr_ErrT
    Declare Auto Function mir_sdr_Uninit Lib "mir_sdr_api.dll" () As mir_sdr_ErrT
    Declare Auto Function mir_sdr_SetGr Lib "mir_sdr_api.dll" (ByVal gRdb As Integer, ByVal abs As GRRelAbs, ByVal syncUpdate As GRUpdate) As mir_sdr_ErrT

    ''' <summary>
    ''' Converts a bandwidth member from kHz to Hz; for example, mir_sdr_BW_1_536 gives 1536 × 1000
    ''' = 1,536,000.
    ''' </summary>
    Public Shared Function bandwidth(ByVal x As mir_sdr_Bw_MHzT) As Double
        Return x * 1000
    End Function

    ''' <summary>
    ''' Stores the flag and, once run has created spec, forwards it there at once. run also copies
    ''' it into each new spec.
    ''' </summary>
    Public Property winflag() As Boolean
        Get
            Return windowflag
        End Get
        Set(ByVal Value As Boolean)
            windowflag = Value
            If spec IsNot Nothing Then
                spec.WindowFlag = windowflag
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only mir_sdr_InvalidParam raises an error here; any other failure returns whatever version
    ''' holds after the call.
    ''' </summary>
    Public Shared Function mirVersion() As Single
        Dim err As mir_sdr_ErrT
        Dim version As Single
        err = mir_sdr_ApiVersion(version)
        If err = mir_sdr_ErrT.mir_sdr_InvalidParam Then Throw New System.ArgumentException("SDRPlay.mirVersion - error reading API version.")
        Return version
    End Function

    Public WriteOnly Property notchfilter() As Boolean
        Set(ByVal Value As Boolean)
            ' Acts only when hwver is 2; any other device gets a debug message, and nothing is
            ' stored.
            If hwver = 2 Then
                Dim x As mir_sdr_ErrT
                If Value = True Then
                    x = mir_sdr_RSPII_RfNotchEnable(1)
                Else
                    x = mir_sdr_RSPII_RfNotchEnable(0)
                End If
            Else
                Debug.Print("SDRPlay.notchfilter.Set - invalid device")
            End If
        End Set
    End Property

    Public Property dabNotchFilter() As Boolean
        Get
            Return dabvar
        End Get
        Set(ByVal Value As Boolean)
            ' On RSP1A the value is stored and sent. On any other device the stored value keeps
            ' its previous state, so the getter may not match what was last assigned.
            If hwver = rsp1aver Then
                dabvar = Value

                If dabvar Then
                    mir_sdr_rsp1a_DabNotch(1)
                Else
                    mir_sdr_rsp1a_DabNotch(0)
                End If

            Else
                Debug.Print("SDRPlay.dabNotchFilter.Set - wrong h/w version")
            End If
        End Set
    End Property
    Public Property bcastNotchFilter() As Boolean
        Get
            Return bcastvar
        End Get
        Set(ByVal Value As Boolean)
            If hwver = rsp1aver Then
                bcastvar = Value
                If bcastvar Then
                    mir_sdr_rsp1a_BroadcastNotch(1)
                Else
                    mir_sdr_rsp1a_BroadcastNotch(0)
                End If
            Else
                Debug.Print("SDRPlay.bcastNotchFilter.Set - wrong h/w version")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Opens the device twice. The first time only reads hwver, which every hardware-specific
    ''' setting below depends on. The second time uses the real rate and bandwidth, after they have
    ''' been checked against limits for that hwver.
    ''' </summary>
    Public Sub New(ByVal frequencyin As Double, ByVal bw As mir_sdr_Bw_MHzT, ByVal samplerateval As Double, ByVal framesize As Integer, ByRef devconfig As rspConfig, Optional ByVal sa As Boolean = False, Optional ByVal scb As changecontroltextdelegate = Nothing)
        SwitchedAntennas = sa


        Dim err As mir_sdr_ErrT
        Dim version As Single
        err = mir_sdr_ApiVersion(version)
        Debug.Print("API version " & version.ToString)
        frequency = frequencyin
        rfBW = bw
        SampleRate = samplerateval
        statuscallback = scb
        ' Uninitialises first, so that a device left open by an earlier instance or run does not
        ' make the next Init fail.
        r = mir_sdr_Uninit()
        If r <> SDRPlay.mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("SDRPlay.constructor - mir_sdr_UInit error %s", r.ToString))
        N = framesize
        N2 = N << 1
        SampleRate = samplerateval

        ' load defaults, just to get hwver, then clear AM antenna and LNA state

        r = mir_sdr_Init(GainReduction(lnaoptions.currentsetting), 5000000.0 / MHz, frequency / MHz, mir_sdr_Bw_MHzT.mir_sdr_BW_1_536, ifBW, samplesperpacket)
        If r <> mir_sdr_ErrT.mir_sdr_Success Then
            Debug.Print("mir_sdr_Init failed: " & r.ToString)
            Throw New System.ArgumentException(sprintf("SDRPlay.constructor - Failed to open SDRplay RSP device, %s.", r.ToString))
        End If
        Try
            ' If the DLL has no GetHwVersion export, the catch below treats the device as hwver 1.
            If mir_sdr_GetHwVersion(hwver) <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("SDRPlay.constructor - error reading hardware version."))
            Debug.Print("hwver - " & mir_sdr_GetHwVersion(hwver).ToString & ": " & hwver.ToString)
        Catch ex As EntryPointNotFoundException
            hwver = 1
        End Try

        ' Bias-tee, antenna and notch settings all branch on hwver, so they must run after it is
        ' read and before the device is uninitialised below.
        BiasT = devconfig.biasT
        Antenna = devconfig.antennaSelect

        ' V2.06 Notch filters are disabled by default
        notchfilter = devconfig.rsp2notchEnable
        dabNotchFilter = devconfig.rsp1adabnotchEnable
        bcastNotchFilter = devconfig.rsp1abroadcastnotchEnable
        r = mir_sdr_Uninit()
        If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("SDRPlay.constructor - mir_sdr_UInit error %s", r.ToString))
        ' GainMap must be set before LNA, because the LNA setter throws on a hwver 2 device unless
        ' the gain map is newset.
        GainMap = GainMapSettings.newset ' this maps 0dB to 40dB and not G4
        LNA = EnableDisable.disable ' this disables grading the LNA and uses only the magnitude setting
        r = mir_sdr_DebugEnable(1)
        If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("SDRPlay.constructor - mir_sdr_DebugEnable error %s", r.ToString))

        Debug.Print("antenna " & err.ToString & r.ToString)
        Dim minSampleRate As Double
        Dim maxSampleRate As Double
        ' Any hwver other than 1, 2 or rsp1aver leaves both limits at 0, so the check below
        ' rejects every positive rate. For hwver 1, for example, 0.5 MHz is rejected and 6 MHz
        ' passes.
        Select Case hwver
            Case Is = 1
                minSampleRate = 1 * MHz
                maxSampleRate = 12 * MHz
            Case Is = 2
                minSampleRate = 2 * MHz
                maxSampleRate = 10 * MHz
            Case rsp1aver
                minSampleRate = 2 * MHz
                maxSampleRate = 10 * MHz
        End Select

        If samplerateval < minSampleRate OrElse samplerateval > maxSampleRate Then Throw New System.ArgumentException(sprintf("SDRPlay.constructor - sample rate is out of range: %4.1f MHz (%4.1f MHz < fs < %4.1f MHz)", samplerateval / MHz, minSampleRate / MHz, maxSampleRate / MHz))
        ' For example, bw = mir_sdr_BW_8_000 gives 8,000,000 Hz, which is more than a 6 MHz sample
        ' rate and throws.
        If CInt(bw) * 1000 > SampleRate Then Throw New System.ArgumentException("SDRPlay.constructor - bandwidth > sample rate")
        ' Frequencies go to the API in MHz; for example, SampleRate 2,000,000 becomes 2.
        r = mir_sdr_Init(GainReduction(lnaoptions.currentsetting), SampleRate / MHz, frequency / MHz, bw, ifBW, samplesperpacket)
        If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("SDRPlay.run - Failed to open SDRplay RSP device."))
        mir_sdr_SetDcMode(DCOffsetCorrectionMode.oneshot, EnableDisable.disable) ' only do the one-time DC offset correction if disabled
        mir_sdr_SetDcTrackTime(63)
    End Sub

    ''' <summary>
    ''' Runs on the finalizer thread whenever the collector reclaims the object, so the device is
    ''' closed then, not at a point the caller controls.
    ''' </summary>
    Protected Overrides Sub Finalize()
        mir_sdr_Uninit()
        MyBase.Finalize()
    End Sub

    Public Property DCCorrection() As EnableDisable
        Get
            Return dcc
        End Get
        Set(ByVal mode As EnableDisable)
            ' disable and enable are stored in dcc and sent as the value. reset sends a different
            ' parameter with 0 and leaves dcc unchanged. The same pattern holds in IQCorrection.
            Select Case mode
                Case EnableDisable.disable, EnableDisable.enable
                    dcc = mode
                    r = mir_sdr_SetParam(102, mode)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "DCCorrection", r.ToString))
                Case EnableDisable.reset
                    r = mir_sdr_SetParam(104, 0)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "DCCorrection", r.ToString))
            End Select
        End Set
    End Property

    Public Property IQCorrection() As EnableDisable
        Get
            Return iqc
        End Get
        Set(ByVal Value As EnableDisable)
            Select Case Value
                Case EnableDisable.disable, EnableDisable.enable
                    iqc = Value
                    r = mir_sdr_SetParam(105, Value)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "IQCorrection", r.ToString))
                Case EnableDisable.reset
                    r = mir_sdr_SetParam(106, 0)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "IQCorrection", r.ToString))
            End Select
        End Set
    End Property

    Public Property GainMap() As GainMapSettings
        Get
            Return gm
        End Get
        Set(ByVal gm As GainMapSettings)
            ' The parameter shadows the field, so Me.gm is needed to reach the field. The field is
            ' set before the API call, so it holds the new value even if the call fails and
            ' throws.
            Me.gm = gm
            r = mir_sdr_SetParam(201, gm)
            If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "GainMap", r.ToString))
        End Set
    End Property

    Public WriteOnly Property BiasT() As Boolean
        Set(ByVal Value As Boolean)
            ' Only hwver 2 and RSP1A devices have a bias-tee call; on any other device the setting
            ' is ignored.
            Select Case hwver
                Case 2
                    If Value Then
                        mir_sdr_RSPII_BiasTControl(1)
                    Else
                        mir_sdr_RSPII_BiasTControl(0)
                    End If
                Case rsp1aver
                    If Value Then
                        mir_sdr_rsp1a_BiasT(1)
                    Else
                        mir_sdr_rsp1a_BiasT(0)
                    End If
            End Select
        End Set
    End Property

    Public WriteOnly Property Antenna() As mir_sdr_RSPII_AntennaSelectT
        Set(ByVal value As mir_sdr_RSPII_AntennaSelectT)
            ' hwver 2 switches between antennas A and B and ignores HiZ. RSP1A does nothing. Every
            ' other version selects AM port 1 for HiZ, and otherwise selects port 0 and passes the
            ' antenna to the control call.
            Select Case hwver
                Case 2
                    If value <> mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_HiZ Then mir_sdr_RSPII_AntennaControl(value)
                Case rsp1aver
                Case Else
                    If value = mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_HiZ Then
                        Debug.Print(mir_sdr_AmPortSelect(1).ToString)
                    Else
                        Debug.Print(mir_sdr_AmPortSelect(0).ToString)
                        Debug.Print(mir_sdr_RSPII_AntennaControl(value).ToString)
                    End If
            End Select

        End Set
    End Property

    Public Property LNA() As EnableDisable
        Get
            ' return the current setting
            Return lnavar
        End Get
        Set(ByVal value As EnableDisable)
            ' Only hwver 2 applies the setting; on other devices the assignment is dropped and
            ' lnavar keeps its old value.
            If hwver = 2 Then
                If gm = GainMapSettings.newset Then
                    lnavar = value
                    r = mir_sdr_SetParam(202, value)
                    If r <> mir_sdr_ErrT.mir_sdr_Success Then Throw New System.ArgumentException(sprintf("%s.%s - error %s", Me.GetType.Name, "LNA", r.ToString))
                Else
                    Throw New System.ArgumentException(sprintf("%s.%s - GainMap must be set to 'new'.", Me.GetType.Name, "LNA"))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter ignores lna and always returns gr. The setter uses lna to choose the LNA state
    ''' sent with the new value.
    ''' </summary>
    Public Property GainReduction(Optional ByVal lna As lnaoptions = lnaoptions.currentsetting) As Integer
        Get
            Return gr
        End Get
        Set(ByVal value As Integer) '  use LNA setting to interpret this value
            Dim lnastate As Integer
            Dim grdbsystem As Integer
            Select Case lna
                Case lnaoptions.onsetting : lnastate = 1
                Case lnaoptions.offsetting : lnastate = 0
                Case lnaoptions.currentsetting
                    Select Case lnasetting
                        Case lnaoptions.onsetting : lnastate = 1
                        Case lnaoptions.offsetting : lnastate = 0
                    End Select
            End Select
            ' lnastate carries the LNA state (1 on, 0 off) to the API, and grdbsystem receives the
            ' system gain reduction the API reports back, which is printed only on success. If the
            ' setting is neither on nor off, lnastate stays 0.
            Dim err As mir_sdr_ErrT = mir_sdr_SetGrAltMode(value, lnastate, grdbsystem, 1, 0)
            ' On failure the error is only printed; gr and lnasetting keep their previous values
            ' and no exception is thrown.
            If err <> mir_sdr_ErrT.mir_sdr_Success Then
                Debug.Print("SDRPlay.GainReduction - " & err.ToString)
                Select Case err
                    Case mir_sdr_ErrT.mir_sdr_NotInitialised
                    Case mir_sdr_ErrT.mir_sdr_GainUpdateError
                    Case mir_sdr_ErrT.mir_sdr_InvalidParam
                    Case mir_sdr_ErrT.mir_sdr_OutOfRange
                    Case mir_sdr_ErrT.mir_sdr_RfUpdateError
                    Case mir_sdr_ErrT.mir_sdr_FsUpdateError
                    Case mir_sdr_ErrT.mir_sdr_HwError
                    Case mir_sdr_ErrT.mir_sdr_AliasingError
                    Case mir_sdr_ErrT.mir_sdr_AlreadyInitialised
                End Select
            Else
                Debug.Print("SDRPlay.GainReduction - before " & gr.ToString & " set " & value.ToString & " actual" & grdbsystem.ToString)
                gr = value
                ' Only an explicit on or off setting is remembered, so a later call with
                ' currentsetting reuses the last explicit choice.
                Select Case lna
                    Case lnaoptions.onsetting, lnaoptions.offsetting
                        lnasetting = lna
                End Select
            End If
        End Set
    End Property

    ''' <summary>
    ''' Streams spectra from the device to the sink that datasink names, for StreamingDuration ms or
    ''' until devconfig.do_exit is set. A spectrum is sent spec.Latency (threads) calls after its
    ''' frames went in, so the first threads calls give nothing to send.
    ''' </summary>
    Public Sub run(ByRef devconfig As rspConfig, ByVal obs As ObservatoryData, ByVal inttime As Double, ByVal threads As Integer, ByVal port As Integer, ByVal path As String, ByVal tapspath As String)
        ' Without the pfb option one frame per spectrum is passed to SpectralProcessing; with it,
        ' k frames are passed.
        Dim kf As Integer = 1
        If devconfig.pfb Then kf = k
        spec = New SpectralProcessing(N, threads, inttime, kf, 4, tapspath)
        spec.WindowFlag = windowflag

        ' One integration time of frames, at least the k frames the filter needs. Each slot of the
        ' pipeline has its own byte buffer and result array, which the worker uses after run returns.
        Dim frames As Integer = Math.Max(CInt(inttime * SampleRate / N), kf)
        Dim frame(frames * N2 - 1) As Short
        Dim bytebuf(threads - 1)() As Byte
        Dim results(threads - 1)() As Double
        Dim i, j, slot, calls As Integer
        For i = 0 To threads - 1
            ReDim bytebuf(i)(2 * frame.Length - 1), results(i)(N - 1)
        Next
        Dim xi(samplesperpacket - 1), xq(samplesperpacket - 1) As Short
        Dim firstsample As UInteger
        Dim grchanged, rfchanged, fschanged As Integer

        ' Switched antennas send A's channels, then B's, as two receivers.
        Dim receivers As Integer = 1
        Dim rt As RSS.ReceiverType = RSS.ReceiverType.SingleReceiver
        If SwitchedAntennas Then
            receivers = 2
            rt = RSS.ReceiverType.DualReceiver
        End If
        ' df is the bin width. For example, frequency 20 MHz, SampleRate 2 MHz, N 1024 and
        ' recordindexstart 0 give df = 1953.125 Hz and f1 = 19 MHz.
        Dim count As Integer = recordindexend - recordindexstart + 1
        Dim df As Double = SampleRate / N
        Dim f1 As Double = frequency - SampleRate / 2 + recordindexstart * df
        Dim f2 As Double = frequency - SampleRate / 2 + recordindexend * df
        ' With switched antennas, values holds receiver A's count values followed by receiver B's.
        ' background is laid out the same way.
        Dim values(count * receivers - 1) As Double
        Dim background(count * receivers - 1) As Double
        Dim backgroundspectra As Integer = 0
        Dim sidvalues(count - 1) As Double

        Dim server As RSS.RSSServer = Nothing
        Dim writer As RSS.SPSWriter = Nothing
        Dim sidlog As SID = Nothing
        Select Case datasink
            Case DataSinkType.RSS
                server = New RSS.RSSServer(port, count, df, 0.5 * (f1 + f2), 0, rt, c)
                server.WaitForConnection(devconfig.do_exit)
            Case DataSinkType.SPS
                ' Capacity in spectra is the duration divided by the integration time; for
                ' example, 40,000 ms / 1000 / 0.1 s = 400.
                writer = New RSS.SPSWriter(CInt(StreamingDuration / 1000 / inttime), count, False, c, receivers)
                writer.dateobs = DateTime.UtcNow
                writer.freqcent = 0.5 * (f1 + f2)
                writer.freqspan = f2 - f1
            Case DataSinkType.SID
                sidlog = New SID(f1, f2, count, path, inttime, obs)
        End Select

        ' Starting on A matches the switching below: even calls read antenna A and odd calls read
        ' antenna B.
        If SwitchedAntennas Then Antenna = mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_A
        Dim starttime As Date = Now
        Dim elapsed As Double = 0
        Dim spectrum() As Double
        Dim x As Double
        ' Each pass fills one frame, collects the spectrum spec returned on the previous pass,
        ' hands the new frame to spec, and then switches antennas if needed.
        Do While elapsed < StreamingDuration AndAlso Not devconfig.do_exit
            ' Interleaved I and Q; the samples of the last packet past the buffer's end are dropped.
            j = 0
            While j < frame.Length
                mir_sdr_ReadPacket(xi, xq, firstsample, grchanged, rfchanged, fschanged)
                ' For example, with 10 shorts still free and 252 samples in the packet, the loop
                ' copies 5 I/Q pairs and drops the other 247.
                For i = 0 To Math.Min(samplesperpacket, (frame.Length - j) \ 2) - 1
                    frame(j) = xi(i)
                    frame(j + 1) = xq(i)
                    j += 2
                Next
            End While
            ' The spectrum spec.run returned last call is spec.Latency calls old and its worker's
            ' time is up; j is the call whose frames it holds.
            j = calls - spec.Latency
            If j >= 0 Then
                ' FFTW gives DC first: bin (i + N/2) Mod N is at frequency - SampleRate/2 + i * df.
                For i = 0 To count - 1
                    ' For example, with N = 1024 and recordindexstart 0, the first value comes
                    ' from spectrum(512), the lowest frequency.
                    x = spectrum((recordindexstart + i + N \ 2) Mod N)
                    If LogScale Then x = RSS.RSSBase.dB(x)
                    ' For switched antennas, j's parity selects A or B, because the antenna
                    ' follows the call count's parity.
                    values((j Mod receivers) * count + i) = x
                Next
            End If

            ' A spectrum is processed only once every receiver's slice is filled, that is, after
            ' B's call when switching and after every call otherwise.
            If j >= 0 AndAlso j Mod receivers = receivers - 1 Then
                If devconfig.backgroundsubtraction AndAlso backgroundspectra < backgroundaveragecount Then
                    ' The first backgroundaveragecount spectra make the background and are not sent.
                    For i = 0 To values.Length - 1
                        ' Each of the first backgroundaveragecount sets adds one share of the
                        ' mean; for example, with 10 sets, each adds values / 10.
                        background(i) += values(i) / backgroundaveragecount
                    Next
                    backgroundspectra += 1
                Else
                    If devconfig.backgroundsubtraction Then
                        For i = 0 To values.Length - 1
                            values(i) -= background(i)
                        Next
                    End If
                    Select Case datasink
                        Case DataSinkType.RSS
                            server.spectrum(Offset, RSSScale) = values
                        Case DataSinkType.SPS
                            If Not writer.isfull Then writer.spectrum(Offset, RSSScale) = values
                        Case DataSinkType.SID
                            ' SID takes receiver A in dB.
                            For i = 0 To count - 1
                                sidvalues(i) = values(i)
                                If Not LogScale Then sidvalues(i) = RSS.RSSBase.dB(values(i))
                            Next
                            sidlog.spectrum = sidvalues
                    End Select
                End If
            End If

            ' Slots are reused in turn. A slot is written again only threads calls after its last
            ' use, so its buffers must not still be in use by spec by then.
            slot = calls Mod threads
            ' BlockCopy counts bytes; two bytes per short is why bytebuf was sized at twice
            ' frame.Length.
            Buffer.BlockCopy(frame, 0, bytebuf(slot), 0, bytebuf(slot).Length)
            spectrum = spec.run(bytebuf(slot), results(slot))
            calls += 1

            If SwitchedAntennas Then
                ' calls has already been incremented, so this selects the antenna for the next
                ' frame: even calls use A and odd calls use B.
                If calls Mod 2 = 0 Then
                    Antenna = mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_A
                Else
                    Antenna = mir_sdr_RSPII_AntennaSelectT.mir_sdr_RSPII_ANTENNA_B
                End If
                ' Discards packets while the antenna settles; for example, 150,000 samples at
                ' 1,000 samples per packet means 150 packets.
                For i = 1 To CInt(Math.Ceiling(switchedpausesamples / samplesperpacket))
                    mir_sdr_ReadPacket(xi, xq, firstsample, grchanged, rfchanged, fschanged)
                Next
            End If

            elapsed = Now.Subtract(starttime).TotalMilliseconds
            ' The fraction is capped at 1, so the status reads at most 100; for example, 10,000 ms
            ' of 40,000 ms shows 25.
            If statuscallback IsNot Nothing Then statuscallback(sprintf("SDRPlay.run - %d\p done", CInt(percent * Math.Min(elapsed / StreamingDuration, 1))))
        Loop

        ' Spectra still in the pipeline when the loop ends are not sent to any sink.
        spec.close()
        Select Case datasink
            Case DataSinkType.RSS
                server.stopall()
            Case DataSinkType.SPS
                writer.dateend = DateTime.UtcNow
                ' The SPS file is written only here, after streaming ends, and is named from path
                ' and the start time recorded when the writer was created.
                writer.export(obs.data, RSS.RSSBase.datafilename(path, writer.dateobs))
        End Select
    End Sub
End Class
