''' <summary>
''' Exercises the state-file, CSV export and continuous-collection paths of the server's
''' SystemUtility on a server built with False, which starts with simulated traces. Measure triggers
''' a single acquisition and blocks until SweepProgress reports eReady, so assertions after it read
''' finished results. The recall test saves a state, changes it, recalls it in two ways, measures on
''' the recalled state and then feeds in three kinds of bad file. The export tests read the written
''' CSV back and look for exact lines. They rely on the default 1530 nm start, 401 points and 0.1 nm
''' spacing.
''' </summary>
Public Class FileTests

    ''' <summary>
    ''' Returns False if eReady does not arrive within TIMEOUT_MS, so a stalled sweep fails the
    ''' caller's Assert.True instead of hanging the run.
    ''' </summary>
    Private Shared Function Measure(ByVal Server As InstrumentServer) As Boolean
        Dim Done As New ManualResetEvent(False)
        AddHandler Server.SweepProgress, Sub(p, t, m) If p = enumStatus.eReady Then Done.Set()
        Server.Trigger(enumAcquisitionMode.SINGLE)
        Return Done.WaitOne(TIMEOUT_MS)
    End Function

    <Fact>
    Public Sub RecallBringsBackTheSavedStateAndTheEngineWorksOnIt()
        Dim Server As New InstrumentServer(False)
        Dim StateFile As String = TempPath("state.oda")
        Server.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart = 1540
        Server.NormState.NormalizationObj.ModBiasVoltage.RawDataValue = 1.5
        ' The saved file holds start 1540 and bias 1.5. Both are changed below so the recall has
        ' something to undo.
        Server.SystemUtility.SaveBinary(StateFile, False)

        Server.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart = 1550
        Server.NormState.NormalizationObj.ModBiasVoltage.RawDataValue = 3
        Dim CurrentNorm As ODANormal = Server.NormState.NormalizationObj
        ' With True as the second argument, the measurement settings come back (start 1540) while
        ' the normalization object stays the very same instance, with its bias still 3. The
        ' one-argument call after it restores the normalization as well.
        Server.SystemUtility.RecallBinary(StateFile, True)
        Assert.Equal(1540, Server.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart)
        Assert.Same(CurrentNorm, Server.NormState.NormalizationObj)
        Server.SystemUtility.RecallBinary(StateFile)
        Assert.Equal(1.5, Server.NormState.NormalizationObj.ModBiasVoltage.RawDataValue)

        ' Start is 1540 from the recall, so the 401-point sweep spans 20 nm: 20 / 400 = 0.05 nm
        ' per step. The normalization's settings copy then carries the new stop of 1560.
        Server.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStop = 1560
        Assert.True(Measure(Server))
        Assert.Equal(0.05, Server.MeasState.MeasurementObj.Results.XIncrement, 9)
        Assert.Equal(1560, Server.NormState.NormalizationObj.MeasSettingsCopy.XAxisParams.XAxisStop)

        ' A missing file, plain text and a serialized object of another type must each surface as
        ' ODA_FileIOException.
        Assert.Throws(Of ODA_FileIOException)(Sub() Server.SystemUtility.RecallBinary(TempPath("missing.oda")))
        File.WriteAllText(StateFile, "not a state file")
        Assert.Throws(Of ODA_FileIOException)(Sub() Server.SystemUtility.RecallBinary(StateFile))
        Using Foreign As New FileStream(StateFile, FileMode.Create)
            Dim Formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Formatter.Serialize(Foreign, New ForeignObject())
        End Using
        Assert.Throws(Of ODA_FileIOException)(Sub() Server.SystemUtility.RecallBinary(StateFile))
        ' Restored staying False shows that the foreign object's OnDeserialized callback never ran
        ' while the file was rejected.
        Assert.False(ForeignObject.Restored)
    End Sub

    ''' <summary>
    ''' A serializable type that is not a state object. Its shared flag records whether
    ''' deserialization ever completed building one.
    ''' </summary>
    <Serializable()> Private Class ForeignObject
        Public Shared Restored As Boolean
        <Runtime.Serialization.OnDeserialized()> Private Sub Restore(ByVal Context As Runtime.Serialization.StreamingContext)
            Restored = True
        End Sub
    End Class

    <Fact>
    Public Sub ExportCSVWritesStatePortAnalysisAndNormalizationSections()
        Dim Server As New InstrumentServer(False)
        Dim Port1 As ODAMeasPort = Server.MeasState.MeasurementObj.Results.Port1
        Dim Trace As ODATrace = Server.MeasState.MeasurementObj.Results.AnalysisData.Graph(1).Trace(1)
        ' Three GD points on the 0.1 nm grid from 1530 give CD (10.5 - 10) / 0.1 = 5 at 1530.05
        ' and (11.5 - 10.5) / 0.1 = 10 at 1530.15. The CD slope between those is (10 - 5) / 0.1 =
        ' 50 at 1530.1. These are the numbers expected in the trace rows below.
        Trace.Data = {10, 10.5, 11.5}
        Trace.MeasurementType = eMeasurementType.GD
        ' Expected to export as one row per equation line, split after "=" as "y =, 2x". The first
        ' row is labelled "Equation:" and the second leaves that column blank.
        Trace.Equation = "y = 2x" & vbCrLf & "r = 0.9"
        Dim CsvFile As String = TempPath("export.csv")

        Server.SystemUtility.ExportCSV(CsvFile, True, True, False, False, 1)

        Dim Lines() As String = File.ReadAllLines(CsvFile)
        Dim Results As ODAMeasResults = Server.MeasState.MeasurementObj.Results
        ' Each entry must equal a whole line of the file. The port data row pairs GD at 1530 with
        ' CD at 1530.05, half a step later, because CD is taken between neighbouring points.
        ' Graph(1).Trace(1) is expected as "Lower Left Graph, Trace B". The trace rows shorten as
        ' the derived columns run out, ending with an empty column.
        For Each Expected As String In {"Measurement State Settings", "Dispersion Measurement Type:,GD/CD Swept", "Start X-Axis:,1530,nm", "Trace Points:,401", "Mod Frequency:,Auto,", "IF Bandwidth:,1000,Hz", "TLS Power Level: ,6,dBm",
                                        "Measurement Length Data - Port 1", "Length Mode:,AutomaticMode", "Measured Length:,25000,(meters)", "Index Of Refraction (n = ):,1.4682", "Mean DGD:," & Port1.PMD.RawData.Average().ToString & ",(ps)",
                                        "Measurement (Data Relative to Normalization) - Port 2", "X-Axis (nm),GD (ps),Gain/Loss (dB),DGD (ps),PDL (dB),CD X-Axis (nm),CD (ps/nm)",
                                        String.Join(",", 1530, Port1.GD.RawData(0), Port1.Gain.RawData(0), Port1.PMD.RawData(0), Port1.PDL.RawData(0), 1530.05, Port1.CD.RawData(0)),
                                        "Measurement Type:,GD", "Trace Locale:,Lower Left Graph, Trace B", "Equation:,y =, 2x", ",r =, 0.9", "XAxis (nm),GD (ps),CD X-Axis (nm),CD Derived From GD (ps/nm),CD Slope X-Axis (nm),CD Slope (ps/nm^2)",
                                        String.Join(",", 1530.1, 10.5, 1530.15, 10, ""), String.Join(",", 1530.2, 11.5, ""),
                                        "Normalization State Settings", "Dispersion Measurement Type:,GDCDSwept", "Modulator Bias(V): ,2.5", "Normalization (Raw Data) - Port 2", "X-Axis (nm),GD (ps),Gain/Loss (dB)",
                                        "PDA Port 2", "Modulation Frequency: 2000000000", "Reference Level,Loss (dB),Phase (deg),Phase Noise (deg),Gain Noise (dB)", "2,-5,40,0.03,0.003"}
            Assert.Contains(Expected, Lines)
        Next
        ' Only the start of the first trace row is checked: GD 10 at 1530, CD 5 at 1530.05 and
        ' slope 50 at 1530.1.
        Assert.Contains(Lines, Function(l) l.StartsWith(String.Join(",", 1530, 10, 1530.05, 5, 1530.1, 50)))

        ' In manual mode the port 2 length section shows the specified length, three lines below
        ' its header, instead of a measured one.
        Server.MeasState.MeasurementObj.Settings.Length.LengthMode = ODALength.eLengthMode.ManualMode
        Server.MeasState.MeasurementObj.Settings.Length.SpecifiedLengthPort2 = 20
        Server.SystemUtility.ExportCSV(CsvFile, True, True, False, False, 1)
        Lines = File.ReadAllLines(CsvFile)
        Assert.Equal("Specified Length:,20,(meters)", Lines(Array.IndexOf(Lines, "Measurement Length Data - Port 2") + 3))
    End Sub

    <Fact>
    Public Sub ContinuousCollectionAppendsEveryNthExport()
        Dim Server As New InstrumentServer(False)
        Dim CsvFile As String = TempPath("collect.csv")
        ' Arms continuous collection with a frequency of 2. Neither this call nor the first
        ' parameterless call writes, as the file check shows.
        Server.SystemUtility.ExportCSV(CsvFile, True, False, False, True, 2)
        Server.SystemUtility.ExportCSV()
        Assert.False(File.Exists(CsvFile))
        ' That makes four parameterless calls in total. With frequency 2 the second and fourth
        ' write, giving the two records counted below.
        For i As Integer = 1 To 3
            Server.SystemUtility.ExportCSV()
        Next
        Dim Lines() As String = File.ReadAllLines(CsvFile)
        Assert.Equal(2, Lines.Count(Function(l) l = "Measurement State Settings"))
        Assert.Equal(2, Lines.Count(Function(l) l.Contains("Record Divider")))
        For i As Integer = 0 To Lines.Length - 1
            If Lines(i) <> "Measurement State Settings" Then Continue For
            ' Each record starts with a divider line five lines above its settings header, and the
            ' collection time sits two lines after the divider.
            Assert.Contains("Record Divider", Lines(i - 5))
            Assert.StartsWith("Time Of Collection: ", Lines(i - 3))
        Next

        ' A failed write leaves the count past the frequency; the next sweep is still written.
        For Each Environmental As Boolean In {False, True}
            ' The "later" folder is created only after the first export into it has failed.
            Dim Folder As String = Path.Combine(Path.GetDirectoryName(TempPath("collect.csv")), "later")
            Server.SystemUtility.ExportCSV(Path.Combine(Folder, "collect.csv"), True, False, Environmental, True, 1)
            Assert.ThrowsAny(Of Exception)(Sub() Server.SystemUtility.ExportCSV())
            Directory.CreateDirectory(Folder)
            Server.SystemUtility.ExportCSV()
            Assert.True(File.Exists(Path.Combine(Folder, "collect.csv")))
        Next
    End Sub

    <Fact>
    Public Sub EnvironmentalExportWritesOneLabelRowAndARowPerRecord()
        Dim Server As New InstrumentServer(False)
        Dim CsvFile As String = TempPath("env.csv")
        Server.SystemUtility.ExportCSV(CsvFile, True, True, True, False, 1)
        Server.SystemUtility.ExportCSV(CsvFile, True, True, True, False, 1)

        Dim Lines() As String = File.ReadAllLines(CsvFile)
        Assert.Equal(3, Lines.Length)
        Dim Labels() As String = Lines(0).Split(","c)
        Dim Values() As String = Lines(2).Split(","c)
        Assert.Equal(Labels.Length, Values.Length)
        Dim GD() As Double = Server.MeasState.MeasurementObj.Results.Port2.GD.RawData
        Dim Column As Integer = Array.IndexOf(Labels, "MEAS (Env Stats) Port 2 GD Maximum: ")
        Assert.Equal(GD.Max().ToString, Values(Column))
        Assert.Equal(GD.Min().ToString, Values(Column + 1))
        Assert.Equal("MEAS State SettingsStart X-Axis", Labels(1))
        Assert.Contains("NORM (Env Stats) Port 1 GD Maximum: ", Labels)
        Assert.Contains("NORM (Env Stats) Port 2 GD Maximum: ", Labels)
        Assert.Equal("1530", Values(1))

        Dim Raw() As String = File.ReadAllLines(CsvFile & "raw")
        Assert.Equal(2, Raw.Count(Function(l) l.Contains("Record Divider")))
        Dim Port1 As ODAMeasPort = Server.MeasState.MeasurementObj.Results.Port1
        Dim At As Integer = Array.IndexOf(Raw, "MEAS (Data Relative to Norm) - Port 1")
        Assert.Equal("X-Axis,CD,GD,Gain,PMD,PDL", Raw(At + 2))
        Assert.Equal(String.Join(",", 1530, Port1.CD.RawData(0), Port1.GD.RawData(0), Port1.Gain.RawData(0), Port1.PMD.RawData(0), Port1.PDL.RawData(0)), Raw(At + 3))
        Assert.Contains("NORM (Raw Data) - Port 2", Raw)
    End Sub

End Class
