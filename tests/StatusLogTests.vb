''' <summary>
''' Checks the status log kept by InstrumentServer. LogStatus raises NewStatus only on the UI
''' thread. PrivateInsertStatusLogEntry stores an entry without raising anything. ExportStatusLog
''' writes the entries newest first. The store caps at 2000 entries.
''' </summary>
Public Class StatusLogTests

    <Fact>
    Public Sub LogStatusRaisesNewStatusOnlyOnTheUIThread()
        Dim Server As New InstrumentServer(False)
        Dim Logged As New List(Of String)
        AddHandler Server.NewStatus, Sub(t, s, d, a, e) Logged.Add(String.Join("|", t, s, d, a, e))

        Assert.Throws(Of ApplicationException)(Sub() Server.LogStatus("Off the UI thread", EventLogEntryType.Information))
        ' The short form fills in empty details and False for both flags.
        OnUIThread(Sub() Server.LogStatus(EventLogEntryType.Error, "Sweep failed", "Laser", True, False))
        OnUIThread(Sub() Server.LogStatus("Short form", EventLogEntryType.Warning))

        Assert.Equal({"Error|Sweep failed|Laser|True|False", "Warning|Short form||False|False"}, Logged)
    End Sub

    <Fact>
    Public Sub TheLogKeepsItsEntriesAndExportsThemNewestFirst()
        Dim Server As New InstrumentServer(False)
        Dim Logged As New List(Of String)
        AddHandler Server.NewStatus, Sub(t, s, d, a, e) Logged.Add(s)
        Server.PrivateInsertStatusLogEntry(EventLogEntryType.Information, "First", "", False, False)
        Server.PrivateInsertStatusLogEntry(EventLogEntryType.Warning, "Second" & vbCrLf, "One line", False, False)
        ' These inserts raise no NewStatus, and StatusLogEntries keeps them oldest first with each
        ' summary unchanged.
        Server.PrivateInsertStatusLogEntry(EventLogEntryType.Error, "Third", "Two" & vbCrLf & "lines", False, False)
        Assert.Empty(Logged)
        Assert.Equal({"First", "Second" & vbCrLf, "Third"}, Server.StatusLogEntries.Select(Function(e) e.Summary))

        Dim LogFile As String = TempPath("status.log")
        Server.SystemUtility.ExportStatusLog(LogFile, "1.2.3")

        Dim Lines() As String = File.ReadAllLines(LogFile)
        Assert.Equal("Agilent Optical Dispersion Analyzer Status Log", Lines(0))
        Assert.Contains("ODA Software Version: 1.2.3", Lines)
        ' Entry 0001 is the newest. Multi-line details go on their own lines after "DETAILS:",
        ' one-line details stay on that line, empty ones read "(No Details)", and the trailing
        ' CRLF of "Second" is not written. With a closing blank line, the first entry takes seven
        ' lines and the others five each.
        Dim At As Integer = Array.FindIndex(Lines, Function(l) l.StartsWith("ENTRY 0001: "))
        Assert.Equal({"TYPE: Error", "SUMMARY: Third", "DETAILS:", "Two", "lines", ""}, Lines.Skip(At + 1).Take(6))
        Assert.StartsWith("ENTRY 0002: ", Lines(At + 7))
        Assert.Equal({"TYPE: Warning", "SUMMARY: Second", "DETAILS: One line", ""}, Lines.Skip(At + 8).Take(4))
        Assert.Equal({"TYPE: Information", "SUMMARY: First", "DETAILS: (No Details)", ""}, Lines.Skip(At + 13).Take(4))

        Server.ClearStatusLog()
        ' Clearing leaves StatusLogEntries as Nothing rather than an empty array, and the clear
        ' itself is logged.
        Assert.Null(Server.StatusLogEntries)
        Assert.Equal({"Cleared Status Log"}, Logged)
    End Sub

    <Fact>
    Public Sub TheLogHoldsAtMost2000EntriesBehindAWarning()
        Dim Server As New InstrumentServer(False)
        ' After 2001 inserts the first slot holds a warning, followed by entries "3" to "2001": 1
        ' + 1999 = 2000, so the two oldest are gone.
        For i As Integer = 1 To 2001
            Server.PrivateInsertStatusLogEntry(EventLogEntryType.Information, i.ToString, "", False, False)
        Next
        Dim Entries() As StatusEntry = Server.StatusLogEntries
        Assert.Equal(2000, Entries.Length)
        Assert.Equal(EventLogEntryType.Warning, Entries(0).MessageType)
        Assert.StartsWith("Maximum Entries Exceeded.", Entries(0).Summary)
        Assert.Equal("3", Entries(1).Summary)
        Assert.Equal("2001", Entries(1999).Summary)
    End Sub

End Class
