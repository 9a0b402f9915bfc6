''' <summary>
''' Checks the task-list automation. RFAutomationRunTests writes a task file with a header, runs the
''' add-in in a host process, and reads back the host output, the month's log and the rewritten task
''' file. RFAutomationRuleTests calls single steps in process: the workset marker parsing through
''' reflection, task-line removal and the stored shared-files folder.
''' </summary>
Public Class RFAutomationRunTests

    <Fact>
    Public Sub AutomationStartRunsEachModelsTasksLogsThemAndRemovesTheirLines()
        Dim Run As New HostRun()
        ' The dialog and the warning must be suppressed and logged rather than stop the run.
        Dim Plain As String = Run.Model("Plain.rvt", "View3D={3D}" & vbLf & "Dialog=Saved in an older version." & vbLf & "Warning=Walls overlap." & vbLf)
        ' This is a workshared central, so the run opens a local copy named with the tester user
        ' and synchronizes it.
        Dim Tower As String = Run.Model("Tower.rvt", "Workshared=1" & vbLf & "Central=1" & vbLf)
        ' Relative to the models folder, this lands in the cloud folder the host run uses, under
        ' the project and model GUIDs of the Cloud line.
        Run.Model(Path.Combine("..", "cloud", "11111111-2222-3333-4444-555555555555", "66666666-7777-8888-9999-000000000000.rvt"), "Workshared=1" & vbLf & "Central=1" & vbLf)
        ' The script writes its first argument and the active document's title, so the trace
        ' proves which model was active when it ran.
        Dim Script As String = Run.Model("trace.cs", "using Autodesk.Revit.UI; public class BradeRiaAutomation { public void Execute(string what, UIApplication uiapp) { System.IO.File.WriteAllText(""" & Path.Combine(Run.Home, "trace.txt") & """, what + "" "" + uiapp.ActiveUIDocument.Document.Title); } }")
        ' A 2021 line is neither run nor logged by this run, and stays in the file.
        Dim OtherYear As String = HostRun.TaskLine("Plain", Plain, "Open", Year:="2021")
        ' The two Tower lines share one model, so it opens once with the first line's
        ' [WorksetsClosed]. The Missing path has no file.
        Dim Lines() As String = {
            HostRun.Header,
            HostRun.TaskLine("Plain", Plain, "Run C# Code", CSFilePath:=Script, SyncBeforeClose:="1"),
            HostRun.TaskLine("Plain", Plain, "Open"),
            HostRun.TaskLine("Tower", Tower, "Open", RFFunction:="[WorksetsClosed]", SyncBeforeClose:="1"),
            HostRun.TaskLine("Cloud", "", "Open", ProjectGUID:="11111111-2222-3333-4444-555555555555", ModelGUID:="66666666-7777-8888-9999-000000000000"),
            HostRun.TaskLine("Missing", Path.Combine(Run.Models, "Missing.rvt"), "Open"),
            OtherYear,
            HostRun.TaskLine("Tower", Tower, "Display Clashes")}
        File.WriteAllLines(Run.TaskFile, Lines)

        Run.Run()

        Assert.Contains("Window 'RF Automation'", Run.Output)
        Assert.Equal("Built Plain", File.ReadAllText(Path.Combine(Run.Home, "trace.txt")))
        ' [WorksetsClosed] closes all worksets, and the central is not detached.
        Assert.Contains("Opened " & Run.Home & "\Tower_tester.rvt (detach: DoNotDetach, worksets: CloseAllWorksets)", Run.Output)
        Assert.Contains("Synchronized " & Run.Home & "\Tower_tester.rvt with central " & Tower, Run.Output)
        ' With no central path, the model is found from its project and model GUIDs.
        Assert.Contains("Opened Cloud://11111111-2222-3333-4444-555555555555/66666666-7777-8888-9999-000000000000.rvt", Run.Output)
        ' The run has no main window, as under the task scheduler, so no message box waits for a click.
        Assert.DoesNotContain("Message box '2022Bridge'", Run.Output)
        Dim Log As String = Run.Log
        Assert.Contains("[SUPPRESS DIALOG]" & vbTab & "Saved in an older version.", Log)
        Assert.Contains("[SUPPRESS ERROR]" & vbTab & "Walls overlap.", Log)
        ' A missing file logs a task error, yet its line still logs start and completion and is
        ' removed.
        Assert.Contains("[Revit 2022: TASK ERROR]" & vbTab & "Model path not valid: " & Path.Combine(Run.Models, "Missing.rvt"), Log)
        For Each TaskLine As String In Lines.Skip(1).Where(Function(l) l <> OtherYear)
            Assert.Contains("[Revit 2022: STARTING TASK]" & vbTab & TaskLine, Log)
            Assert.Contains("[Revit 2022: COMPLETED TASK]" & vbTab & TaskLine, Log)
        Next
        ' Only the header and the other version's line remain.
        Assert.Equal({HostRun.Header, OtherYear}, File.ReadAllLines(Run.TaskFile))
    End Sub

    <Fact>
    Public Sub TaskLinesAreParsedWithDefaultsAndGroupedIntoModels()
        Dim Run As New HostRun()
        Dim Plain As String = Run.Model("Plain.rvt", "Data=1" & vbLf)
        Dim Copy As String = Run.Model(Path.Combine("copy", "Plain.rvt"), "Data=2" & vbLf)
        ' This line has only three columns, so the rest must take their defaults.
        Dim ShortLine As String = "Plain" & vbTab & Plain & vbTab & "2022"
        ' It names the same model as the short line, but has True rather than 1 as the sync flag,
        ' and a last-viewed workset marker.
        Dim TrueFlag As String = String.Join(vbTab, {"Plain", Plain, "2022", "", "", "Open", "[WorksetsLastViewed]", "", "", "", "0", "", "True", "0", "", ""})
        File.WriteAllLines(Run.TaskFile, {HostRun.Header, ShortLine, HostRun.TaskLine("Plain", Plain, "Open", RFFunction:="[WorksetsClosed]"), TrueFlag, HostRun.TaskLine("Plain", Copy, "Open")})

        Run.Run()

        ' One open for the three lines of one model, with the first line's worksets; another path is another model.
        Assert.Equal(1, Run.Output.Split({"Opened " & Plain & " "}, StringSplitOptions.None).Length - 1)
        ' The short line has no marker, so status All opens every workset although later lines ask
        ' otherwise.
        Assert.Contains("Opened " & Plain & " (detach: DoNotDetach, worksets: OpenAllWorksets)", Run.Output)
        Assert.Contains("Opened " & Copy, Run.Output)
        Dim Log As String = Run.Log
        ' The header line is skipped, not run.
        Assert.DoesNotContain("TASK]" & vbTab & "ModelName", Log)
        ' Missing columns keep their defaults and "True" counts as set, so both rebuild differently and stay in the file.
        Assert.Contains("[Revit 2022: COMPLETED TASK]" & vbTab & String.Join(vbTab, {"Plain", Plain, "2022", "", "", "", "", "", "", "", "0", "", "0", "0", "", ""}), Log)
        Assert.Contains("[Revit 2022: COMPLETED TASK]" & vbTab & TrueFlag.Replace(vbTab & "True" & vbTab, vbTab & "1" & vbTab), Log)
        Assert.Contains("Saved " & Plain, Run.Output)
        ' Lines built by TaskLine already equal their rebuilt form, so they are removed.
        Assert.Equal({HostRun.Header, ShortLine, TrueFlag}, File.ReadAllLines(Run.TaskFile))
    End Sub

End Class

Public Class RFAutomationRuleTests

    ''' <summary>
    ''' Reflection reaches the private instance method GetRFAutomationModelFromTask, with a task
    ''' whose other fields stay Nothing.
    ''' </summary>
    Private Shared Function WorksetStatus(ByVal RFFunction As String) As String
        Dim Task As New RFAutomationTask With {.RFFunction = RFFunction, .CentralPath = "", .ModelName = "", .RevitVersion = "2022"}
        Dim Method As Reflection.MethodInfo = GetType(RFAutomation).GetMethod("GetRFAutomationModelFromTask", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CType(Method.Invoke(New RFAutomation(), {Task}), RFAutomationModel).WorksetStatus
    End Function

    <Fact>
    Public Sub WorksetMarkersChooseWhichWorksetsOpen()
        Assert.Equal("All", WorksetStatus(""))
        ' The marker may sit anywhere in RFFunction, and with both markers closed wins.
        Assert.Equal("None", WorksetStatus("Export [WorksetsClosed]"))
        Assert.Equal("LastViewed", WorksetStatus("[WorksetsLastViewed]"))
        Assert.Equal("None", WorksetStatus("[WorksetsLastViewed][WorksetsClosed]"))
    End Sub

    <Fact>
    Public Sub RemovingATaskRewritesTheFileWithoutEveryEqualLine()
        Dim TaskFile As String = Path.GetTempFileName()
        ' There are two exact matches, plus a done without tabs that differs and stays, as the
        ' header does.
        File.WriteAllLines(TaskFile, {"header", "done" & vbTab & vbTab, "kept", "done" & vbTab & vbTab, "done"})
        FileRoutines.RemoveLineFromRFAutomationFile(TaskFile, "done" & vbTab & vbTab)
        Assert.Equal({"header", "kept", "done"}, File.ReadAllLines(TaskFile))
    End Sub

    <Fact>
    Public Sub SharedFilesFolderIsStoredOnceFromTheCentralAndThenRead()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "shared-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "central"))
        Dim Central As String = Path.Combine(Folder, "central", "Tower.rvt")
        File.WriteAllText(Central, "Workshared=1" & vbLf & "Central=1" & vbLf)
        Dim Local As String = Path.Combine(Folder, "Tower_me.rvt")
        ' The local is created from the central, so the folder must come from the central path,
        ' not from the local's own folder.
        WorksharingUtils.CreateNewLocal(ModelPathUtils.ConvertUserVisiblePathToModelPath(Central), ModelPathUtils.ConvertUserVisiblePathToModelPath(Local))
        Dim App As New Autodesk.Revit.ApplicationServices.Application()
        Dim Doc As Document = App.OpenDocumentFile(Local)

        Assert.Equal(Path.Combine(Folder, "central"), New GeneralTools().GetOrSetCentralSharedFilesFolderPath(Doc))
        Doc.Save()
        ' Saving writes the stored field into the local file, where the next lines edit it.
        Assert.Contains("|RFSharedFilesPath|" & Path.Combine(Folder, "central"), File.ReadAllText(Local))

        File.WriteAllText(Local, File.ReadAllText(Local).Replace(Path.Combine(Folder, "central"), "/projects/tower"))
        ' A fresh application reads the edited value back, so a stored folder wins over the
        ' central's.
        Assert.Equal("/projects/tower", New GeneralTools().GetOrSetCentralSharedFilesFolderPath(New Autodesk.Revit.ApplicationServices.Application().OpenDocumentFile(Local)))

        Dim Plain As String = Path.Combine(Folder, "Plain.rvt")
        File.WriteAllText(Plain, "Data=1" & vbLf)
        ' A model that is not workshared falls back to its own folder.
        Assert.Equal(Folder, New GeneralTools().GetOrSetCentralSharedFilesFolderPath(App.OpenDocumentFile(Plain)))
    End Sub

End Class
