' Wraps a measurement engine for UI and COM clients. It owns the measurement and normalization
' state objects, builds the engine around them, and re-raises the engine's and the normalization
' validator's events as its own, reordering some arguments on the way. Engine progress events
' update cached flags (lambda-zero readiness, estimated time, instrument state) that the read-only
' properties report, and a busy continuous swept sweep shifts group-delay traces by a value taken
' from the trace itself. Commands such as Trigger, Abort and Preset pass through to the engine.
' NormPortSettingsConflict compares current settings with the normalization's and drives the
' engine's ClearBothNormPorts flag, AnnounceClearBothNormPortsToStatusLog logs that clearing, and
' LoadAlgoritmSet fills smoothing or curve-fit libraries by reflecting over DLLs in a folder.
Option Explicit On

Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects.ODACommon
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects
Imports Agilent.RALVITRA.Ag86038x.Engine.tstObject
Imports Agilent.RALVITRA.Ag86038x.PostProcessingInterfaces
Imports System.IO
Imports System.Reflection
Imports System.Math
Imports System.Threading
Imports System.Diagnostics
Imports System.Runtime.Serialization.Formatters.Soap
Imports System
Imports System.Runtime.Serialization.Formatters.Binary
Imports Agilent.RALVITRA.Ag86038x.Engine

''' <summary>
''' The constructor creates MeasState, NormState, oMeasEngine and NormalizationValidator, and the
''' command methods dereference them without null checks, so every instance must come from that
''' constructor.
''' </summary>
<Serializable()> Public Class InstrumentServer


    Const ClassId As String = "385380E4-B0DF-42AC-ADD9-FD135C7A8F65"
    Const IterfaceId As String = "130DCFAC-D78C-4900-B667-6E0B76429D5F"
    Const EventsId As String = "260C879D-5668-46C8-B198-48A4E481CFF4"

    Private MeasThread As Thread

    ''' <summary>
    ''' MeasState and NormState are read directly by NormalizationValidator and
    ''' NormPortSettingsConflict, so they must exist before the validator is built.
    ''' </summary>
    Public MeasState As MeasurementState
    Public NormState As NormalizationState

    Public SystemUtility As ODASystem
    ''' <summary>
    ''' Shared by all instances and only incremented, in the constructor; InstanceCount reports how
    ''' many servers this process has constructed.
    ''' </summary>
    Private Shared m_InstanceCount As Integer
    Public WithEvents NormalizationValidator As NormalizationValidator

    Private m_LambdaZero As Boolean
    ''' <summary>
    ''' Starts at 9999999 and stays there until the engine first raises LambdaZeroProbability.
    ''' </summary>
    Private m_EstimatedTimeToLambdaZero As Double = 9999999
    ''' <summary>
    ''' Set to InstrumentInitializing by the constructor, then rewritten by the initialization and
    ''' trigger progress handlers and by Abort.
    ''' </summary>
    Private m_InstrumentState As eInstrumentStatus
    Private m_StatusLogEntries() As StatusEntry
    ''' <summary>
    ''' Filled only through PrivateInsertStatusLogEntry; LogStatus and the engine's status events
    ''' raise NewStatus without storing anything here.
    ''' </summary>
    Private m_StatusLog As New StatusLog

    Public Event InitializationProgress(ByVal eProgress As enumStatus)
    ''' <summary>
    ''' Parameter order here is progress, test type, trigger mode, while the engine's SweepProgress
    ''' handler receives progress, trigger mode, test type; the handler swaps them when re-raising.
    ''' </summary>
    Public Event SweepProgress(ByVal eProgress As enumStatus, ByVal eTestType As enumTestType, ByVal eTriggerMode As enumAcquisitionMode)
    Public Event TriggerProgress(ByVal eProgress As enumStatus, ByVal eTriggerMode As enumAcquisitionMode)
    ''' <summary>
    ''' WithEvents handlers attach when this field is assigned in the constructor, so events the
    ''' engine raises during its own construction are not forwarded.
    ''' </summary>
    Public WithEvents oMeasEngine As Engine.MeasurementEngine
    ''' <summary>
    ''' Rebuilt by LoadAlgoritmSet, keyed by each algorithm's ShortName and holding only instances
    ''' whose Visible is true.
    ''' </summary>
    Public colSmoothLibrary As Collection
    Public colCurveFitLibrary As Collection

