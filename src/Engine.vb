Namespace Global.Agilent.RALVITRA.Ag86038x.Engine

    ''' <summary>
    ''' Only forwards the message to ApplicationException; no inner exception is attached, so any
    ''' cause has to be carried in the message text.
    ''' </summary>
    Public Class ODA_FileIOException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Program treats a SweepProgress event carrying eReady as the end of its single measurement;
    ''' eBusy and eAbort leave its wait running until its timeout.
    ''' </summary>
    Public Enum enumStatus
        eReady
        eBusy
        eAbort
    End Enum

    Public Enum enumTestType
        SWEPT_IL
        SWEPT_IL_STANDARD
        SWEPT_POWERLEVEL
        STEPPED_GD
    End Enum

    Public Enum enumAcquisitionMode
        ''' <summary>
        ''' Bracketed because Single is a Visual Basic keyword; callers still write
        ''' enumAcquisitionMode.SINGLE.
        ''' </summary>
        [SINGLE]
        CONTINUOUS
    End Enum

    Public Enum enumLaserMode
        EX_SWEPT
        EX_FSTEP
    End Enum

    Public Enum enumOnOff
        KeepOff
        KeepOn
    End Enum

    Public Enum enumEngineState
        Idle
        Measuring
        ForcingLambdaZero
    End Enum

    Public Enum enumTLSSettlingProbability
        Low
        Medium
        High
    End Enum

    Public Enum enumHeaterCode
        Searching
        SetPointFound
    End Enum

    ''' <summary>
    ''' One port's latest sweep.
    ''' </summary>
    Public Structure structUpdateData
        Public GD() As Double
        Public Gain() As Double
    End Structure

End Namespace
