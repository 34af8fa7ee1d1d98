' STAND-IN: the instrument and its measurement engine. There is no instrument here; this plain
' stand-in lets InstrumentServer run. Each sweep takes its data from ODAMeasure.DoSimulateMode,
' and the events come in the order the server handles them.
Imports System.Threading
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects

Namespace Global.Agilent.RALVITRA.Ag86038x.Engine

    Public Class MeasurementEngine
        Private Const SWEEP_SPEED_NM_PER_S As Double = 40
        Private Const SAMPLES_PER_POINT As Double = 10
        Private Const PAUSE_BETWEEN_SWEEPS_MS As Integer = 50
        Private Const HEATER_SET_POINT As Integer = 2048

        Private m_Meas As ODAMeasure
        Private m_Thread As Thread
        Private m_Stop As New ManualResetEvent(False)
        Private m_AcquisitionMode As enumAcquisitionMode
        Private m_EngineState As enumEngineState = enumEngineState.Idle
        Private m_TestType As enumTestType
        Private m_LaserState As enumOnOff = enumOnOff.KeepOn

        Public ClearBothNormPorts As Boolean

        Public Event NewStatus(ByVal StatusType As EventLogEntryType, ByVal Attention As Boolean, ByVal Summary As String, ByVal Details As String, ByVal EventLog As Boolean)
        Public Event LambdaZeroProgress(ByVal eProgress As enumStatus)
        Public Event LambdaZeroProbability(ByVal dTimeRemaining As Double, ByVal eProbability As enumTLSSettlingProbability)
        Public Event InitializationProgress(ByVal eProgress As enumStatus)
        Public Event TriggerProgress(ByVal eProgress As enumStatus, ByVal eTriggerMode As enumAcquisitionMode)
        Public Event SweepProgress(ByVal eProgress As enumStatus, ByVal eTriggerMode As enumAcquisitionMode, ByVal oTestType As enumTestType)
        Public Event NewDataUpdate(ByVal Port1 As structUpdateData, ByVal Port2 As structUpdateData, ByVal eLaserMode As enumLaserMode, ByVal eAcquisitionMode As enumAcquisitionMode)
        Public Event NewPowerDriftMonitorData(ByVal Port1 As structUpdateData, ByVal Port2 As structUpdateData)
        Public Event EstimatedTestTime(ByVal sTestName As String, ByVal tsEstimate As TimeSpan)
        Public Event NewHeaterCode(ByVal eHeaterCode As enumHeaterCode, ByVal sDebugMessage As String)

        Public Sub New(ByVal meas As ODAMeasure, ByVal norm As ODANormal, ByVal EnableHardware As Boolean)
            UpdateReferences(meas, norm)
        End Sub

        Public Sub UpdateReferences(ByVal meas As ODAMeasure, ByVal norm As ODANormal)
            m_Meas = meas
        End Sub

        Public ReadOnly Property AcquisitionMode() As enumAcquisitionMode
            Get
                Return m_AcquisitionMode
            End Get
        End Property

        Public ReadOnly Property EngineState() As enumEngineState
            Get
                Return m_EngineState
            End Get
        End Property

        ''' <summary>
        ''' True starts a measurement in the given mode on a thread of its own.
        ''' </summary>
        Public WriteOnly Property Trigger(ByVal Mode As enumAcquisitionMode) As Boolean
            Set(ByVal Value As Boolean)
                If Not Value Then Exit Property
                KillThreads()
                m_AcquisitionMode = Mode
                m_EngineState = enumEngineState.Measuring
                m_TestType = If(m_Meas.Settings.TLSMode = enumLaserMode.EX_FSTEP, enumTestType.STEPPED_GD, enumTestType.SWEPT_IL)
                m_Stop.Reset()
                m_Thread = New Thread(AddressOf Measure)
                m_Thread.IsBackground = True
                m_Thread.Start()
            End Set
        End Property

        Private Sub Measure()
            Dim Mode As enumAcquisitionMode = m_AcquisitionMode
            With m_Meas.Settings
                RaiseEvent EstimatedTestTime(m_TestType.ToString, TimeSpan.FromSeconds(QuickSetup_SWEPT_TimeEstimate(.XAxisParams.XAxisStop - .XAxisParams.XAxisStart, .Sensitivity.IFBandwidth, .Resolution.TracePointsSweptMode)))
            End With
            RaiseEvent TriggerProgress(enumStatus.eReady, Mode)
            Do
                Sweep()
                RaiseEvent SweepProgress(enumStatus.eBusy, Mode, m_TestType)
                If Mode = enumAcquisitionMode.SINGLE Then
                    m_EngineState = enumEngineState.Idle
                    RaiseEvent SweepProgress(enumStatus.eReady, Mode, m_TestType)
                    Exit Do
                End If
            Loop Until m_Stop.WaitOne(PAUSE_BETWEEN_SWEEPS_MS)
        End Sub

        Private Sub Sweep()
            Dim Port1, Port2 As structUpdateData
            Dim Meas As ODAMeasure = m_Meas
            ' The stand-in's instrument always returns data.
            Dim SettingsOnly As Boolean = Meas.SimulateSettingsOnly
            Meas.SimulateSettingsOnly = False
            Meas.DoSimulateMode()
            Meas.SimulateSettingsOnly = SettingsOnly
            Port1.GD = Meas.Results.Port1.GD.RawData
            Port1.Gain = Meas.Results.Port1.Gain.RawData
            Port2.GD = Meas.Results.Port2.GD.RawData
            Port2.Gain = Meas.Results.Port2.Gain.RawData
            RaiseEvent NewDataUpdate(Port1, Port2, Meas.Settings.TLSMode, m_AcquisitionMode)
            RaiseEvent NewPowerDriftMonitorData(Port1, Port2)
        End Sub

        Public Sub Abort()
            Dim WasMeasuring As Boolean = m_EngineState = enumEngineState.Measuring
            KillThreads()
            If WasMeasuring Then RaiseEvent SweepProgress(enumStatus.eAbort, m_AcquisitionMode, m_TestType)
            RaiseEvent TriggerProgress(enumStatus.eAbort, m_AcquisitionMode)
        End Sub

        Public Sub KillThreads()
            m_Stop.Set()
            If m_Thread IsNot Nothing AndAlso m_Thread IsNot Thread.CurrentThread Then m_Thread.Join()
            m_Thread = Nothing
            m_EngineState = enumEngineState.Idle
        End Sub

        Public Sub Preset()
            RaiseEvent InitializationProgress(enumStatus.eBusy)
            m_Meas.Settings = New ODASettings
            RaiseEvent InitializationProgress(enumStatus.eReady)
        End Sub

        Public Sub LaserState(ByVal State As enumOnOff)
            m_LaserState = State
            RaiseEvent NewStatus(EventLogEntryType.Information, False, If(State = enumOnOff.KeepOn, "Laser on", "Laser off"), "", False)
        End Sub

        Public Sub ForceLambdaZero()
            Dim Probability As enumTLSSettlingProbability
            m_EngineState = enumEngineState.ForcingLambdaZero
            RaiseEvent LambdaZeroProgress(enumStatus.eBusy)
            For Probability = enumTLSSettlingProbability.Low To enumTLSSettlingProbability.High
                RaiseEvent LambdaZeroProbability(enumTLSSettlingProbability.High - Probability, Probability)
            Next
            RaiseEvent LambdaZeroProgress(enumStatus.eReady)
            m_EngineState = enumEngineState.Idle
        End Sub

        Public Sub FindHeaterSetPoint()
            RaiseEvent NewHeaterCode(enumHeaterCode.Searching, "Searching for the heater set point")
            RaiseEvent NewHeaterCode(enumHeaterCode.SetPointFound, "Heater set point found: " & HEATER_SET_POINT)
        End Sub

        ''' <summary>
        ''' Seconds to sweep the span at the laser's sweep speed, plus settling each point for a
        ''' number of samples at the IF bandwidth.
        ''' </summary>
        Public Function QuickSetup_SWEPT_TimeEstimate(ByVal dWLSpan As Double, ByVal eIFBW As ODASensitivity.eIFBandwidth, ByVal eNumPoints As ODAResolution.eTracePointsSweptMode) As Double
            Return dWLSpan / SWEEP_SPEED_NM_PER_S + eNumPoints * SAMPLES_PER_POINT / eIFBW
        End Function
    End Class

End Namespace