#Region "Event Handlers from the Measurement Engine"

    ''' <summary>
    ''' The engine's arguments arrive as type, attention, summary, details, event-log flag and are
    ''' re-raised as type, summary, details, attention, event-log flag to match this class's
    ''' NewStatus signature.
    ''' </summary>
    Private Sub oMeasEngine_NewStatus(ByVal StatusType As System.Diagnostics.EventLogEntryType, ByVal Attention As Boolean, ByVal Summary As String, ByVal Details As String, ByVal EventLog As Boolean) Handles oMeasEngine.NewStatus
        RaiseEvent NewStatus(StatusType, Summary, Details, Attention, EventLog)
    End Sub

    Private Sub oMeasEngine_LambdaZeroProgress(ByVal eProgress As enumStatus) Handles oMeasEngine.LambdaZeroProgress
        ' Only eReady makes LambdaZero true; eBusy and eAbort clear it, and any other status
        ' leaves the last value in place before the event is forwarded.
        Select Case eProgress
            Case enumStatus.eReady
                m_LambdaZero = True
            Case enumStatus.eBusy
                m_LambdaZero = False
            Case enumStatus.eAbort
                m_LambdaZero = False
        End Select
        RaiseEvent LambdaZeroProgress(eProgress)
    End Sub

    Private Sub oMeasEngine_LambdaZeroProbility(ByVal dTimeRemaining As Double, ByVal eProbability As enumTLSSettlingProbability) Handles oMeasEngine.LambdaZeroProbability
        ' Cached so COM clients can poll EstimatedTimeToLambdaZero between events.
        m_EstimatedTimeToLambdaZero = dTimeRemaining
        RaiseEvent LambdaZeroProbability(dTimeRemaining, eProbability)
    End Sub
    Private Sub oMeasEngine_InitializationProgress(ByVal eProgress As enumStatus) Handles oMeasEngine.InitializationProgress
        ' eReady sets InstrumentInitializing and eBusy or eAbort set InstrumentNoTrigger; other
        ' statuses leave m_InstrumentState unchanged.
        Select Case eProgress
            Case enumStatus.eReady
                m_InstrumentState = eInstrumentStatus.InstrumentInitializing
            Case enumStatus.eBusy
                m_InstrumentState = eInstrumentStatus.InstrumentNoTrigger
            Case enumStatus.eAbort
                m_InstrumentState = eInstrumentStatus.InstrumentNoTrigger
        End Select
        RaiseEvent InitializationProgress(eProgress)
    End Sub
    Private Sub oMeasEngine_TriggerProgress(ByVal eProgress As enumStatus, ByVal eTriggerMode As enumAcquisitionMode) Handles oMeasEngine.TriggerProgress
        ' A ready trigger sets InstrumentTriggered; busy or abort set InstrumentNoTrigger, which
        ' is the state Abort tests before marking an abort.
        Select Case eProgress
            Case enumStatus.eReady
                m_InstrumentState = eInstrumentStatus.InstrumentTriggered
            Case enumStatus.eBusy
                m_InstrumentState = eInstrumentStatus.InstrumentNoTrigger
            Case enumStatus.eAbort
                m_InstrumentState = eInstrumentStatus.InstrumentNoTrigger
        End Select
        RaiseEvent TriggerProgress(eProgress, eTriggerMode)
    End Sub
    Private Sub oMeasEngine_SweepProgress(ByVal eProgress As enumStatus, ByVal eTriggerMode As enumAcquisitionMode, ByVal oTestType As enumTestType) Handles oMeasEngine.SweepProgress
        ' Only eBusy does work here; eReady and any other status fall through to the forwarded
        ' event.
        Select Case eProgress
            Case enumStatus.eReady
            Case enumStatus.eBusy
                Dim ePortModeOnCompletion As ePortsEnabled
                ' Group delay is offset only for continuous acquisition of the three swept test
                ' types, on the ports named by the current PortMode; BothPortsEnabled offsets
                ' Port1 then Port2.
                If eTriggerMode = enumAcquisitionMode.CONTINUOUS Then
                    'If forcelambdazero then we could get here if the enginestate changed to Forcelambda..
                    If ((oTestType = enumTestType.SWEPT_IL) Or (oTestType = enumTestType.SWEPT_IL_STANDARD) Or (oTestType = enumTestType.SWEPT_POWERLEVEL)) Then
                        ePortModeOnCompletion = MeasState.MeasurementObj.Settings.PortMode
                        Select Case ePortModeOnCompletion
                            Case ePortsEnabled.BothPortsEnabled
                                OffsetGDTraces(eODAPort.Port1)
                                OffsetGDTraces(eODAPort.Port2)
                            Case ePortsEnabled.Port1Enabled
                                OffsetGDTraces(eODAPort.Port1)
                            Case ePortsEnabled.Port2Enabled
                                OffsetGDTraces(eODAPort.Port2)
                        End Select
                    End If
                End If
        End Select
        ' Raised after any offsetting has run, with test type and trigger mode swapped into this
        ' class's event order.
        RaiseEvent SweepProgress(eProgress, oTestType, eTriggerMode)
    End Sub

    ''' <summary>
    ''' This and the remaining engine handlers re-raise their arguments unchanged and keep no state.
    ''' </summary>
    Private Sub oMeasEngine_NewDataUpdate(ByVal Port1 As structUpdateData, ByVal Port2 As structUpdateData, ByVal eLaserMode As enumLaserMode, ByVal eAcquisitionMode As enumAcquisitionMode) Handles oMeasEngine.NewDataUpdate
        RaiseEvent NewDataUpdate(Port1, Port2, eLaserMode, eAcquisitionMode)
    End Sub

    Private Sub oMeasEngine_NewPowerDriftMonitorData(ByVal Port1 As structUpdateData, ByVal Port2 As structUpdateData) Handles oMeasEngine.NewPowerDriftMonitorData
        RaiseEvent NewPowerDriftMonitorData(Port1, Port2)
    End Sub

    Private Sub oMeasEngine_EstimatedTestTime(ByVal sTestName As String, ByVal tsEstimate As System.TimeSpan) Handles oMeasEngine.EstimatedTestTime
        RaiseEvent EstimatedTestTime(sTestName, tsEstimate)
    End Sub

    Private Sub oMeasEngine_NewHeaterCode(ByVal eHeaterCode As enumHeaterCode, ByVal sDebugMessage As String) Handles oMeasEngine.NewHeaterCode
        RaiseEvent NewHeaterCode(eHeaterCode, sDebugMessage)
    End Sub

