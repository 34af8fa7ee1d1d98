Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects.ODACommon

Namespace Global.Agilent.RALVITRA.Ag86038x.InstrumentObjects

#Region "Settings (a new ODASettings holds the instrument's preset values)"

    ''' <summary>
    ''' The default span is 40 nm; with tp401 this gives the 0.1 nm swept grid that TakeSettings
    ''' derives.
    ''' </summary>
    <Serializable()> Public Class ODAXAxisParams
        Public XAxisStart As Double = 1530  'nm
        Public XAxisStop As Double = 1570   'nm
    End Class

    <Serializable()> Public Class ODATLSParams
        Public TLSHighPower As Double = 6   'dBm
    End Class

    <Serializable()> Public Class ODAResolution
        ' The value of each member is its point count.
        Public Enum eTracePointsSweptMode
            tp0 = 0
            tp101 = 101
            tp201 = 201
            tp401 = 401
            tp801 = 801
            tp1601 = 1601
        End Enum

        ''' <summary>
        ''' The value is copied unchanged into the results header, and
        ''' NormalizationValidator.Validate needs the measurement and the normalization copy to hold
        ''' exactly the same number here, so -1 matches only -1.
        ''' </summary>
        Public RFModulationFrequency As Double = -1     'Hz, -1 = Auto
        Public IncrementSteppedMode As Double = 0.1     'nm
        Public TracePointsSweptMode As eTracePointsSweptMode = eTracePointsSweptMode.tp401
    End Class

    <Serializable()> Public Class ODASensitivity
        ' The value of each member is the bandwidth in Hz.
        Public Enum eIFBandwidth
            bw100 = 100
            bw300 = 300
            bw1000 = 1000
            bw3000 = 3000
        End Enum

        Public Enum eGDOffsetMode
            NoAlteration
            CenterWavelength
            MinimumHorizontal
            MaximumHorizontal
        End Enum

        Public GDOffsetMode As eGDOffsetMode = eGDOffsetMode.NoAlteration
        Public IFBandwidth As eIFBandwidth = eIFBandwidth.bw1000
        Public SamplesPerWavelengthStep As Integer = 10
        Public RFPower As Double = 0    'dBm
    End Class

    <Serializable()> Public Class ODALength
        Public Enum eLengthMode
            AutomaticMode
            ManualMode
        End Enum

        Public LengthMode As eLengthMode = eLengthMode.AutomaticMode
        Public IndexOfRefraction As Double = 1.4682     'single-mode fibre at 1550 nm
        Public SpecifiedLengthPort1 As Double = 0       'm
        Public SpecifiedLengthPort2 As Double = 0       'm
    End Class

    ''' <summary>
    ''' Every sub-object is created at field initialisation, so a new ODASettings never has a
    ''' Nothing branch, and the serialized copy in ODANormal carries all of them.
    ''' </summary>
    <Serializable()> Public Class ODASettings
        Public XAxisParams As New ODAXAxisParams
        Public TLSParams As New ODATLSParams
        Public Resolution As New ODAResolution
        Public Sensitivity As New ODASensitivity
        Public Length As New ODALength
        ''' <summary>
        ''' With this default TakeSettings takes its swept branch, so a fresh measurement has
        ''' TracePointsSweptMode points rather than a stepped count.
        ''' </summary>
        Public DispersionMode As eDispersionMode = eDispersionMode.GDCDSwept
        Public PortMode As ePortsEnabled = ePortsEnabled.BothPortsEnabled
        Public TLSMode As Engine.enumLaserMode = Engine.enumLaserMode.EX_SWEPT
    End Class

#End Region

#Region "Results"

    ''' <summary>
    ''' A new instance has RawData Nothing and Enabled False; SimulateThrough sets Enabled, while
    ''' SimulateFiber fills RawData but leaves Enabled as it was.
    ''' </summary>
    <Serializable()> Public Class ODAGenericMeas
        Public Name As String
        Public RawData() As Double
        Public Enabled As Boolean

        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub
    End Class

    ''' <summary>
    ''' GD and Gain are created per instance, so replacing a port with a New one also drops its data
    ''' arrays and resets FiberLengthResults to 0.
    ''' </summary>
    <Serializable()> Public Class ODABasePort
        Public Name As String
        Public GD As New ODAGenericMeas("GD")
        Public Gain As New ODAGenericMeas("Gain")
        Public FiberLengthResults As Double     'm

        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub
    End Class

    <Serializable()> Public Class ODAMeasPort
        Inherits ODABasePort
        Public CD As New ODAGenericMeas("CD")
        Public PMD As New ODAGenericMeas("PMD")
        Public PDL As New ODAGenericMeas("PDL")

        Public Sub New(ByVal Name As String)
            MyBase.New(Name)
        End Sub
    End Class

    <Serializable()> Public Class ODANormPort
        Inherits ODABasePort
        Public PDA As New ODAPda

        Public Sub New(ByVal Name As String)
            MyBase.New(Name)
        End Sub
    End Class

    <Serializable()> Public Class ODAPda
        Public Name As String = "PDA"
        Public Enabled As Boolean
        ''' <summary>
        ''' One ODAPdaData per modulation frequency; SimulateThrough fills two, each with three
        ''' elements.
        ''' </summary>
        Public PDAArray() As ODAPdaData
    End Class

    <Serializable()> Public Class ODAPdaData
        Public ModulationFrequency As Double    'Hz
        Public PDAElements() As ODAPdaDataElement
    End Class

    <Serializable()> Public Class ODAPdaDataElement
        Public Gain As Double
        Public Phase As Double
        Public SigmaGD As Double
        Public SigmaGain As Double
    End Class

    ''' <summary>
    ''' The settings the data was taken with.
    ''' </summary>
    <Serializable()> Public Class ODABaseResults
        Public XStart As Double
        Public XStop As Double
        Public XIncrement As Double
        ''' <summary>
        ''' TakeSettings copies these header values from the settings into this object, so the
        ''' results keep the grid they were taken on even if the settings change later.
        ''' </summary>
        Public TracePointsSweptMode As ODAResolution.eTracePointsSweptMode
        Public DispersionMode As eDispersionMode
        Public RFModulationFrequency As Double
        Public IFBandwidth As ODASensitivity.eIFBandwidth
        Public TLSHighPower As Double
        Public SamplesPerWavelengthStep As Integer

        ''' <summary>
        ''' Takes the header values from Settings and returns the number of points on that grid:
        ''' the trace-point value in swept mode, span / increment + 1 in the stepped modes.
        ''' </summary>
        Friend Function TakeSettings(ByVal Settings As ODASettings) As Integer
            XStart = Settings.XAxisParams.XAxisStart
            XStop = Settings.XAxisParams.XAxisStop
            TracePointsSweptMode = Settings.Resolution.TracePointsSweptMode
            DispersionMode = Settings.DispersionMode
            RFModulationFrequency = Settings.Resolution.RFModulationFrequency
            IFBandwidth = Settings.Sensitivity.IFBandwidth
            TLSHighPower = Settings.TLSParams.TLSHighPower
            SamplesPerWavelengthStep = Settings.Sensitivity.SamplesPerWavelengthStep
            If DispersionMode = eDispersionMode.GDCDSwept Then
                ' Uses the enum's numeric value: tp401 gives (1570 - 1530) / 400 = 0.1 nm, and the
                ' point count returned is 401.
                XIncrement = (XStop - XStart) / (TracePointsSweptMode - 1)
                Return TracePointsSweptMode
            End If
            ' Example: 1530 to 1570 nm at 0.1 nm gives Round(400) + 1 = 401 points; Math.Round
            ' absorbs floating-point error in the quotient. An increment of 0 makes the quotient
            ' infinite or NaN, and CInt then throws OverflowException.
            XIncrement = Settings.Resolution.IncrementSteppedMode
            Return CInt(Math.Round((XStop - XStart) / XIncrement)) + 1
        End Function
    End Class

    <Serializable()> Public Class ODAMeasResults
        Inherits ODABaseResults
        Public Port1 As New ODAMeasPort("Port 1")
        Public Port2 As New ODAMeasPort("Port 2")
        Public AnalysisData As New ODAAnalysisData
    End Class

    <Serializable()> Public Class ODANormResults
        Inherits ODABaseResults
        Public Port1 As New ODANormPort("Port 1")
        Public Port2 As New ODANormPort("Port 2")
    End Class

    ''' <summary>
    ''' The caller's post-processing of the graphs; a new one has no data.
    ''' </summary>
    <Serializable()> Public Class ODAAnalysisData
        ''' <summary>
        ''' Four graphs of two traces each, all with Data Nothing and empty strings, so callers can
        ''' index Graph(0..3).Trace(0..1) without creating them.
        ''' </summary>
        Public Graph() As ODAGraph = {New ODAGraph, New ODAGraph, New ODAGraph, New ODAGraph}
    End Class

    <Serializable()> Public Class ODAGraph
        Public Trace() As ODATrace = {New ODATrace, New ODATrace}
    End Class

    <Serializable()> Public Class ODATrace
        Public Data() As Double
        Public MeasurementType As eMeasurementType
        Public AlgorithmType As String = ""
        Public AlgorithmName As String = ""
        Public Port As ePortNumber
        Public SmoothParameterName As String = ""
        Public SmoothParameterValue As Double
        Public Equation As String = ""
    End Class

    <Serializable()> Public Class ODAModBiasVoltage
        Public RawDataValue As Double   'V
    End Class

#End Region

#Region "Measurement and normalization state"

    <Serializable()> Public Class ODAMeasure
        ' The simulated device under test: standard single-mode fibre.
        Private Const FIBER_LENGTH_KM As Double = 25
        Private Const ZERO_DISPERSION_NM As Double = 1310
        Private Const DISPERSION_SLOPE As Double = 0.092    'ps/(nm^2 km)

        Public Settings As New ODASettings
        Public Results As New ODAMeasResults
        ''' <summary>
        ''' When True only the results header is refreshed, and the port arrays from the previous
        ''' simulation stay as they were.
        ''' </summary>
        Public SimulateSettingsOnly As Boolean

        ''' <summary>
        ''' The Results take their header values from Settings. Unless SimulateSettingsOnly, each
        ''' port that PortMode enables gets the traces of the simulated fibre on that grid; the other
        ''' port has none.
        ''' </summary>
        Public Sub DoSimulateMode()
            ' TakeSettings runs first, even in settings-only mode, because SimulateFiber reads
            ' XStart and XIncrement from Results rather than from Settings.
            Dim Points As Integer = Results.TakeSettings(Settings)
            If SimulateSettingsOnly Then Exit Sub
            ' Example: with Port1Enabled, Port 1 is simulated and Port 2 is replaced by an empty
            ' port, so no stale data from an earlier both-port run remains.
            If Settings.PortMode = ePortsEnabled.Port2Enabled Then Results.Port1 = New ODAMeasPort("Port 1") Else SimulateFiber(Results.Port1, Points)
            If Settings.PortMode = ePortsEnabled.Port1Enabled Then Results.Port2 = New ODAMeasPort("Port 2") Else SimulateFiber(Results.Port2, Points)
        End Sub

        Private Sub SimulateFiber(ByVal Port As ODAMeasPort, ByVal Points As Integer)
            Dim i As Integer
            Dim Lambda As Double
            ' ReDim without Preserve gives new zero-filled arrays of Points elements, and CD gets
            ' Points - 1 because it holds differences.
            ReDim Port.GD.RawData(Points - 1)
            ReDim Port.Gain.RawData(Points - 1)
            ReDim Port.PMD.RawData(Points - 1)
            ReDim Port.PDL.RawData(Points - 1)
            ReDim Port.CD.RawData(Points - 2)
            For i = 0 To Points - 1
                ' Each wavelength is computed from the index rather than by adding XIncrement
                ' repeatedly, so rounding does not accumulate; with the defaults, i = 400 gives
                ' 1570 nm.
                Lambda = Results.XStart + i * Results.XIncrement
                ' Three-term Sellmeier group delay (ps) and a loss that rises away from 1550 nm.
                Port.GD.RawData(i) = FIBER_LENGTH_KM * DISPERSION_SLOPE / 8 * (Lambda - ZERO_DISPERSION_NM ^ 2 / Lambda) ^ 2
                ' Example: at 1550 nm the gain is -25 * 0.19 = -4.75 dB; at 1530 nm it is -25 *
                ' (0.19 + 0.008) = -4.95 dB.
                Port.Gain.RawData(i) = -FIBER_LENGTH_KM * (0.19 + 0.00002 * (Lambda - 1550) ^ 2)
                ' Math.Sin and Math.Cos take radians, so the nm value serves as an angle, keeping
                ' PMD between 0.4 and 0.6 and PDL between 0.04 and 0.06.
                Port.PMD.RawData(i) = 0.5 + 0.1 * Math.Sin(Lambda)
                Port.PDL.RawData(i) = 0.05 + 0.01 * Math.Cos(Lambda)
                ' CD is the GD slope between neighbouring points, so it has one point fewer.
                If i > 0 Then Port.CD.RawData(i - 1) = (Port.GD.RawData(i) - Port.GD.RawData(i - 1)) / Results.XIncrement
            Next
            ' 25 km is stored as 25000 m.
            Port.FiberLengthResults = FIBER_LENGTH_KM * 1000
        End Sub
    End Class

    <Serializable()> Public Class ODANormal
        Public MeasSettingsCopy As New ODASettings
        Public Results As New ODANormResults
        ''' <summary>
        ''' When True, NormalizationValidator.Validate checks the measurement span against XStart
        ''' and XStop here; when False, against the span in MeasSettingsCopy.
        ''' </summary>
        Public CustomNormalizationRange As Boolean = False
        Public XStart As Double = 1530
        Public XStop As Double = 1570
        Public IncrementSteppedMode As Double = 0.1
        Public TracePointsSweptMode As ODAResolution.eTracePointsSweptMode = ODAResolution.eTracePointsSweptMode.tp401
        Public ModBiasVoltage As New ODAModBiasVoltage
        Public SimulateSettingsOnly As Boolean

        ''' <summary>
        ''' Keeps a deep copy, so later changes to the measurement's settings do not reach it.
        ''' </summary>
        Public Sub SaveMeasurementCopy(ByVal Settings As ODASettings)
            ' BinaryFormatter requires every object in the settings graph to be marked
            ' Serializable, as all the settings classes are.
            Dim Buffer As New IO.MemoryStream
            Dim Formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Formatter.Serialize(Buffer, Settings)
            ' Rewinding is needed because Serialize leaves the stream at its end, where
            ' Deserialize would find nothing to read.
            Buffer.Position = 0
            MeasSettingsCopy = CType(Formatter.Deserialize(Buffer), ODASettings)
        End Sub

        ''' <summary>
        ''' As ODAMeasure.DoSimulateMode, from MeasSettingsCopy: the instrument's own response
        ''' (GD, Gain, a small PDA table) and the modulator bias.
        ''' </summary>
        Public Sub DoSimulateMode()
            ' The grid comes from MeasSettingsCopy, so SaveMeasurementCopy must run first for the
            ' normalization to match the current measurement; otherwise the preset values are
            ' used.
            Dim Points As Integer = Results.TakeSettings(MeasSettingsCopy)
            If SimulateSettingsOnly Then Exit Sub
            ' Unlike ODAMeasure, a disabled port is left as it was rather than replaced by an
            ' empty one.
            If MeasSettingsCopy.PortMode <> ePortsEnabled.Port2Enabled Then SimulateThrough(Results.Port1, Points)
            If MeasSettingsCopy.PortMode <> ePortsEnabled.Port1Enabled Then SimulateThrough(Results.Port2, Points)
            ModBiasVoltage.RawDataValue = 2.5
        End Sub

        Private Sub SimulateThrough(ByVal Port As ODANormPort, ByVal Points As Integer)
            Dim i, j As Integer
            Dim Lambda As Double
            ReDim Port.GD.RawData(Points - 1)
            ReDim Port.Gain.RawData(Points - 1)
            For i = 0 To Points - 1
                Lambda = Results.XStart + i * Results.XIncrement
                ' GD stays within plus or minus 2 and Gain within -3 plus or minus 0.1;
                ' NormalizationValidator looks for Gain data when it checks the enabled ports.
                Port.GD.RawData(i) = 2 * Math.Sin(Lambda / 4)
                Port.Gain.RawData(i) = -3 + 0.1 * Math.Cos(Lambda)
            Next
            Port.GD.Enabled = True
            Port.Gain.Enabled = True
            Port.PDA.Enabled = True
            ReDim Port.PDA.PDAArray(1)
            For i = 0 To 1
                Port.PDA.PDAArray(i) = New ODAPdaData
                ' Gives 1 GHz for the first entry and 2 GHz for the second.
                Port.PDA.PDAArray(i).ModulationFrequency = (i + 1) * 1000000000.0
                ReDim Port.PDA.PDAArray(i).PDAElements(2)
                For j = 0 To 2
                    ' Example: i = 1, j = 2 gives Gain -5, Phase 40, SigmaGD 0.03 and SigmaGain
                    ' 0.003.
                    Port.PDA.PDAArray(i).PDAElements(j) = New ODAPdaDataElement With {.Gain = -3 - j, .Phase = 10 * (i + 1) * j, .SigmaGD = 0.01 * (j + 1), .SigmaGain = 0.001 * (j + 1)}
                Next
            Next
        End Sub
    End Class

#End Region

End Namespace
