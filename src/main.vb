''' <summary>
''' The program's start. "SDRPlay2RSS [settings.xml]" streams spectra from the receiver to the sink
''' the settings name (SDRPlay2RSS.xml in the program's folder by default). "merge OUTPUT INPUT..."
''' merges SPS files; with no inputs SPSMerge asks for them with its own dialog.
''' </summary>
Module main
    Sub Main(ByVal args() As String)
        ' A lone "merge" does not match this test and falls through to be read as a settings file
        ' name.
        If args.Length > 1 AndAlso args(0) = "merge" Then
            ' The upper bound args.Length - 3 gives args.Length - 2 elements, everything after
            ' "merge" and the output; with "merge OUTPUT" alone the array is empty.
            Dim inputs(args.Length - 3) As String
            Array.Copy(args, 2, inputs, 0, inputs.Length)
            ' The instance is only used for this one export, and Main returns without touching the
            ' device.
            Call New RSS.SPSMerge(inputs).export(Nothing, args(1))
            Return
        End If

        Dim settingsfile As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "SDRPlay2RSS.xml")
        ' Any other single argument, or the first of several, is taken as the settings path.
        If args.Length > 0 Then settingsfile = args(0)
        Dim s As String = My.Computer.FileSystem.ReadAllText(settingsfile)
        Dim obs As New ObservatoryData(s)

        Dim devconfig As New SDRPlay.rspConfig
        With devconfig
            ' CBool throws InvalidCastException on empty or non-boolean text, so each of these
            ' tags must be present and hold True, False or a number.
            .biasT = CBool(XMLTag(s, "biast", False))
            .rsp2notchEnable = CBool(XMLTag(s, "rsp2notch", False))
            .rsp1adabnotchEnable = CBool(XMLTag(s, "dabnotch", False))
            .rsp1abroadcastnotchEnable = CBool(XMLTag(s, "broadcastnotch", False))
            ' Enum.Parse needs a member name or number; an empty tag throws ArgumentException.
            .antennaSelect = [Enum].Parse(GetType(SDRPlay.mir_sdr_RSPII_AntennaSelectT), XMLTag(s, "antenna", False))
            .backgroundsubtraction = CBool(XMLTag(s, "backgroundsubtraction", False))
            .pfb = CBool(XMLTag(s, "pfb", False))
        End With

        Dim sdr As New SDRPlay(Val(XMLTag(s, "frequency", False)), [Enum].Parse(GetType(SDRPlay.mir_sdr_Bw_MHzT), XMLTag(s, "bandwidth", False)),
                               Val(XMLTag(s, "samplerate", False)), Val(XMLTag(s, "framesize", False)), devconfig,
                               CBool(XMLTag(s, "switched", False)), AddressOf Console.WriteLine)
        ' "0 63" gives start 0 and end 63, a single number makes start and end equal, and the
        ' middle entries are ignored.
        Dim channels() As String = XMLTag(s, "channels", False).Split(" "c)
        With sdr
            .GainReduction = Val(XMLTag(s, "gainreduction", False))
            .datasink = [Enum].Parse(GetType(SDRPlay.DataSinkType), XMLTag(s, "datasink", False))
            .StreamingDuration = Val(XMLTag(s, "duration", False))
            .recordindexstart = Val(channels(0))
            .recordindexend = Val(channels(channels.Length - 1))
            .LogScale = CBool(XMLTag(s, "logscale", False))
            .Offset = Val(XMLTag(s, "offset", False))
            .RSSScale = Val(XMLTag(s, "scale", False))
            .winflag = CBool(XMLTag(s, "window", False))
            .k = Val(XMLTag(s, "k", False))
            .backgroundaveragecount = Val(XMLTag(s, "backgroundcount", False))
            .switchedpausesamples = Val(XMLTag(s, "pausesamples", False))
        End With

        ' The filter taps are looked for beside the settings file unless filterpath is absolute.
        Dim tapspath As String = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(settingsfile)), XMLTag(s, "filterpath", False))
        ' Every property above is set before this last call, and Main returns only when run does.
        sdr.run(devconfig, obs, Val(XMLTag(s, "integrationtime", False)), Val(XMLTag(s, "threads", False)), Val(XMLTag(s, "port", False)), XMLTag(s, "path", False), tapspath)
    End Sub
End Module