#End Region

#Region "Event Handlers from the Normalization Validator"

    ''' <summary>
    ''' Forwards every SetNormalizationState call, so one Validate run that ends clean reaches
    ''' listeners as eDirty followed by eClean.
    ''' </summary>
    Private Sub NormalizationValidator_NormalizationState(ByVal State As NormalizationValidator.eNormalzationState) Handles NormalizationValidator.NormalizationState
        RaiseEvent NormalizationState(State)
    End Sub

#End Region

#Region "Events - raised to local consumers (like the UI) or COM consumers"

    Public Event NormalizationState(ByVal State As NormalizationValidator.eNormalzationState)
    Public Event LambdaZeroProgress(ByVal eProgress As enumStatus)
    Public Event LambdaZeroProbability(ByVal dTimeRemaining As Double, ByVal eProbability As enumTLSSettlingProbability)
    Public Event NewPowerDriftMonitorData(ByVal Port1 As structUpdateData, ByVal Port2 As structUpdateData)
    Public Event NewStatus(ByVal StatusType As System.Diagnostics.EventLogEntryType, ByVal Summary As String, ByVal Details As String, ByVal Attention As Boolean, ByVal EventLog As Boolean)
    Public Event NewHeaterCode(ByVal eHeaterCode As enumHeaterCode, ByVal sDebugMessage As String)
    Public Event NewDataUpdate(ByVal Port1 As structUpdateData, ByVal Port2 As structUpdateData, ByVal eLaserMode As enumLaserMode, ByVal eAcquisitionMode As enumAcquisitionMode)
    Public Event EstimatedTestTime(ByVal sTestName As String, ByVal tsEstimate As System.TimeSpan)

#End Region

#Region "These functions are for ODA COM clients"
    '-------The following COM functions and properties are used by the ODA in COM Client mode"
    '       PLEASE do not change these names.
    Public ReadOnly Property InstanceCount() As Integer
        Get
            Return m_InstanceCount
        End Get
    End Property

    Public ReadOnly Property TestCOM() As String
        Get
            ' Returns the current short time plus " - Success" so a COM client can confirm a round
            ' trip; it touches no instrument state.
            Return DateAndTime.Now.ToShortTimeString & " - Success"
        End Get
    End Property

    Public ReadOnly Property EstimatedTimeToLambdaZero() As Double
        Get
            Return m_EstimatedTimeToLambdaZero
        End Get
    End Property

    Public ReadOnly Property LambdaZero() As Boolean
        Get
            Return m_LambdaZero
        End Get
    End Property

    Public ReadOnly Property InstrumentState() As eInstrumentStatus
        Get
            Return m_InstrumentState
        End Get
    End Property

    Public ReadOnly Property AcquisitionMode() As enumAcquisitionMode
        Get
            ' Read live from the engine on each call, not cached like LambdaZero or
            ' InstrumentState.
            AcquisitionMode = Me.oMeasEngine.AcquisitionMode
        End Get
    End Property

    Public Sub Preset()
        oMeasEngine.Preset()
    End Sub

