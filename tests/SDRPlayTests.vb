' The device stand-in keeps one device's state, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SDRPlayTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("MIR_SDR_HWVER", Nothing)
    End Sub

    <Fact>
    Public Sub ConstructorChecksRangesAndOpensAnRSP2()
        Dim cfg As New SDRPlay.rspConfig
        ' RSP1: 1 to 12 MHz.
        Assert.Throws(Of ArgumentException)(Function() New SDRPlay(100000000.0, SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_1_536, 13000000.0, 256, cfg))
        Assert.Throws(Of ArgumentException)(Function() New SDRPlay(100000000.0, SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_5_000, 4000000.0, 256, cfg))

        ' RSP2: 2 to 10 MHz; its LNA is set once GainMap is newset.
        Environment.SetEnvironmentVariable("MIR_SDR_HWVER", "2")
        Assert.Throws(Of ArgumentException)(Function() New SDRPlay(100000000.0, SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_1_536, 1500000.0, 256, cfg))
        Dim sdr As New SDRPlay(100000000.0, SDRPlay.mir_sdr_Bw_MHzT.mir_sdr_BW_1_536, 2000000.0, 256, cfg)
        Assert.Equal(2, sdr.hwver)
        Assert.Equal(SDRPlay.GainMapSettings.newset, sdr.GainMap)
        sdr.LNA = SDRPlay.EnableDisable.enable
        Assert.Equal(SDRPlay.EnableDisable.enable, sdr.LNA)
        sdr.GainMap = SDRPlay.GainMapSettings.defaultset
        Assert.Throws(Of ArgumentException)(Sub() sdr.LNA = SDRPlay.EnableDisable.disable)
    End Sub
End Class
