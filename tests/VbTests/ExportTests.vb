''' <summary>
''' Checks the RVT/NWC export two ways. ExportTaskTests runs six export task lines through the
''' add-in in a host process, then reads the copies, NWC files, log and task file.
''' ExportFormRuleTests builds ExportForm in process on a temporary Main.rvt with two links, and
''' sets its controls before each RunExportTask call. Model files are plain text lines, so a copy's
''' text shows which links, views and CAD links survived.
''' </summary>
Public Class ExportTaskTests

    ''' <summary>
    ''' The doubled braces make String.Format emit the literal view name {3D}, while {0} takes the
    ''' models folder.
    ''' </summary>
    Private Const MainModel As String = "Link=LinkA.rvt|{0}/LinkA.rvt" & vbLf & "Link=LinkB.rvt|{0}/LinkB.rvt" & vbLf & "View3D={{3D}}" & vbLf & "View3D=Coordination" & vbLf & "CADLink=Site.dwg" & vbLf

    <Fact>
    Public Sub ExportTasksWriteTheCopiesAndFilesTheirParametersAsk()
        Dim Run As New HostRun()
        Dim Main As String = Run.Model("Main.rvt", String.Format(MainModel, Run.Models))
        Run.Model("LinkA.rvt", "View3D={3D}" & vbLf & "CADLink=A.dwg" & vbLf)
        Run.Model("LinkB.rvt", "Data=b" & vbLf)
        Dim Backup As String = Path.Combine(Run.Home, "backup")
        ' The first two lines carry no parameters and malformed ones. The asserts below show what
        ' the third asks for: RVT copies of Main and its links, with the links in a Links
        ' subfolder and CAD links removed. The fourth asks for NWC files of {3D} and Coordination
        ' only. The last two aim at an unwritable folder and a short parameter list.
        Dim Lines() As String = {
            HostRun.TaskLine("Main", Main, "RVT/NWC Export"),
            HostRun.TaskLine("Main", Main, "RVT/NWC Export", FunctionParameters:="""1,,1"),
            HostRun.TaskLine("Main", Main, "RVT/NWC Export", FunctionParameters:="1,[ALL],1,1,1,Links,0,1,1,0,,0," & Backup),
            HostRun.TaskLine("Main", Main, "RVT/NWC Export", FunctionParameters:="1,,0,0,0,,1,0,0,1,""{3D},Coordination"",1," & Path.Combine(Run.Home, "nwc")),
            HostRun.TaskLine("Main", Main, "RVT/NWC Export", FunctionParameters:="1,,1,0,0,,0,1,1,0,,0,/proc/unwritable"),
            HostRun.TaskLine("Main", Main, "RVT/NWC Export", FunctionParameters:="1,,1,0,0,,0,1," & Path.Combine(Run.Home, "short"))}
        File.WriteAllLines(Run.TaskFile, Lines)

        Run.Run()

        ' Everything after the LinkB line is the copy's remainder: both views survive and Site.dwg
        ' is gone.
        Assert.Equal("View3D={3D}" & vbLf & "View3D=Coordination" & vbLf, File.ReadAllText(Path.Combine(Backup, "Main.rvt")).Split({"Link=LinkB.rvt|" & Run.Models & "/LinkB.rvt" & vbLf}, StringSplitOptions.None)(1))
        ' LinkA lands in the Links subfolder and has lost its A.dwg CAD link.
        Assert.Equal("View3D={3D}" & vbLf, File.ReadAllText(Path.Combine(Backup, "Links", "LinkA.rvt")))
        Assert.True(File.Exists(Path.Combine(Backup, "Links", "LinkB.rvt")))
        Dim View3DFile As String = File.ReadAllText(Path.Combine(Run.Home, "nwc", "Main_{3D}.nwc"))
        Assert.Contains("Scope=View" & vbLf & "Coordinates=Internal" & vbLf & "ExportLinks=True" & vbLf & "DivideFileIntoLevels=True" & vbLf & "View={3D}", View3DFile.Replace(vbCrLf, vbLf))
        Assert.True(File.Exists(Path.Combine(Run.Home, "nwc", "Main_Coordination.nwc")))
        ' Only the two view files, so there is neither a whole-model NWC nor an RVT copy.
        Assert.Equal(2, Directory.GetFiles(Path.Combine(Run.Home, "nwc")).Length)
        Dim Log As String = Run.Log
        ' The reason is the model name, a colon and the exception message, as ExportModel builds
        ' it.
        Assert.Contains("[Revit 2022: TASK ERROR]" & vbTab & "Main: ", Log)
        ' Splitting on the marker and subtracting one counts its occurrences, so the empty,
        ' malformed and short lines log no task error.
        Assert.Equal(1, Log.Split({"TASK ERROR"}, StringSplitOptions.None).Length - 1)
        ' ExportModel creates its folder first, so the missing folder shows no export ran for the
        ' short line.
        Assert.False(Directory.Exists(Path.Combine(Run.Home, "short")))
        ' Every line is removed, the failed one too.
        Assert.Empty(File.ReadAllLines(Run.TaskFile))
    End Sub

End Class

Public Class ExportFormRuleTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every Fact gets its own folder, files and
    ''' form.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "export-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Form As ExportForm

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "LinkA.rvt"), "CADLink=A.dwg" & vbLf)
        File.WriteAllText(Path.Combine(Folder, "LinkB.rvt"), "Data=b" & vbLf)
        Dim Main As String = Path.Combine(Folder, "Main.rvt")
        File.WriteAllText(Main, "Link=LinkA.rvt|" & Folder & "/LinkA.rvt" & vbLf & "Link=LinkB.rvt|" & Folder & "/LinkB.rvt" & vbLf & "View3D={3D}" & vbLf & "View3D=Coordination" & vbLf & "CADLink=Site.dwg" & vbLf)
        Dim UiApp As New UIApplication(New Autodesk.Revit.ApplicationServices.Application())
        UiApp.OpenAndActivateDocument(Main)
        ' Main is not workshared and stores no folder yet, so the folder of Main.rvt becomes the
        ' save location.
        Form = New ExportForm(UiApp, "RFProjects")
    End Sub

    <Fact>
    Public Sub FormListsLinksAndViewsAndSavesToTheSharedFilesFolder()
        Assert.Equal({"LinkA.rvt", "LinkB.rvt"}, Form.LinksCheckedListBox.Items.Cast(Of String)())
        Assert.Equal({"{3D}", "Coordination"}, Form.ViewNamesCheckedListBox.Items.Cast(Of String)())
        Assert.Equal(Folder, Form.SaveLocationComboBox.Text)
    End Sub

    <Fact>
    Public Sub LinksGoToTheSubfolderOnlyWhenAskedAndCadLinksAreRemovedOnlyWhenAsked()
        Form.CurrentModelCheckBox.Checked = False
        Form.LinksCheckedListBox.SetItemChecked(0, True)
        ' The subfolder name is set but its check box is not, so LinkA goes straight into out with
        ' its CAD link kept.
        Form.SaveLocationComboBox.Text = Path.Combine(Folder, "out")
        Form.LinkSubfolderTextBox.Text = "Links"
        Assert.Equal("", Form.RunExportTask())
        Assert.Contains("CADLink=A.dwg", File.ReadAllText(Path.Combine(Folder, "out", "LinkA.rvt")))

        Form.CreateLinksSubfolderCheckBox.Checked = True
        Form.RemoveCADLinksCheckBox.Checked = True
        ' Now links go to out\Links, and a transaction deletes every import instance before the
        ' copy is saved.
        Assert.Equal("", Form.RunExportTask())
        Assert.DoesNotContain("CADLink", File.ReadAllText(Path.Combine(Folder, "out", "Links", "LinkA.rvt")))
        Assert.False(File.Exists(Path.Combine(Folder, "out", "LinkB.rvt")))
    End Sub

    <Fact>
    Public Sub WholeProjectIsOneNwcAndSelectedViewsOneEachWithoutRvt()
        Form.ExportRVTCheckBox.Checked = False
        Form.ExportNWCCheckBox.Checked = True
        Form.SaveLocationComboBox.Text = Path.Combine(Folder, "whole")
        Assert.Equal("", Form.RunExportTask())
        ' Whole project is the scope when no other is chosen, giving one file named by the
        ' document title.
        Assert.Equal({"Main.nwc"}, Directory.GetFiles(Path.Combine(Folder, "whole")).Select(Function(f) Path.GetFileName(f)))
        Assert.Contains("Scope=Model", File.ReadAllText(Path.Combine(Folder, "whole", "Main.nwc")))

        Form.SelectedViewsRadioButton.Checked = True
        Form.ViewNamesCheckedListBox.SetItemChecked(1, True)
        Form.SaveLocationComboBox.Text = Path.Combine(Folder, "views")
        Assert.Equal("", Form.RunExportTask())
        ' Only the checked view is exported, named model, underscore, view.
        Assert.Equal({"Main_Coordination.nwc"}, Directory.GetFiles(Path.Combine(Folder, "views")).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub EachFailedModelGivesItsReason()
        Form.LinksCheckedListBox.SetItemChecked(1, True)
        ' With its file gone, opening LinkB throws. Its reason starts with the name without
        ' extension, while Main is still saved.
        File.Delete(Path.Combine(Folder, "LinkB.rvt"))
        Form.SaveLocationComboBox.Text = Path.Combine(Folder, "fail")
        Dim Errors() As String = Form.RunExportTask().Split({"; "}, StringSplitOptions.None)
        Assert.Single(Errors)
        Assert.StartsWith("LinkB: ", Errors(0))
        Assert.True(File.Exists(Path.Combine(Folder, "fail", "Main.rvt")))

        Form.SaveLocationComboBox.Text = "/proc/unwritable"
        ' Creating the folder fails for both checked models, giving two reasons joined by "; ".
        Assert.Equal(2, Form.RunExportTask().Split({"; "}, StringSplitOptions.None).Length)
    End Sub

End Class
