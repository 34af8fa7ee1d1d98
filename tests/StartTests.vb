<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub SimulationStartsWithTracesAndACleanNormalization()
        Dim Server As New InstrumentServer(False)
        ' The server built with False fills 401-point traces. CD has 400 points because it is
        ' taken between neighbouring points.
        Assert.Equal(401, Server.MeasState.MeasurementObj.Results.Port1.GD.RawData.Length)
        Assert.Equal(400, Server.MeasState.MeasurementObj.Results.Port2.CD.RawData.Length)
        Assert.Equal(401, Server.NormState.NormalizationObj.Results.Port1.Gain.RawData.Length)
        Assert.Equal(NormalizationValidator.eNormalzationState.eClean, Server.NormalizationValidator.NormalizationStateFlag)
    End Sub

    <Fact>
    Public Sub HardwareStartsWithSettingsOnlyAndADirtyNormalization()
        ' Built with True, the server has no trace data yet. The 0.1 nm spacing is already set
        ' from the 1530 to 1570 range over 401 points, and the normalization starts dirty.
        Dim Server As New InstrumentServer(True)
        Assert.Null(Server.MeasState.MeasurementObj.Results.Port1.GD.RawData)
        Assert.Null(Server.NormState.NormalizationObj.Results.Port1.Gain.RawData)
        Assert.Equal(0.1, Server.MeasState.MeasurementObj.Results.XIncrement, 9)
        Assert.Equal(NormalizationValidator.eNormalzationState.eDirty, Server.NormalizationValidator.NormalizationStateFlag)
    End Sub

End Class
