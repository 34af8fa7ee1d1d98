''' <summary>
''' Drives the measurement engine through a server built with False and checks the events, states
''' and results each acquisition produces. Results can arrive after Trigger returns, so each test
''' blocks on a ManualResetEvent set from a SweepProgress handler, with TIMEOUT_MS bounding every
''' wait. Single acquisitions are checked for honouring the settings and copying them to the
''' normalization. Continuous ones are checked for the GD offset applied and for the state sequence
''' on Abort or KillThreads. The remaining tests cover preset, laser, lambda-zero and heater events
''' and the time estimates.
''' </summary>
Public Class MeasurementTests

    <Fact>
    Public Sub SingleMeasurementFollowsTheSettingsAndCopiesThemToTheNormalization()
        Dim Server As New InstrumentServer(False)
        Dim Triggers As New List(Of String)
        Dim Sweeps As New List(Of String)
        Dim Done As New ManualResetEvent(False)
        ' A single acquisition is expected to raise TriggerProgress once (eReady) and
        ' SweepProgress twice (eBusy, then eReady).
        AddHandler Server.TriggerProgress, Sub(p, m) Triggers.Add(p.ToString)
        AddHandler Server.SweepProgress, Sub(p, t, m)
                                             Sweeps.Add(p.ToString)
                                             If p = enumStatus.eReady Then Done.Set()
                                         End Sub
        Dim Settings As ODASettings = Server.MeasState.MeasurementObj.Settings
        Settings.XAxisParams.XAxisStart = 1540
        Settings.XAxisParams.XAxisStop = 1560

        Server.Trigger(enumAcquisitionMode.SINGLE)

        Assert.True(Done.WaitOne(TIMEOUT_MS))
        Assert.Equal({"eReady"}, Triggers)
        Assert.Equal({"eBusy", "eReady"}, Sweeps)
        Assert.Equal(eInstrumentStatus.InstrumentTriggered, Server.InstrumentState)
        Dim Results As ODAMeasResults = Server.MeasState.MeasurementObj.Results
        Assert.Equal(1540, Results.XStart)
        ' 1540 to 1560 over 401 points gives 20 / 400 = 0.05 nm spacing.
        Assert.Equal(0.05, Results.XIncrement, 9)
        Assert.Equal(401, Results.Port1.Gain.RawData.Length)
        Dim Copy As ODASettings = Server.NormState.NormalizationObj.MeasSettingsCopy
        ' The normalization holds its own copy of the settings taken at measurement time, so later
        ' edits to the live settings, as on the next line, do not reach it.
        Assert.NotSame(Settings, Copy)
        Settings.XAxisParams.XAxisStart = 1535
        Assert.Equal(1540, Copy.XAxisParams.XAxisStart)

        Done.Reset()
        ' The Results reference taken after the first sweep is read again after this one and must
        ' show the new data: no port 1 GD and 401 port 2 points.
        Settings.PortMode = ePortsEnabled.Port2Enabled
        Server.Trigger(enumAcquisitionMode.SINGLE)
        Assert.True(Done.WaitOne(TIMEOUT_MS))
        Assert.Null(Results.Port1.GD.RawData)
        Assert.Equal(401, Results.Port2.GD.RawData.Length)
    End Sub

    <Theory>
    <InlineData(ODASensitivity.eGDOffsetMode.CenterWavelength, enumLaserMode.EX_SWEPT)>
    <InlineData(ODASensitivity.eGDOffsetMode.MinimumHorizontal, enumLaserMode.EX_SWEPT)>
    <InlineData(ODASensitivity.eGDOffsetMode.MaximumHorizontal, enumLaserMode.EX_SWEPT)>
    <InlineData(ODASensitivity.eGDOffsetMode.NoAlteration, enumLaserMode.EX_SWEPT)>
    <InlineData(ODASensitivity.eGDOffsetMode.CenterWavelength, enumLaserMode.EX_FSTEP)>
    Public Sub ContinuousMeasurementOffsetsGDAndEndsOnAbort(ByVal Mode As ODASensitivity.eGDOffsetMode, ByVal Laser As enumLaserMode)
        Dim Server As New InstrumentServer(False)
        Server.MeasState.MeasurementObj.Settings.Sensitivity.GDOffsetMode = Mode
        Server.MeasState.MeasurementObj.Settings.TLSMode = Laser
        Dim GD() As Double = Nothing
        Dim StateOnAbort As eInstrumentStatus
        Dim Busy As New ManualResetEvent(False)
        ' Only the first eBusy snapshot is kept. Once Busy is set, later eBusy events return
        ' early, and Clone keeps the array from being changed by following sweeps. On eAbort the
        ' handler records the instrument state at the moment the event is raised.
        AddHandler Server.SweepProgress, Sub(p, t, m)
                                             If p = enumStatus.eAbort Then StateOnAbort = Server.InstrumentState
                                             If p <> enumStatus.eBusy OrElse Busy.WaitOne(0) Then Exit Sub
                                             GD = CType(Server.MeasState.MeasurementObj.Results.Port2.GD.RawData.Clone(), Double())
                                             Busy.Set()
                                         End Sub

        Server.Trigger(enumAcquisitionMode.CONTINUOUS)

        Assert.True(Busy.WaitOne(TIMEOUT_MS))
        Assert.Equal(enumEngineState.Measuring, Server.EngineState)
        Assert.Equal(enumAcquisitionMode.CONTINUOUS, Server.AcquisitionMode)
        ' While eAbort is being raised the state is InstrumentAbortTrigger. Once Abort returns it
        ' is InstrumentNoTrigger and the engine is Idle.
        Server.Abort()
        Assert.Equal(eInstrumentStatus.InstrumentAbortTrigger, StateOnAbort)
        Assert.Equal(eInstrumentStatus.InstrumentNoTrigger, Server.InstrumentState)
        Assert.Equal(enumEngineState.Idle, Server.EngineState)

        ' Only swept laser mode is expected to offset GD. In stepped mode the center-wavelength
        ' case leaves GD(200), the middle of 401 points, non-zero.
        Dim Offset As Boolean = Laser = enumLaserMode.EX_SWEPT
        Select Case Mode
            Case ODASensitivity.eGDOffsetMode.CenterWavelength
                Assert.Equal(Offset, GD(200) = 0)
            Case ODASensitivity.eGDOffsetMode.MinimumHorizontal
                ' Minimum and maximum modes shift the trace so its lowest or highest point is
                ' exactly zero. NoAlteration leaves every value above zero.
                Assert.Equal(0, GD.Min())
            Case ODASensitivity.eGDOffsetMode.MaximumHorizontal
                Assert.Equal(0, GD.Max())
            Case ODASensitivity.eGDOffsetMode.NoAlteration
                Assert.True(GD.Min() > 0)
        End Select
    End Sub

    <Fact>
    Public Sub InstrumentControlRelaysTheEnginesEvents()
        Dim Server As New InstrumentServer(False)
        Dim Events As New List(Of String)
        AddHandler Server.InitializationProgress, Sub(p) Events.Add("Init " & p.ToString)
        AddHandler Server.NewStatus, Sub(t, s, d, a, e) Events.Add(s)
        AddHandler Server.LambdaZeroProgress, Sub(p) Events.Add("LambdaZero " & p.ToString & " " & Server.LambdaZero)
        AddHandler Server.NewHeaterCode, Sub(c, m) Events.Add(c.ToString)

        ' Preset is expected to restore the 1530 start and to raise InitializationProgress eBusy,
        ' then eReady.
        Server.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart = 1500
        Server.Preset()
        Server.LaserOff()
        Server.LaserState(enumOnOff.KeepOn)
        Server.ForceLambdaZero()
        Server.FindHeaterSetPoint()

        ' The expected events follow the call order. Laser off and on come through NewStatus. The
        ' lambda-zero handler sees LambdaZero False while busy and True when ready. The heater
        ' search reports Searching, then SetPointFound.
        Assert.Equal({"Init eBusy", "Init eReady", "Laser off", "Laser on", "LambdaZero eBusy False", "LambdaZero eReady True", "Searching", "SetPointFound"}, Events)
        Assert.Equal(1530, Server.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart)
        Assert.Equal(0, Server.EstimatedTimeToLambdaZero)

        Dim Busy As New ManualResetEvent(False)
        AddHandler Server.SweepProgress, Sub(p, t, m) Busy.Set()
        AddHandler Server.TriggerProgress, Sub(p, m) Events.Add("Trigger " & p.ToString)
        Server.Trigger(enumAcquisitionMode.CONTINUOUS)
        Assert.True(Busy.WaitOne(TIMEOUT_MS))
        ' KillThreads stops the continuous run: the engine returns to Idle and the last
        ' TriggerProgress event is eReady.
        Server.KillThreads()
        Assert.Equal(enumEngineState.Idle, Server.EngineState)
        Assert.Equal("Trigger eReady", Events.Last())
    End Sub

    <Fact>
    Public Sub TimeEstimates()
        Dim Server As New InstrumentServer(False)
        Dim Base As Double = Server.QuickSetup_SWEPT_TimeEstimate(40, ODASensitivity.eIFBandwidth.bw1000, ODAResolution.eTracePointsSweptMode.tp401)
        ' A wider span (80 against 40) or more trace points (801 against 401) must each give a
        ' longer swept-mode estimate than the base.
        Assert.True(Server.QuickSetup_SWEPT_TimeEstimate(80, ODASensitivity.eIFBandwidth.bw1000, ODAResolution.eTracePointsSweptMode.tp401) > Base)
        Assert.True(Server.QuickSetup_SWEPT_TimeEstimate(40, ODASensitivity.eIFBandwidth.bw1000, ODAResolution.eTracePointsSweptMode.tp801) > Base)
        Assert.Equal(141.56141, InstrumentServer.GetEstimatedMeasurementTimeInSeconds(1000, 10, 100), 6)
    End Sub

End Class
