''' <summary>
''' Checks how the normalization is judged against the current measurement settings. In every case
''' Validate raises NormalizationState eDirty first, and follows it with eClean only when all checks
''' pass; the theory changes one setting per case. NormPortSettingsConflict builds a list of
''' mismatch reasons, each ending in CRLF, and sets the engine's ClearBothNormPorts flag.
''' AnnounceClearBothNormPortsToStatusLog reports such a clear through NewStatus, and only on the UI
''' thread.
''' </summary>
Public Class NormalizationTests

    <Theory>
    <InlineData("", "eClean")>
    <InlineData("custom range, start below", "eDirty")>
    <InlineData("custom range, inside", "eClean")>
    <InlineData("start below", "eDirty")>
    <InlineData("stop above", "eDirty")>
    <InlineData("TLS power", "eDirty")>
    <InlineData("modulation frequency", "eDirty")>
    <InlineData("dispersion mode", "eDirty")>
    <InlineData("port 2 without data", "eDirty")>
    <InlineData("port 1 with data", "eClean")>
    Public Sub ValidateEndsCleanOnlyOnAFullPass(ByVal Change As String, ByVal Expected As String)
        Dim Server As New InstrumentServer(False)
        Dim States As New List(Of String)
        AddHandler Server.NormalizationState, Sub(s) States.Add(s.ToString)
        Dim Meas As ODASettings = Server.MeasState.MeasurementObj.Settings
        Dim Norm As ODANormal = Server.NormState.NormalizationObj
        ' The default normalization covers 1530 to 1570, so a measurement start of 1529 or a stop
        ' of 1571 falls outside it. With a custom range the normalization's own XStart decides:
        ' 1535 lies above the measurement start of 1530 and fails, while moving only the settings
        ' copy's start stays clean. Port data is checked only for enabled ports, so missing port 2
        ' gain fails only when port 2 is measured.
        Select Case Change
            Case "custom range, start below"
                Norm.CustomNormalizationRange = True
                Norm.XStart = 1535
            Case "custom range, inside"
                Norm.CustomNormalizationRange = True
                Norm.MeasSettingsCopy.XAxisParams.XAxisStart = 1540
            Case "start below"
                Meas.XAxisParams.XAxisStart = 1529
            Case "stop above"
                Meas.XAxisParams.XAxisStop = 1571
            Case "TLS power"
                Meas.TLSParams.TLSHighPower = 3
            Case "modulation frequency"
                Meas.Resolution.RFModulationFrequency = 2000000000.0
            Case "dispersion mode"
                Meas.DispersionMode = eDispersionMode.GDCDStepped
            Case "port 2 without data"
                Meas.PortMode = ePortsEnabled.Port2Enabled
                Norm.Results.Port2.Gain.RawData = Nothing
            Case "port 1 with data"
                Meas.PortMode = ePortsEnabled.Port1Enabled
                Norm.Results.Port2.Gain.RawData = Nothing
        End Select

        Server.NormalizationValidator.Validate()

        Assert.Equal(If(Expected = "eClean", {"eDirty", "eClean"}, {"eDirty"}), States)
        Assert.Equal(Expected, Server.NormalizationValidator.NormalizationStateFlag.ToString)
    End Sub

    <Fact>
    Public Sub NormPortSettingsConflictCases()
        Dim Server As New InstrumentServer(False)
        Dim Reasons As String = "untouched"
        ' These argument combinations report no conflict and leave Reasons as it was.
        Assert.False(Server.NormPortSettingsConflict(False, False, ePortsEnabled.Port1Enabled, Reasons))
        Assert.False(Server.NormPortSettingsConflict(True, True, ePortsEnabled.BothPortsEnabled, Reasons))
        Assert.False(Server.NormPortSettingsConflict(True, False, ePortsEnabled.Port1Enabled, Reasons))
        Assert.Equal("untouched", Reasons)

        ' With False then True, no conflict is reported, but Reasons is reset to an empty string.
        Assert.False(Server.NormPortSettingsConflict(False, True, ePortsEnabled.Port1Enabled, Reasons))
        Assert.Equal("", Reasons)

        Dim Meas As ODASettings = Server.MeasState.MeasurementObj.Settings
        Meas.Sensitivity.IFBandwidth = ODASensitivity.eIFBandwidth.bw100
        Meas.TLSParams.TLSHighPower = 3
        Meas.XAxisParams.XAxisStart = 1540
        Meas.Resolution.TracePointsSweptMode = ODAResolution.eTracePointsSweptMode.tp801
        ' Each differing setting adds one reason ending in CRLF, in the order IFBW, TLS power,
        ' start wavelength, trace points. A conflict also sets ClearBothNormPorts on the engine.
        Assert.True(Server.NormPortSettingsConflict(True, False, ePortsEnabled.Port2Enabled, Reasons))
        Assert.Equal("IFBW mismatch" & vbCrLf & "TLS Power Level mismatch" & vbCrLf & "Start Wavelength Range mismatch" & vbCrLf & "Trace Points mismatch" & vbCrLf, Reasons)
        Assert.True(Server.oMeasEngine.ClearBothNormPorts)

        ' In stepped laser mode the trace-points reason gives way to a laser-mode reason, while
        ' the other three remain.
        Meas.TLSMode = enumLaserMode.EX_FSTEP
        Server.NormState.NormalizationObj.CustomNormalizationRange = True
        Server.NormState.NormalizationObj.XStart = 1540
        Assert.True(Server.NormPortSettingsConflict(True, False, ePortsEnabled.Port2Enabled, Reasons))
        Assert.Equal("IFBW mismatch" & vbCrLf & "TLS Power Level mismatch" & vbCrLf & "Start Wavelength Range mismatch" & vbCrLf & "Laser mode (stepped vs. swept) mismatch" & vbCrLf, Reasons)

        ' Fresh default settings match the normalization, so no conflict is found and
        ' ClearBothNormPorts goes back to False.
        Server.MeasState.MeasurementObj.Settings = New ODASettings
        Server.NormState.NormalizationObj.CustomNormalizationRange = False
        Assert.False(Server.NormPortSettingsConflict(True, False, ePortsEnabled.Port2Enabled, Reasons))
        Assert.False(Server.oMeasEngine.ClearBothNormPorts)
    End Sub

    <Fact>
    Public Sub AnnounceClearBothNormPortsLogsForASinglePortOnly()
        Dim Server As New InstrumentServer(False)
        Dim Logged As String = Nothing
        AddHandler Server.NewStatus, Sub(t, s, d, a, e) Logged = t.ToString & ": " & s & " / " & d

        ' Called off the UI thread, the announcement throws ApplicationException before anything
        ' reaches NewStatus.
        Assert.Throws(Of ApplicationException)(Sub() OnUIThread(Sub() Server.AnnounceClearBothNormPortsToStatusLog("IFBW mismatch")))
        Assert.Null(Logged)

        ' With only port 1 enabled, the warning says port 2 was cleared, carries the reason as its
        ' details and sets ClearBothNormPorts.
        Server.MeasState.MeasurementObj.Settings.PortMode = ePortsEnabled.Port1Enabled
        OnUIThread(Sub() Server.AnnounceClearBothNormPortsToStatusLog("IFBW mismatch"))
        Assert.Equal("Warning: Port 2 normalization was cleared due to incompatible settings for Port 1 normalization. / IFBW mismatch", Logged)
        Assert.True(Server.oMeasEngine.ClearBothNormPorts)
    End Sub

End Class