#Region "Making measurements"

    Public Sub LaserOff()
        ' Same as calling LaserState with KeepOff.
        oMeasEngine.LaserState(enumOnOff.KeepOff)
    End Sub

    Public Sub LaserState(ByVal onOffState As enumOnOff)
        oMeasEngine.LaserState(onOffState)
    End Sub

    Public Sub KillThreads()
        oMeasEngine.KillThreads()
    End Sub

    Public Sub ForceLambdaZero()
        oMeasEngine.ForceLambdaZero()
    End Sub

    Public Sub FindHeaterSetPoint()
        oMeasEngine.FindHeaterSetPoint()
    End Sub

    Public Function QuickSetup_SWEPT_TimeEstimate(ByVal dWLSpan As Double, ByVal eIFBW As ODASensitivity.eIFBandwidth, ByVal eNumPoints As ODAResolution.eTracePointsSweptMode) As Double
        Return oMeasEngine.QuickSetup_SWEPT_TimeEstimate(dWLSpan, eIFBW, eNumPoints)
    End Function

    Public Sub Trigger(ByVal TriggerMode As enumAcquisitionMode)
        'make a copy of the measurement object to the normalization before making the measurement.
        If (TriggerMode = enumAcquisitionMode.SINGLE) Then
            ' Only SINGLE triggers save the settings copy; other modes leave the normalization's
            ' saved copy as it was.
            NormState.NormalizationObj.SaveMeasurementCopy(MeasState.MeasurementObj.Settings)
        End If
        ' Setting the engine's Trigger property to True, with the mode as its argument, is what
        ' starts acquisition.
        oMeasEngine.Trigger(TriggerMode) = True
    End Sub
    Public ReadOnly Property EngineState() As enumEngineState
        Get
            EngineState = oMeasEngine.EngineState
        End Get
    End Property
    Public Sub Abort()
        ' InstrumentAbortTrigger is set only when the state is not already InstrumentNoTrigger, so
        ' aborting while idle keeps InstrumentNoTrigger; a later TriggerProgress eAbort from the
        ' engine sets InstrumentNoTrigger again.
        If m_InstrumentState <> eInstrumentStatus.InstrumentNoTrigger Then
            m_InstrumentState = eInstrumentStatus.InstrumentAbortTrigger
        End If
        oMeasEngine.Abort()
        Console.WriteLine(" InstServer Abort: " & DateAndTime.Now)
    End Sub

#End Region
#Region "Status Logging"
    Public Sub LogStatus(ByVal MessageType As EventLogEntryType, ByVal Summary As String, ByVal Details As String, ByVal AttentionBlink As Boolean, ByVal WindowsEventLog As Boolean)
        ' The caller's thread Name must be exactly "ODA User Interface"; any other thread,
        ' including an unnamed one, gets an exception before anything is raised.
        If Thread.CurrentThread.Name <> "ODA User Interface" Then
            Throw New ApplicationException("LogStatus method of InstServer can only be called from the User Interface Thread")
        End If
        ' Only raises the event; nothing is stored in m_StatusLog here.
        RaiseEvent NewStatus(MessageType, Summary, Details, AttentionBlink, WindowsEventLog)
    End Sub
    Public Sub LogStatus(ByVal Summary As String, ByVal MessageType As EventLogEntryType)
        ' Short form with empty details, no attention blink and no Windows event log entry; the
        ' same thread restriction applies.
        LogStatus(MessageType, Summary, "", False, False)
    End Sub

    Public Sub ClearStatusLog()
        ' After Clear, StatusLogEntries returns Nothing until the next insert; the "Cleared Status
        ' Log" notice is only raised, with no thread check, and is stored only if a listener
        ' inserts it.
        Me.m_StatusLog.Clear()
        RaiseEvent NewStatus(EventLogEntryType.Information, "Cleared Status Log", "", False, False)
    End Sub
    Public Sub PrivateInsertStatusLogEntry(ByVal MessageType As EventLogEntryType, ByVal Summary As String, ByVal Details As String, ByVal AttentionBlink As Boolean, ByVal WindowsEventLog As Boolean)
        ' StatusLog.Add caps the list at 2000 entries, putting a warning entry at index 0 once
        ' trimming starts, and also writes to the Windows event log when WindowsEventLog is True.
        m_StatusLog.Add(MessageType, Summary, Details, AttentionBlink, WindowsEventLog)
    End Sub
    Public ReadOnly Property StatusLogEntries() As StatusEntry()
        Get
            ' Returns the log's own array reference, or Nothing when empty or cleared, so changing
            ' elements in the result changes the log.
            Return m_StatusLog.Items
        End Get
    End Property
