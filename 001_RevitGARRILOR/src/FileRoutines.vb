''' <summary>
''' The automation's file work: its log and its task list.
''' </summary>
Public Module FileRoutines

    ''' <summary>
    ''' Appends the entry as one line to the log, creating the file when it is missing.
    ''' </summary>
    Public Sub WriteorCreateLog(ByVal LogFilePath As String, ByVal LogEntry As String)
        System.IO.File.AppendAllText(LogFilePath, LogEntry & vbCrLf)
    End Sub

    ''' <summary>
    ''' Rewrites the task list without the line or lines equal to LineToRemove.
    ''' </summary>
    Public Sub RemoveLineFromRFAutomationFile(ByVal RFAutomationFilePath As String, ByVal LineToRemove As String)
        If System.IO.File.Exists(RFAutomationFilePath) = False Then Exit Sub
        Dim RemainingLines As New List(Of String)
        For Each TaskLine As String In System.IO.File.ReadAllLines(RFAutomationFilePath)
            If TaskLine <> LineToRemove Then
                RemainingLines.Add(TaskLine)
            End If
        Next
        System.IO.File.WriteAllLines(RFAutomationFilePath, RemainingLines)
    End Sub

End Module
