<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the host stand-in with the add-in in a child process and a HOME of its own, as a user
''' starts it; the automation ends the process it runs in.
''' </summary>
Public Class HostRun
    Public Shared ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(HostRun).Assembly.Location), "..", "..", ".."))
    Public ReadOnly Home As String = Path.Combine(Path.GetTempPath(), "host-run-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Models As String = Path.Combine(Home, "models")
    Public Output As String = ""

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Home, "BradeRia Files", "RFAutomation"))
        Directory.CreateDirectory(Models)
        ' The install-manager-removed state attaches the add-in's handlers without the ribbon, which needs WPF.
        File.WriteAllText(Path.Combine(Home, "BradeRia Files", "RFSettings.ini"), "[CreatedByInstallManager2022]=True" & vbCrLf)
    End Sub

    Public ReadOnly Property TaskFile As String
        Get
            Return Path.Combine(Home, "BradeRia Files", "RFAutomation", "RFAutomationTaskList.txt")
        End Get
    End Property

    Public ReadOnly Property Log As String
        Get
            Dim Logs As String = Path.Combine(Home, "BradeRia Files", "RFAutomation", "Logs")
            Return File.ReadAllText(Path.Combine(Logs, Date.Now.Year & "-" & Date.Now.Month & "_RFAutomationLog.txt"))
        End Get
    End Property

    Public Function Model(ByVal Name As String, ByVal Text As String) As String
        Dim ModelPath As String = Path.Combine(Models, Name)
        Directory.CreateDirectory(Path.GetDirectoryName(ModelPath))
        File.WriteAllText(ModelPath, Text)
        Return ModelPath
    End Function

    ''' <summary>A task line: the columns given, the rest blank, flags 0, and two trailing tabs as RFAutomation rebuilds it.</summary>
    Public Shared Function TaskLine(ByVal ModelName As String, ByVal CentralPath As String, ByVal Tool As String,
                                    Optional ByVal RFFunction As String = "", Optional ByVal FunctionParameters As String = "",
                                    Optional ByVal CSFilePath As String = "", Optional ByVal SyncBeforeClose As String = "0",
                                    Optional ByVal Year As String = "2022", Optional ByVal ProjectGUID As String = "", Optional ByVal ModelGUID As String = "") As String
        Return String.Join(vbTab, {ModelName, CentralPath, Year, ProjectGUID, ModelGUID, Tool, RFFunction, FunctionParameters, CSFilePath, "tester", "0", "", SyncBeforeClose, "0", "", ""})
    End Function

    Public Const Header As String = "ModelName" & vbTab & "CentralPath" & vbTab & "RevitVersion" & vbTab & "ProjectGUID" & vbTab & "ModelGUID" & vbTab & "Tool" & vbTab & "RFFunction" & vbTab & "FunctionParameters" & vbTab & "CSFilePath" & vbTab & "Creator" & vbTab & "OpenDetached" & vbTab & "BIM360CloudRegion" & vbTab & "SyncBeforeClose" & vbTab & "LeaveOpen"

    ''' <summary>Starts the host with the add-in's manifest and the arguments given, and waits for it to end.</summary>
    Public Sub Run(ParamArray Arguments() As String)
        Dim Start As New ProcessStartInfo("mono")
        Start.Arguments = """" & Path.Combine(RepoRoot, "build", "Host", "RevitHost.exe") & """ """ & Path.Combine(RepoRoot, "build", "Addin", "ZenvarexToolsForRevit2022.addin") & """ " & String.Join(" ", Arguments)
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        Start.EnvironmentVariables("HOME") = Home
        Start.EnvironmentVariables("REVITSTUB_USER") = "tester"
        Start.EnvironmentVariables("REVITSTUB_CLOUD") = Path.Combine(Home, "cloud")
        Using Host As Process = Process.Start(Start)
            Output = Host.StandardOutput.ReadToEnd()
            Assert.True(Host.WaitForExit(120000), "the host did not end")
        End Using
    End Sub
End Class