#End Region
#End Region

    ' offset group delay by value at center wavelngth.
    Private Sub OffsetGDTraces(ByVal ODAPort As eODAPort)
        ' The offset is one element of the trace, chosen by GDOffsetMode, and it is subtracted in
        ' place from every element of the RawData array, so the chosen point becomes exactly zero;
        ' NoAlteration and unlisted modes return after the null check with no change.
        Try
            Dim dGD() As Double
            Dim i As Integer
            Select Case ODAPort
                Case eODAPort.Port1
                    ' Any error in this method is reported as a status event rather than passed
                    ' to the caller.
                    dGD = Me.MeasState.MeasurementObj.Results.Port1.GD.RawData
                Case eODAPort.Port2
                    dGD = Me.MeasState.MeasurementObj.Results.Port2.GD.RawData
                Case Else
                    Throw New ApplicationException("Invalid Port Specified")
            End Select
            ' Missing GD data is reported as an Information status with the event-log flag set,
            ' not as an error.
            If dGD Is Nothing Then
                RaiseEvent NewStatus(EventLogEntryType.Information, "Failed to offset GD trace: No data for GD trace on Port " & ODAPort.ToString(), "", False, True)
                Exit Sub
            End If
            Dim GDOffset As Double
            Dim DataIndexToPickOffsetFrom As Integer
            Select Case Me.MeasState.MeasurementObj.Settings.Sensitivity.GDOffsetMode
                Case ODASensitivity.eGDOffsetMode.NoAlteration
                    Exit Sub
                Case ODASensitivity.eGDOffsetMode.CenterWavelength
                    ' VB "/" is floating division, so the index is Floor(UBound / 2): 101 points
                    ' give 100 / 2 = 50, and 100 points give 49.5, floored to 49. An empty array
                    ' gives Floor(-0.5) = -1, and the access that follows throws and is reported
                    ' by the Catch.
                    DataIndexToPickOffsetFrom = CInt(Math.Floor((UBound(dGD) / 2)))
                Case ODASensitivity.eGDOffsetMode.MinimumHorizontal
                    ' Min and max modes use the first index holding the extreme value; for {5, 2,
                    ' 8, 2}, MinimumHorizontal offsets by 2 from index 1, giving {3, 0, 6, 0}.
                    DataIndexToPickOffsetFrom = GetIndexOfMinValue(dGD)
                Case ODASensitivity.eGDOffsetMode.MaximumHorizontal
                    DataIndexToPickOffsetFrom = GetIndexOfMaxValue(dGD)
                Case Else
                    Exit Sub
            End Select
            GDOffset = dGD(DataIndexToPickOffsetFrom)
            For i = 0 To UBound(dGD)
                dGD(i) = dGD(i) - GDOffset
            Next
        Catch ex As Exception
            ' Errors go out as an Error status with the attention and event-log flags set and with
            ' source and stack trace as details; the caller never sees the exception.
            RaiseEvent NewStatus(EventLogEntryType.Error, "Failed to offset GD trace: " & ex.Message, ex.Source & vbCrLf & ex.StackTrace, True, True)
        End Try
    End Sub

    Private Function GetIndexOfMaxValue(ByVal Data() As Double) As Integer
        ' A Nothing array fails on Length instead of this check. Strict ">" keeps the first of
        ' equal maxima, so {3, 7, 7, 2} returns 1, and if no element beats negative infinity, as
        ' with all NaN values, the function returns its default of 0.
        If Data.Length = 0 Then Throw New ApplicationException("Can't find a maximum value in a zero length array")

        Dim i As Integer
        Dim CurrMax As Double = Double.NegativeInfinity

        For i = 0 To UBound(Data)
            If Data(i) > CurrMax Then
                GetIndexOfMaxValue = i
                CurrMax = Data(i)
            End If
        Next i
    End Function

    Private Function GetIndexOfMinValue(ByVal Data() As Double) As Integer
        ' Mirrors GetIndexOfMaxValue: strict "<" keeps the first minimum, and an array with no
        ' element below positive infinity, such as all NaN, returns 0.
        If Data.Length = 0 Then Throw New ApplicationException("Can't find a minimum value in a zero length array")

        Dim i As Integer
        Dim CurrMin As Double = Double.PositiveInfinity

        For i = 0 To UBound(Data)
            If Data(i) < CurrMin Then
                GetIndexOfMinValue = i
                CurrMin = Data(i)
            End If
        Next i
    End Function

    'Note: AttemptedNormPortMode is meant to depict the Current state of PortMode but put in a blank normalization state for 
    'OutputConflictReason If True is returned then those will get blanked.
    Public Function NormPortSettingsConflict(ByVal Norm1Exists As Boolean, ByVal Norm2Exists As Boolean, ByVal AttemptedNormPortMode As ePortsEnabled, ByRef OutputConflictReasons As String) As Boolean
        ' The flag is reset first so that only a call reaching the final mismatch branch leaves it
        ' True; the early exits return False without touching OutputConflictReasons, so the
        ' caller's string comes back unchanged.
        oMeasEngine.ClearBothNormPorts = False                          'Sometimes a method gets called twice. If there is no conflict and this stays True than both ports will get unnecessairly cleared.
        If Not Norm1Exists And Not Norm2Exists Then    'Case1: There are no norms at all.
            NormPortSettingsConflict = False
            Exit Function
        Else
            ' Case2: The one that is currently being measured has no norm. Because it has no norm - its measurement settings cannot be incompatible with Norm settings.
            Select Case AttemptedNormPortMode
                ' Both ports enabled never conflicts. With one port enabled, checking continues
                ' only when the other port's norm flag is True: Port1Enabled with Norm2Exists
                ' False returns False, while Port1Enabled with Norm2Exists True goes on to the
                ' comparisons.
                Case ePortsEnabled.BothPortsEnabled
                    NormPortSettingsConflict = False
                    Exit Function
                Case ePortsEnabled.Port1Enabled
                    If Not Norm2Exists Then NormPortSettingsConflict = False : Exit Function
                Case ePortsEnabled.Port2Enabled
                    If Not Norm1Exists Then NormPortSettingsConflict = False : Exit Function
            End Select
        End If

        'Case3: The port currently being measured actually has a norm.
        Dim MeasStng As ODASettings = MeasState.MeasurementObj.Settings
        Dim NormMeasSettings As ODANormal = NormState.NormalizationObj
        ' The reasons string is reset only on this comparing path, and each mismatch appends one
        ' line ending in vbCrLf.
        OutputConflictReasons = ""

        If MeasStng.Sensitivity.IFBandwidth <> NormMeasSettings.MeasSettingsCopy.Sensitivity.IFBandwidth Then _
                OutputConflictReasons &= "IFBW mismatch" & vbCrLf
        If MeasStng.Resolution.RFModulationFrequency <> NormMeasSettings.MeasSettingsCopy.Resolution.RFModulationFrequency Then _
                OutputConflictReasons &= "RF Modulation Frequency mismatch" & vbCrLf
        If MeasStng.TLSParams.TLSHighPower <> NormMeasSettings.MeasSettingsCopy.TLSParams.TLSHighPower Then _
                OutputConflictReasons &= "TLS Power Level mismatch" & vbCrLf

        'Regardless of whether Normalization within custom calibration range is checked on or off, the Custom Calibration range needs to be calculated for all cases.
        Dim CustomStartWavelength As Double = NormMeasSettings.Results.XStart
        Dim CustomStopWavelength As Double = NormMeasSettings.Results.XStop
        Dim CustomIncrementStepped As Double = NormMeasSettings.Results.XIncrement
        Dim CustomTPMode As ODAResolution.eTracePointsSweptMode = NormMeasSettings.Results.TracePointsSweptMode
        Dim ChosenStartWavelength As Double
        Dim ChosenStopWavelength As Double
        Dim ChosenIncrementStepped As Double
        Dim ChosenTPMode As ODAResolution.eTracePointsSweptMode

        If NormMeasSettings.CustomNormalizationRange Then
            ChosenStartWavelength = NormMeasSettings.XStart
            ChosenStopWavelength = NormMeasSettings.XStop
            ChosenIncrementStepped = NormMeasSettings.IncrementSteppedMode
            ChosenTPMode = NormMeasSettings.TracePointsSweptMode
        Else
            ChosenStartWavelength = MeasStng.XAxisParams.XAxisStart
            ChosenStopWavelength = MeasStng.XAxisParams.XAxisStop
            ChosenIncrementStepped = MeasStng.Resolution.IncrementSteppedMode
            ChosenTPMode = MeasStng.Resolution.TracePointsSweptMode
        End If

        'Now compare ranges
        If CustomStartWavelength <> ChosenStartWavelength Then OutputConflictReasons &= "Start Wavelength Range mismatch" & vbCrLf
        If CustomStopWavelength <> ChosenStopWavelength Then OutputConflictReasons &= "Stop Wavelength Range mismatch" & vbCrLf

        'Now compare Resolution.
        If MeasStng.TLSMode <> NormMeasSettings.MeasSettingsCopy.TLSMode Then
            ' A laser-mode mismatch is reported alone. Only when both use the same mode is
            ' resolution compared: EX_FSTEP compares the stepped increment, and any other mode
            ' compares swept trace points.
            OutputConflictReasons &= "Laser mode (stepped vs. swept) mismatch" & vbCrLf
        Else
            If MeasStng.TLSMode = enumLaserMode.EX_FSTEP Then
                If CustomIncrementStepped <> ChosenIncrementStepped Then OutputConflictReasons &= "Wavelength Increment mismatch" & vbCrLf
            Else
                If CustomTPMode <> ChosenTPMode Then OutputConflictReasons &= "Trace Points mismatch" & vbCrLf
            End If
        End If

        'If there were no conflicts then there is no need to change the NormPortSettingsConflict to False (due to the Case2 logic). So exit.
        If OutputConflictReasons = "" Then
            NormPortSettingsConflict = False
            Exit Function
        End If

        'Reaching this point means that NormPortSettingsConflict should be True.
        oMeasEngine.ClearBothNormPorts = True
        ' For example, a measurement whose IFBW differs from the saved normalization settings on a
        ' port being measured returns True with "IFBW mismatch" and leaves ClearBothNormPorts
        ' True.
        NormPortSettingsConflict = True
    End Function

    'Note: This sub is meant to be used along with the OutputConflictReasons returned by NormPortSettingsConflict function
    'Also, ConflictReasons has to be passed in a multiline string by the caller.
    Public Sub AnnounceClearBothNormPortsToStatusLog(ByVal ConflictReasons As String)
        ' Meant to follow a True result from NormPortSettingsConflict in single-port mode, since
        ' both-ports mode throws. Because it logs through LogStatus, it must also run on the "ODA
        ' User Interface" thread.
        Dim MeasuringPort As String
        Dim OtherPort As String
        Select Case MeasState.MeasurementObj.Settings.PortMode
            Case ePortsEnabled.Port1Enabled
                OtherPort = "Port 2"
                MeasuringPort = "Port 1"
            Case ePortsEnabled.Port2Enabled
                OtherPort = "Port 1"
                MeasuringPort = "Port 2"
            Case Else
                Throw New ApplicationException("Unnecessary to call the subroutine: AnnounceClearBothNormPortsToStatusLog when both ports are enabled.")
        End Select
        ' Sets the engine flag here as well, so it is True even when the conflict check was not
        ' run first.
        oMeasEngine.ClearBothNormPorts = True
        Dim strStatusLogString As String = OtherPort & " normalization was cleared due to incompatible settings for " & MeasuringPort & " normalization."
        ' Logged as a Warning with the conflict reasons as details, without attention blink or a
        ' Windows event log entry.
        LogStatus(EventLogEntryType.Warning, strStatusLogString, ConflictReasons, False, False)
    End Sub


    Public Sub New(Optional ByVal EnableHardware As Boolean = True)
        MyBase.New()

        Me.m_LambdaZero = False
        Me.m_InstrumentState = eInstrumentStatus.InstrumentInitializing
        ' Counts constructions across all instances; nothing in this class decrements it.
        m_InstanceCount += 1
        MeasState = New MeasurementState
        NormState = New NormalizationState
        SystemUtility = New ODASystem
        Me.MeasState.MeasurementObj.SimulateSettingsOnly = EnableHardware
        Me.NormState.NormalizationObj.SimulateSettingsOnly = EnableHardware
        Me.MeasState.MeasurementObj.DoSimulateMode()
        Me.NormState.NormalizationObj.DoSimulateMode()
        orefIS = Me
        ' The engine receives the same measurement and normalization objects this class exposes
        ' through MeasState and NormState, plus the hardware flag.
        Me.oMeasEngine = New Agilent.RALVITRA.Ag86038x.Engine.MeasurementEngine(MeasState.MeasurementObj, NormState.NormalizationObj, EnableHardware)
        ' Built last because its constructor calls Validate, which reads MeasState and NormState
        ' through this server. The WithEvents handler attaches only after this assignment, so the
        ' state raised during that first Validate is not forwarded, though NormalizationStateFlag
        ' still holds it.
        Me.NormalizationValidator = New NormalizationValidator(Me)

    End Sub

    ''' <summary>
    ''' Only element 0 is tested, so {NaN, 1.0} is invalid while {1.0, NaN} is valid;
    ''' NormalizationValidator uses this to decide whether a port's normalization gain data exists.
    ''' </summary>
    Public Shared Function CheckValidFirstPoint(ByVal dblArray() As Double) As Boolean

        'if the array is nothing then Return False
        If dblArray Is Nothing Then Return False
        'If nothing (NaN) is passed in the first trace point then that result is not valid
        If dblArray.Length = 0 Then Return False
        If Double.IsNaN(dblArray(0)) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' The result is linear in both SamplesPerPoint and TracePoints, and the six extra points mean
    ''' that zero requested points still cost six points' worth of time.
    ''' </summary>
    Public Shared Function GetEstimatedMeasurementTimeInSeconds(ByVal IFBW_Hz As Double, ByVal SamplesPerPoint As Integer, ByVal TracePoints As Integer) As Double

        'from a battery of test from R&D, it was discovered that the
        'number of samples per trace point has a determinant effect
        'on the amount of time it takes to sample all points
        'the duration to sample the points is:
        Dim numerator As Double
        Dim denominator As Double
        Dim TimeInSeconds As Double
        Dim timepreTripoint As Double
        Dim ExtraTripoint As Double


        'number of smpales per tripoint
        numerator = 30
        'sample rate
        denominator = IFBW_Hz
        ' Time per sample scales with 30 / IFBW_Hz; because this is Double division, an IFBW of 0
        ' gives positive infinity rather than an exception.
        timepreTripoint = 0.02995 * (numerator / denominator)
        'averaging time
        ExtraTripoint = 1.3265

        'number of tripoints
        'the macro will peform 3 additional trace points at sweep start
        'the macro will also perform 3 additional trace points at sweep end
        TracePoints = TracePoints + 6

        ' The caller's TracePoints is unchanged because it is passed ByVal. Example: IFBW 1000 Hz,
        ' 10 samples per point and 100 points give 0.02995 * 30 / 1000 = 0.0008985 s per sample.
        ' That makes (0.0008985 * 10 + 1.3265) * 106, about 141.6 seconds.
        TimeInSeconds = TracePoints * ((timepreTripoint * SamplesPerPoint) + ExtraTripoint)

        Return TimeInSeconds

    End Function

    ''' <summary>
    ''' Chooses which library LoadAlgoritmSet rebuilds and which interface filter it applies.
    ''' </summary>
    Public Enum eAlgorithmSet
        Smooth
        CurveFit
    End Enum

    Public Sub LoadAlgoritmSet(ByVal AlgorithmSet As eAlgorithmSet, ByVal strAlgorithmPath As String)

        Dim asmPPAlgorithm As Assembly
        ''Loop through the directory and attempt to load each DLL in that directory

        'Look for algorithm files and load them.
        Dim colTempAlgorithmLibrary As Collection
        ' The chosen library is replaced with an empty Collection before scanning, so a failed or
        ' empty scan leaves no algorithms from earlier loads.
        Select Case AlgorithmSet
            Case eAlgorithmSet.Smooth
                colSmoothLibrary = New Collection
                colTempAlgorithmLibrary = colSmoothLibrary
            Case eAlgorithmSet.CurveFit
                colCurveFitLibrary = New Collection
                colTempAlgorithmLibrary = colCurveFitLibrary
        End Select
        Try
            Dim cstrFile As String
            ' Scans only the top level of strAlgorithmPath for names ending in ".dll" in any case;
            ' a missing or unreadable folder goes to the outer Catch and is reported as an
            ' Information status with attention blink.
            For Each cstrFile In Directory.GetFileSystemEntries(strAlgorithmPath)
                If cstrFile.ToLower().EndsWith(".dll") Then
                    Try
                        ' A file that fails to load, or whose types cannot all be listed, is
                        ' skipped with a console message, and scanning moves on to the next file.
                        asmPPAlgorithm = Assembly.LoadFrom(cstrFile)
                        Dim typeAlgorithm As Type
                        Dim colAlgorithmTypes() As Type = asmPPAlgorithm.GetTypes()

                        For Each typeAlgorithm In colAlgorithmTypes
                            Try

                                ' Each type is instantiated before its interfaces are checked, so
                                ' any type in these DLLs with a usable constructor runs it even if
                                ' it is not an algorithm; a failure here skips just that type.
                                Dim objAlgorithm As Object = asmPPAlgorithm.CreateInstance(typeAlgorithm.FullName, True)
                                Dim colAlgorithmInterface() As Type
                                If AlgorithmSet = eAlgorithmSet.CurveFit Then
                                    ' FindInterfaces runs the filter on each interface the type
                                    ' implements, and the type counts as an algorithm if any of
                                    ' them matches.
                                    colAlgorithmInterface = typeAlgorithm.FindInterfaces(AddressOf IsCurveFitFilter, "")
                                Else
                                    colAlgorithmInterface = typeAlgorithm.FindInterfaces(AddressOf IsSmoothFilter, "")
                                End If
                                If colAlgorithmInterface.Length > 0 Then
                                    ' Visible and ShortName are read late-bound on Object; a type
                                    ' that lacks them throws and is skipped by the inner Catch.
                                    If CBool(objAlgorithm.Visible) Then
                                        Console.WriteLine("Loading Algorithm: " & typeAlgorithm.Name & " (" & cstrFile & ")")
                                        ' ShortName is the collection key, so a second algorithm
                                        ' with the same ShortName makes Add throw and is skipped
                                        ' by the inner Catch, and the first one loaded wins.
                                        colTempAlgorithmLibrary.Add(objAlgorithm, CStr(objAlgorithm.ShortName), , )
                                    Else
                                        Console.WriteLine("Hiding algorithm: " & objAlgorithm.ShortName & "(" & cstrFile & ")")
                                    End If
                                Else
                                    'Skip types that do not implement the algorithm interface
                                End If
                            Catch ex As Exception
                                'Skip Types that can not be instantiated, typically classes without a default constructor, etc...
                            End Try
                        Next

                    Catch ex As Exception

                        Console.WriteLine("Error: No types found in : " & cstrFile.ToString())

                    End Try
                End If

            Next

        Catch ex As Exception
            RaiseEvent NewStatus(EventLogEntryType.Information, "Error Loading Algorithms from " & strAlgorithmPath, ex.ToString(), True, False)

        End Try

    End Sub
    Public Shared Function IsSmoothFilter(ByVal typeObj As Type, ByVal criteriaObj As Object) As Boolean
        Dim strCheck As String
        strCheck = typeObj.FullName
        ' criteriaObj is a string

        Select Case strCheck
            ' Matches on the interface's full name only, ignoring criteriaObj; a type qualifies if
            ' it implements ISmooth or ISmoothSlider from the PostProcessingInterfaces namespace.
            Case "Agilent.RALVITRA.Ag86038x.PostProcessingInterfaces.ISmoothSlider", "Agilent.RALVITRA.Ag86038x.PostProcessingInterfaces.ISmooth"
                Return True
            Case Else
                Return False
        End Select

    End Function
    Public Shared Function IsCurveFitFilter(ByVal typeObj As Type, ByVal criteriaObj As Object) As Boolean
        Dim strCheck As String
        strCheck = typeObj.FullName
        ' criteriaObj is a string

        Select Case strCheck
            ' Same scheme as IsSmoothFilter, accepting ICurveFit or ICurveFitPolynomial.
            Case "Agilent.RALVITRA.Ag86038x.PostProcessingInterfaces.ICurveFit", "Agilent.RALVITRA.Ag86038x.PostProcessingInterfaces.ICurveFitPolynomial"
                Return True
            Case Else
                Return False
        End Select

    End Function

End Class
