Option Strict On
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects
Imports Agilent.RALVITRA.Ag86038x.InstrumentObjects.ODACommon

Public Class StatusLog
    Inherits System.Object

    ''' <summary>
    ''' Holds at most MAX_ENTRIES items. Nothing when empty, never a zero-length array.
    ''' </summary>
    Private m_Items() As StatusEntry
    Private Const MAX_ENTRIES As Integer = 2000    'Maximum number of status entries allowed

    Public ReadOnly Property Items() As StatusEntry()
        Get
            ' Returns the live array, not a copy. It is Nothing before the first Add and after
            ' Clear, and Add may replace it with a new array.
            Return m_Items
        End Get
    End Property

    Public Sub Clear()
        m_Items = Nothing
    End Sub

    Public Sub Add(ByVal MessageType As System.Diagnostics.EventLogEntryType, ByVal Summary As String, ByVal Details As String, ByVal AttentionBlink As Boolean, ByVal WindowsEventLog As Boolean)
        Dim TempItem As StatusEntry
        Dim TempItems() As StatusEntry
        Dim TempItems2() As StatusEntry

        Try
            'If there is no message then create the first entry.  If an array has been created than add 1 to the dimension
            If m_Items Is Nothing Then
                ReDim m_Items(0)
            ElseIf m_Items.Length = MAX_ENTRIES - 1 Then     'If the maximum entries has been exceeded then remove the oldest entry from the list
                'Create  a buffer array
                ReDim TempItems(MAX_ENTRIES - 1)

                'Add the status entry to the top of the array
                TempItems(0) = New StatusEntry(EventLogEntryType.Warning, "Maximum Entries Exceeded. Oldest messages displaced by new messages.", "The maximum number of entries is " & MAX_ENTRIES.ToString & ".")

                'Copy all but the first object on the list to the temperary array
                Array.Copy(m_Items, 1, TempItems, 1, m_Items.Length - 1)

                'Set the measurement result object list to the temperary array
                m_Items = TempItems
            ElseIf m_Items.Length > MAX_ENTRIES - 1 Then     'If the maximum entries has been exceeded then remove the oldest entry from the list
                'Create  a buffer array
                'The first log entry must always be the statement added when the maximum number of entries was exceeded
                ReDim TempItems2(MAX_ENTRIES - 1)

                'Replace the first entry with the statement warning which number of entries has been exceeded
                TempItems2(0) = New StatusEntry(EventLogEntryType.Warning, "Maximum Entries Exceeded. Oldest messages displaced by new messages.", "The maximum number of entries is " & MAX_ENTRIES.ToString & ".")

                'Copy all but the first object on the list to the temperary array
                Array.Copy(m_Items, 2, TempItems2, 1, m_Items.Length - 2)

                'Set the measurement result object list to the temperary array
                m_Items = TempItems2
            Else
                'Increase the number of objects in the list
                ReDim Preserve m_Items(UBound(m_Items) + 1)
            End If

            'Create a new status log entry
            TempItem = New StatusEntry(MessageType, Summary, Details)

            'Add the new status log entry to the list
            m_Items(UBound(m_Items)) = TempItem

            'Do not message to the windows event log if this is being processed within the automation control.
            If WindowsEventLog = True Then
                'Also put a copy int the Windows Application Log, so the user can
                'get a history for debugging
                Dim strMessage As String
                strMessage = Summary & vbCrLf & vbCrLf & Details & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf

                System.Diagnostics.EventLog.WriteEntry("Agilent ODA", strMessage, MessageType)
            End If
        Catch ex As ComponentModel.Win32Exception
            Console.WriteLine("Error adding message to the windows event log.  The windows probably needs to be cleared")
        Catch ex As Exception
            Throw New ApplicationException("Error adding entry to the status log.", ex)
        End Try

    End Sub
End Class

<Serializable()> Public Class MeasurementState
    Public MeasurementObj As ODAMeasure
    Public UIState As Object
    ''' <summary>
    ''' The constructor creates the child object so a fresh state never has a Nothing
    ''' MeasurementObj. UIState stays Nothing until assigned.
    ''' </summary>
    Public Sub New()
        MeasurementObj = New ODAMeasure
    End Sub
End Class

<Serializable()> Public Class NormalizationState
    Public NormalizationObj As ODANormal
    Public Sub New()
        NormalizationObj = New ODANormal
    End Sub
End Class

<Serializable()> Public Class CompleteState
    Public NormalizationObj As NormalizationState
    Public MeasurementObj As MeasurementState
    Public UIState As Object
    ''' <summary>
    ''' Both child states are created here. UIState is left Nothing.
    ''' </summary>
    Public Sub New()
        NormalizationObj = New NormalizationState
        MeasurementObj = New MeasurementState
    End Sub
