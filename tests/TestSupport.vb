Module TestSupport

    Public Const TIMEOUT_MS As Integer = 10000

    ''' <summary>
    ''' Runs the call on a thread named as the user interface's, and passes on what it throws.
    ''' </summary>
    Public Sub OnUIThread(ByVal Work As Action)
        Dim Failure As Exception = Nothing
        Dim UIThread As New Thread(Sub()
                                       Try
                                           Work()
                                       Catch ex As Exception
                                           Failure = ex
                                       End Try
                                   End Sub)
        UIThread.Name = "ODA User Interface"
        UIThread.Start()
        UIThread.Join()
        If Failure IsNot Nothing Then Throw Failure
    End Sub

    ''' <summary>
    ''' A path in a new temporary folder.
    ''' </summary>
    Public Function TempPath(ByVal Name As String) As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Folder)
        Return Path.Combine(Folder, Name)
    End Function

End Module
