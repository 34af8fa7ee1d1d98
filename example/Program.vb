''' <summary>
''' Starts the instrument server in simulation, takes one measurement and writes the CSV export,
''' the state file and the status log into the folder given as the only argument.
''' </summary>
Module Program

    Private WithEvents Server As InstrumentServer
    Private ReadOnly MeasurementDone As New ManualResetEvent(False)

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 1 Then
            Console.WriteLine("Usage: dotnet run --project example -- <folder>")
            Return 1
        End If
        ' The status log takes entries from the user interface's thread only.
        Thread.CurrentThread.Name = "ODA User Interface"
        Server = New InstrumentServer(False)

        Server.Trigger(enumAcquisitionMode.SINGLE)
        If Not MeasurementDone.WaitOne(30000) Then
            Console.WriteLine("The measurement did not finish.")
            Return 1
        End If
        Server.LogStatus("Example measurement done", EventLogEntryType.Information)

        Dim Folder As String = Path.GetFullPath(args(0))
        Directory.CreateDirectory(Folder)
        Dim CsvFile As String = Path.Combine(Folder, "measurement.csv")
        Dim StateFile As String = Path.Combine(Folder, "state.oda")
        Dim LogFile As String = Path.Combine(Folder, "status.log")
        Server.SystemUtility.ExportCSV(CsvFile, True, True, False, False, 1)
        Server.SystemUtility.SaveBinary(StateFile, False)
        Server.SystemUtility.ExportStatusLog(LogFile, GetType(InstrumentServer).Assembly.GetName().Version.ToString)
        For Each Written As String In {CsvFile, StateFile, LogFile}
            Console.WriteLine("Wrote " & Written)
        Next
        Return 0
    End Function

    ' As a user interface does: every status goes into the status log.
    Private Sub Server_NewStatus(ByVal StatusType As EventLogEntryType, ByVal Summary As String, ByVal Details As String, ByVal Attention As Boolean, ByVal EventLog As Boolean) Handles Server.NewStatus
        Server.PrivateInsertStatusLogEntry(StatusType, Summary, Details, Attention, EventLog)
    End Sub

    Private Sub Server_SweepProgress(ByVal eProgress As enumStatus, ByVal eTestType As enumTestType, ByVal eTriggerMode As enumAcquisitionMode) Handles Server.SweepProgress
        If eProgress = enumStatus.eReady Then MeasurementDone.Set()
    End Sub

End Module
