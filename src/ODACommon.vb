Namespace Global.Agilent.RALVITRA.Ag86038x.InstrumentObjects.ODACommon

    ''' <summary>
    ''' One status log entry, stamped with the time it was created.
    ''' </summary>
    <Serializable()> Public Class StatusEntry
        ''' <summary>
        ''' Filled from DateTime.Now when the entry is constructed, so it records the local time of
        ''' creation, not the time a log is later exported.
        ''' </summary>
        Public TimeStamp As DateTime
        Public MessageType As EventLogEntryType
        Public Summary As String
        Public Detail As String

        Public Sub New(ByVal MessageType As EventLogEntryType, ByVal Summary As String, ByVal Detail As String)
            Me.TimeStamp = DateTime.Now
            Me.MessageType = MessageType
            Me.Summary = Summary
            Me.Detail = Detail
        End Sub
    End Class

    ''' <summary>
    ''' ODAMeasure.DoSimulateMode empties the port not named here, and
    ''' NormalizationValidator.Validate checks normalization data only for the enabled ports.
    ''' </summary>
    Public Enum ePortsEnabled
        Port1Enabled
        Port2Enabled
        BothPortsEnabled
    End Enum

    Public Enum eODAPort
        Port1
        Port2
    End Enum

    ''' <summary>
    ''' ODABaseResults.TakeSettings builds the grid from the trace-point count only for GDCDSwept;
    ''' both stepped modes use IncrementSteppedMode.
    ''' </summary>
    Public Enum eDispersionMode
        GDCDSwept
        GDCDStepped
        GDCDDGDPDLStepped
    End Enum

    Public Enum eMeasurementType
        None
        GD
        CD
        Gain
        PMD
        PDL
        Length
    End Enum

    Public Enum ePortNumber
        Port1
        Port2
    End Enum

    Public Enum eInstrumentStatus
        InstrumentInitializing
        InstrumentNoTrigger
        InstrumentTriggered
        InstrumentAbortTrigger
    End Enum

End Namespace