End Class

Public Class NormalizationValidator

    Public Enum eNormalzationState
        eDirty
        eQuestionable
        eClean
    End Enum

    Public Delegate Sub NormalizationStateEventHandler(ByVal State As eNormalzationState)

    Public Event NormalizationState As NormalizationStateEventHandler
    Private m_InstServer As InstrumentServer

    Private m_NormalazationStateFlag As eNormalzationState

    Public Property NormalizationStateFlag() As eNormalzationState
        Get
            Return m_NormalazationStateFlag
        End Get
        Set(ByVal Value As eNormalzationState)
            m_NormalazationStateFlag = Value
        End Set
    End Property

    ''' <summary>
    ''' The flag is set to eDirty first, and every failed check returns early, leaving it dirty.
    ''' Only a full pass ends in eClean, so listeners see eDirty then eClean on success. This
    ''' method never sets eQuestionable.
    ''' </summary>
    Public Sub Validate()
        'This function checks to maks sure normalization is outside of the measurement parameters and adjusts the normalization status if necessary

        'change the normalization state flag to dirty until normalization is valid
        SetNormalizationState(eNormalzationState.eDirty)

        'If the normalization has been set to custom normalization range then check the custom range
        'else check the normalization range.
        If m_InstServer.NormState.NormalizationObj.CustomNormalizationRange Then
            If m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart < m_InstServer.NormState.NormalizationObj.XStart Then
                Return
            End If

            If m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStop > m_InstServer.NormState.NormalizationObj.XStop Then
                Return
            End If
        Else
            If m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStart < m_InstServer.NormState.NormalizationObj.MeasSettingsCopy.XAxisParams.XAxisStart Then
                Return
            End If

            If m_InstServer.MeasState.MeasurementObj.Settings.XAxisParams.XAxisStop > m_InstServer.NormState.NormalizationObj.MeasSettingsCopy.XAxisParams.XAxisStop Then
                Return
            End If
        End If

        'Check that the TLS power level matches the normalization
        If m_InstServer.MeasState.MeasurementObj.Settings.TLSParams.TLSHighPower <> m_InstServer.NormState.NormalizationObj.MeasSettingsCopy.TLSParams.TLSHighPower Then

        Else
            'Check that the RF modulation frequency is within normalization range
            If m_InstServer.MeasState.MeasurementObj.Settings.Resolution.RFModulationFrequency <> m_InstServer.NormState.NormalizationObj.MeasSettingsCopy.Resolution.RFModulationFrequency Then
                Return
            End If

            'Check if Dispersion mode matches 
            If m_InstServer.MeasState.MeasurementObj.Settings.DispersionMode <> m_InstServer.NormState.NormalizationObj.MeasSettingsCopy.DispersionMode Then
                Return
            End If

            'Check if Normalization Data Exists
            Select Case m_InstServer.MeasState.MeasurementObj.Settings.PortMode
                Case ePortsEnabled.BothPortsEnabled
                    If Not (CheckNormDataExists(m_InstServer.NormState.NormalizationObj.Results.Port1)) Or Not CheckNormDataExists(m_InstServer.NormState.NormalizationObj.Results.Port2) Then
                        Return
                    End If
                Case ePortsEnabled.Port1Enabled
                    If Not (CheckNormDataExists(m_InstServer.NormState.NormalizationObj.Results.Port1)) Then
                        Return
                    End If
                Case ePortsEnabled.Port2Enabled
                    If Not (CheckNormDataExists(m_InstServer.NormState.NormalizationObj.Results.Port2)) Then
                        Return
                    End If
            End Select

            'Change the normazation status to clean
            SetNormalizationState(eNormalzationState.eClean)
        End If

    End Sub

    Private Function CheckNormDataExists(ByVal thePort As ODANormPort) As Boolean
        Return InstrumentServer.CheckValidFirstPoint(thePort.Gain.RawData)
    End Function

    Private Sub SetNormalizationState(ByVal State As eNormalzationState)
        'Set the state flag and raise the normalization changed event
        m_NormalazationStateFlag = State
        RaiseEvent NormalizationState(State)
    End Sub

    Public Sub New(ByRef instServer As InstrumentServer)
        ' Validate runs inside the constructor, before any handler can be attached, so its
        ' events reach no listener. The eClean set above is always replaced by Validate's
        ' result. instServer and its NormState and MeasState must not be Nothing.
        MyBase.new()
        m_InstServer = instServer
        m_NormalazationStateFlag = eNormalzationState.eClean
        Validate()
    End Sub

End Class
