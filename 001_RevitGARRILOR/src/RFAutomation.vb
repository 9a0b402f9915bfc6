' Runs an unattended batch of Revit jobs read from a tab-separated task file under My Documents.
' Execute parses each line into an RFAutomationTask and installs dialog and failure handlers.
' RunAllRFAutomationTasks then groups the tasks for the running Revit version into distinct
' models, opens them one after another and calls RunAllTasksForModel, which runs each matching
' task's tool, optionally syncs, and removes the task's line from the file. Execute then
' relinquishes and closes documents and ends Revit. Revit stays running only in a session with a
' main window where a task for this version asked to leave it open. Every step writes to one
' monthly log file whose path each method rebuilds the same way.
#Region "Namespaces"
Imports System.IO

Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports Autodesk.Revit.DB.Events
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Events
Imports System.Windows.Forms


#End Region

''' <summary>
''' Reads the task list from Documents\BradeRia Files\RFAutomation and opens each distinct model once
''' for this Revit version. It runs that model's tasks and removes each attempted task from the
''' file. Then it relinquishes and closes models and ends Revit, unless a task asked to leave it
''' open.
''' </summary>
Public Class RFAutomation

#Region "Statements"
    Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' PostMessage only queues the message and returns at once, so Execute can post WM_CLOSE to
    ''' Revit's main window and carry on without waiting for Revit to handle it.
    ''' </summary>
    Private Declare Auto Function PostMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As IntPtr) As IntPtr

    ''' <summary>
    ''' Win32 close message, converted to Integer when posted; it asks the target window to close as
    ''' if its close button were pressed.
    ''' </summary>
    Private Shared WM_CLOSE As UInteger = &H10
#End Region

#Region "Variables"
    'Private Variables
    Private _hWndRevit As IntPtr = IntPtr.Zero
#End Region

#Region "Properties"
    'Public Properties

    'Private Properties
    Private ReadOnly Property RevitWndHandle() As IntPtr
        Get
            ' Get the Revit process Handle
            If _hWndRevit = IntPtr.Zero Then
                ' The handle is cached only once it is non-zero. Process.MainWindowHandle is zero
                ' when the process has no main window, so in such a session every read of this
                ' property queries the process again.
                Dim p As Process = Process.GetCurrentProcess()
                _hWndRevit = p.MainWindowHandle
            End If

            Return _hWndRevit
        End Get
    End Property
#End Region

#Region "Functions Called By Login Form"
    'Friend Functions
    'Public Functions
    'Private Functions
    Public Function Execute(ByVal uiapp As UIApplication) As Result
        'Get process details
        Dim MyDocumentsPath As String = Nothing
        ' Every log line written by this class goes to the same file under My Documents, and each
        ' method recomputes the identical path instead of sharing it.
        MyDocumentsPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim strRFOutputFolder As String = MyDocumentsPath & "\BradeRia Files\RFAutomation\Logs\"
        ' CreateDirectory also creates any missing parent folders and does nothing when the folder
        ' already exists, so this is harmless on every run.
        My.Computer.FileSystem.CreateDirectory(strRFOutputFolder)
        ' One log per month: for month 3 the name is '<year>-3_RFAutomationLog.txt', since Month
        ' is not zero-padded, so entries from every run in that month accumulate in one file.
        Dim strLogFilePath As String = strRFOutputFolder & Date.Now.Year.ToString & "-" & Date.Now.Month.ToString & "_RFAutomationLog.txt"
        'Check whether session is triggered from task scheduler to run even if not logged on; if so, revit may not have a visible window so have to close programatically, so flag it.
        Dim TaskSchedulerInvocationFlag As Boolean = False
        ' A zero handle prints as '0', so the flag is set exactly when Revit has no main window;
        ' it later makes the run end with Kill whatever the tasks asked.
        If RevitWndHandle.ToString = "0" Then
            TaskSchedulerInvocationFlag = True
        End If

        'Add a status for whether a task wants Revit left open at the end
        Dim CloseRevitAtEnd As Boolean = False

        ' Any exception escaping parsing, model opening or task running lands in the outer Catch,
        ' which logs it and abandons the remaining models; the closing logic after End Try still
        ' runs.
        Try


            'Get list of automation tasks from RFAutomationTaskList.txt
            Dim RFAutomationFilePath As String = MyDocumentsPath & "\BradeRia Files\RFAutomation\RFAutomationTaskList.txt"

            Dim ListOfAllRFAutomationTasks As New List(Of RFAutomationTask)
            ListOfAllRFAutomationTasks.Clear()

            ' Without the task file no handlers are installed and nothing runs, but the shutdown
            ' code after this block still ends Revit because CloseRevitAtEnd stays False.
            If System.IO.File.Exists(RFAutomationFilePath) Then
                Dim strRFAutomationTaskList() As String = System.IO.File.ReadAllLines(RFAutomationFilePath)
                ' Each line is one task; columns are split on tabs and read by position, so a
                ' short line leaves its trailing fields at the defaults declared below. For
                ' example, a line with only a name, a path and a version gives three fields, no
                ' tool and all flags False.
                For Each RFAutomationTaskLine As String In strRFAutomationTaskList
                    'Process each line
                    Dim RFAutomationTaskLineItems() As String = RFAutomationTaskLine.Split(vbTab)
                    'Parameters pulled from the RFAutomationTaskList.txt file
                    Dim ModelName As String = ""
                    Dim CentralPath As String = ""
                    Dim RevitVersion As String = ""
                    Dim ProjectGUID As String = ""
                    Dim ModelGUID As String = ""
                    Dim Tool As String = ""
                    Dim RFFunction As String = ""
                    Dim FunctionParameters As String = ""
                    Dim CSFilePath As String = ""
                    Dim Creator As String = ""
                    Dim OpenDetached As Boolean = False
                    Dim BIM360CloudRegion As String = ""
                    Dim SyncBeforeClose As Boolean = False
                    Dim LeaveOpen As Boolean = False

                    ' Any line that throws while being read is dropped without logging, and
                    ' parsing carries on with the next line.
                    Try
                        ModelName = RFAutomationTaskLineItems(0)
                        If RFAutomationTaskLineItems.Length > 1 Then
                            CentralPath = RFAutomationTaskLineItems(1)
                        End If
                        If RFAutomationTaskLineItems.Length > 2 Then
                            RevitVersion = RFAutomationTaskLineItems(2)
                        End If
                        If RFAutomationTaskLineItems.Length > 3 Then
                            ProjectGUID = RFAutomationTaskLineItems(3)
                        End If
                        If RFAutomationTaskLineItems.Length > 4 Then
                            ModelGUID = RFAutomationTaskLineItems(4)
                        End If
                        If RFAutomationTaskLineItems.Length > 5 Then
                            Tool = RFAutomationTaskLineItems(5)
                        End If
                        If RFAutomationTaskLineItems.Length > 6 Then
                            RFFunction = RFAutomationTaskLineItems(6)
                        End If
                        If RFAutomationTaskLineItems.Length > 7 Then
                            FunctionParameters = RFAutomationTaskLineItems(7)
                        End If
                        If RFAutomationTaskLineItems.Length > 8 Then
                            CSFilePath = RFAutomationTaskLineItems(8)
                        End If
                        If RFAutomationTaskLineItems.Length > 9 Then
                            Creator = RFAutomationTaskLineItems(9)
                        End If
                        If RFAutomationTaskLineItems.Length > 10 Then 'Check if opening detached
                            ' Flag columns count as set only for the exact text '1' or 'True';
                            ' '0', a blank column or any other text leaves the flag False.
                            Select Case RFAutomationTaskLineItems(10)
                                Case "1", "True"
                                    OpenDetached = True
                            End Select
                        End If
                        If RFAutomationTaskLineItems.Length > 11 Then 'Check BIM360CloudRegion
                            BIM360CloudRegion = RFAutomationTaskLineItems(11)
                        End If
                        If RFAutomationTaskLineItems.Length > 12 Then 'Check if syncing before exit
                            Select Case RFAutomationTaskLineItems(12)
                                Case "1", "True"
                                    SyncBeforeClose = True
                            End Select
                        End If
                        If RFAutomationTaskLineItems.Length > 13 Then 'Check if leaving open
                            Select Case RFAutomationTaskLineItems(13)
                                Case "1", "True"
                                    LeaveOpen = True
                                    ' Despite its name, CloseRevitAtEnd being True keeps Revit
                                    ' open. It is set only for a task targeting the running
                                    ' version, so a LeaveOpen task written for another Revit
                                    ' version does not change this session's shutdown.
                                    If RevitVersion = uiapp.Application.VersionNumber Then
                                        CloseRevitAtEnd = True
                                    End If
                            End Select
                        End If

                        ' The header row is recognised only by its first column reading
                        ' 'ModelName'; any line whose model name is exactly that is skipped the
                        ' same way.
                        If ModelName <> "ModelName" Then 'Checks whether this is the line with variable names as headers
                            Dim CurrentRFAutomationTask As New RFAutomationTask
                            CurrentRFAutomationTask.ModelName = ModelName
                            CurrentRFAutomationTask.CentralPath = CentralPath
                            CurrentRFAutomationTask.RevitVersion = RevitVersion
                            CurrentRFAutomationTask.ProjectGUID = ProjectGUID
                            CurrentRFAutomationTask.ModelGUID = ModelGUID
                            CurrentRFAutomationTask.Tool = Tool
                            CurrentRFAutomationTask.RFFunction = RFFunction
                            CurrentRFAutomationTask.FunctionParameters = FunctionParameters
                            CurrentRFAutomationTask.CSFilePath = CSFilePath
                            CurrentRFAutomationTask.Creator = Creator
                            CurrentRFAutomationTask.OpenDetached = OpenDetached
                            CurrentRFAutomationTask.BIM360CloudRegion = BIM360CloudRegion
                            CurrentRFAutomationTask.SyncBeforeClose = SyncBeforeClose
                            CurrentRFAutomationTask.LeaveOpen = LeaveOpen
                            'Add to list of Automation Tasks
                            ListOfAllRFAutomationTasks.Add(CurrentRFAutomationTask)
                        End If
                    Catch ex As Exception

                    End Try
                Next

                'Add Dialog Handler to suppress popups
                AddHandler uiapp.DialogBoxShowing, AddressOf AppDialogShowingHandler
                'Add failure processor to suppress errors
                AddHandler uiapp.Application.FailuresProcessing, AddressOf Application_FailuresProcessing
                Dim ListOfAllErrors As New List(Of String)
                ' Only tasks whose version equals the running Revit's VersionNumber are run; lines
                ' for other versions stay in the task file for a session of that version.
                ListOfAllErrors = RunAllRFAutomationTasks(uiapp, ListOfAllRFAutomationTasks)

                ' The documents are closed and Revit is shut down here only when no task for this
                ' version asked to stay open.
                If CloseRevitAtEnd = False Then
                    'Relinquish and close all open models, then close Revit
                    Try
                        ' RelinquishOptions(True) covers every kind of borrowed element and
                        ' workset, so each closed model gives up all ownership it holds.
                        Dim relinquishOptions As New RelinquishOptions(True)
                        For Each OpenDoc As Document In uiapp.Application.Documents
                            Try
                                If OpenDoc.IsLinked = False Then
                                    ' The active document is skipped because Revit will not close
                                    ' the active document; it is only relinquished below and goes
                                    ' away with the process. Linked documents are left to their
                                    ' host.
                                    If OpenDoc.PathName <> uiapp.ActiveUIDocument.Document.PathName Then
                                        If OpenDoc.IsWorkshared = True Then
                                            Try
                                                WorksharingUtils.RelinquishOwnership(OpenDoc, relinquishOptions, Nothing)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        ' Close(False) discards unsaved changes, so anything a
                                        ' task wanted kept had to be synced or saved earlier
                                        ' through SyncBeforeClose.
                                        OpenDoc.Close(False)
                                        System.Threading.Thread.Sleep(1000)
                                    End If
                                End If
                            Catch ex As Exception
                                ' Errors whose message contains 'referenced object' are left out
                                ' of the log; every other error is recorded and the loop moves on
                                ' to the next document.
                                If Not ex.Message.Contains("referenced object") Then
                                    FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": RELINQUISH ERROR]" & vbTab & ex.Message)
                                End If
                            End Try
                        Next

                        ' The last model opened is still active, so its worksets and elements are
                        ' released here instead of in the loop above.
                        If uiapp.ActiveUIDocument.Document.IsWorkshared = True Then
                            Try
                                WorksharingUtils.RelinquishOwnership(uiapp.ActiveUIDocument.Document, relinquishOptions, Nothing)
                            Catch ex As Exception
                                If Not ex.Message.Contains("referenced object") Then
                                    FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": RELINQUISH ERROR]" & vbTab & ex.Message)
                                End If
                            End Try
                        End If
                        System.Threading.Thread.Sleep(1000)
                        ' WM_CLOSE is posted only when Revit has a main window to receive it; the
                        ' process is killed further below in either case.
                        If RevitWndHandle.ToString <> "0" Then
                            PostMessage(RevitWndHandle, CInt(WM_CLOSE), CInt(IntPtr.Zero), IntPtr.Zero)
                        End If
                    Catch ex As Exception
                        FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": ERROR CLOSING REVIT]" & vbTab & ex.Message)
                    End Try
                End If

                'Remove Dialog Handler to suppress popups
                RemoveHandler uiapp.DialogBoxShowing, AddressOf AppDialogShowingHandler
                'Remove failure processor to suppress errors
                RemoveHandler uiapp.Application.FailuresProcessing, AddressOf Application_FailuresProcessing
            End If
        Catch ex As Exception
            FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": ERROR RUNNING AUTOMATION]" & vbTab & ex.Message)
            ' The handlers must not outlive the run, as Revit may stay open after it.
            RemoveHandler uiapp.DialogBoxShowing, AddressOf AppDialogShowingHandler
            RemoveHandler uiapp.Application.FailuresProcessing, AddressOf Application_FailuresProcessing
        End Try


        ' In a windowless session the process is always killed, even when a task asked to leave
        ' Revit open; that case only gets a log line first.
        If TaskSchedulerInvocationFlag = True Then
            'Close Revit since it was launched in the background for the task scheduler version
            Try
                Dim currentProcess As Process = Process.GetCurrentProcess
                If currentProcess IsNot Nothing Then
                    If CloseRevitAtEnd = True Then
                        FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": " & "INITIATING REVIT CLOSE SINCE IT WAS INITIATED AS A BACKGROUND PROCESS BY THE TASK SCHEDULER OPTION TO RUN EVEN IF LOGGED OFF]" & vbTab & "")
                    End If
                    currentProcess.Kill()
                End If
            Catch ex As Exception
                FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": ERROR CLOSING REVIT]" & vbTab & ex.Message.ToString)
            End Try
        Else
            'Display txt files containing all errors
            Dim psi As New System.Diagnostics.ProcessStartInfo
            'Use ShellExecute
            psi.UseShellExecute = True
            'Set path to txt file containing errors
            psi.FileName = strLogFilePath
            'Open text file with errors; a run that logged nothing has no file to show
            If System.IO.File.Exists(strLogFilePath) Then Process.Start(psi)
            'Close Revit unless a task asked to leave it open
            If CloseRevitAtEnd = False Then
                Try
                    'Close Revit
                    Dim currentProcess As Process = Process.GetCurrentProcess
                    If currentProcess IsNot Nothing Then
                        ' Kill ends Revit at once without prompting, whether or not the WM_CLOSE
                        ' posted earlier has been handled yet.
                        currentProcess.Kill()
                    End If
                Catch ex As Exception

                End Try
            End If
        End If

        Return Result.Succeeded
    End Function

    ''' <summary>
    ''' Builds the distinct model list for the running version, then opens each model in turn and
    ''' runs its tasks. Open options, worksets and LeaveOpen come from the first task that
    ''' introduced a model, since later tasks for the same model are not added again. The error list
    ''' it returns is also written to the log as each error occurs.
    ''' </summary>
    Private Function RunAllRFAutomationTasks(ByVal uiapp As UIApplication, ByVal ListOfAllRFAutomationTasks As List(Of RFAutomationTask)) As List(Of String)
        Dim ListOfAllErrors As New List(Of String)
        Dim anyErrorsAtStartUp As Object = False
        Dim MyDocumentsPath As String = Nothing
        MyDocumentsPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim strRFOutputFolder As String = MyDocumentsPath & "\BradeRia Files\RFAutomation\Logs\"
        My.Computer.FileSystem.CreateDirectory(strRFOutputFolder)
        Dim strLogFilePath As String = strRFOutputFolder & Date.Now.Year.ToString & "-" & Date.Now.Month.ToString & "_RFAutomationLog.txt"

        'Make list of all unique models appearing in list of tasks
        Dim ListOfAllRFAutomationModels As New List(Of RFAutomationModel)
        ListOfAllRFAutomationModels.Clear()
        For Each Task As RFAutomationTask In ListOfAllRFAutomationTasks
            ' Tasks for other Revit versions never produce a model in this session, so they are
            ' neither run nor removed from the file.
            If Task.RevitVersion = uiapp.Application.VersionNumber Then
                Dim RFAutomationModel As RFAutomationModel = GetRFAutomationModelFromTask(Task)
                Dim ModelAlreadyAdded As Boolean = False
                For Each Model As RFAutomationModel In ListOfAllRFAutomationModels
                    ' Two tasks with the same path, both GUIDs, name and version give one model. A
                    ' second task that differs only in OpenDetached or LeaveOpen still merges, so
                    ' the first task's flags decide how the model opens.
                    If Model.CentralPath = RFAutomationModel.CentralPath And Model.ModelGUID = RFAutomationModel.ModelGUID And Model.ModelName = RFAutomationModel.ModelName And Model.ProjectGUID = RFAutomationModel.ProjectGUID And Model.RevitVersion = RFAutomationModel.RevitVersion Then
                        'This model has already been added to list, so don't add
                        ModelAlreadyAdded = True
                        Exit For
                    End If
                Next
                If ModelAlreadyAdded = False Then
                    ListOfAllRFAutomationModels.Add(RFAutomationModel)
                End If

            End If
        Next

        ' PreviousModel trails one step behind: each model is closed only after the next one has
        ' been opened and activated, because the active document cannot be closed. The last model
        ' stays open for Execute's shutdown.
        Dim PreviousModel As Document = Nothing
        For Each RFAutomationModel As RFAutomationModel In ListOfAllRFAutomationModels
            Dim CurrentDoc As Document = Nothing
            Dim ModelOptions As New OpenOptions
            ' DetachAndPreserveWorksets opens a copy cut off from its central file, which is why
            ' RunAllTasksForModel refuses to sync a detached model.
            If RFAutomationModel.OpenDetached = True Then
                ModelOptions.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets
            Else
                ModelOptions.DetachFromCentralOption = DetachFromCentralOption.DoNotDetach
            End If
            ' All worksets open by default; the RFFunction tags read in
            ' GetRFAutomationModelFromTask switch this to all closed or to the last viewed set.
            Dim DocSetting As New WorksetConfiguration(WorksetConfigurationOption.OpenAllWorksets)
            'Check for which worksets type to open
            If RFAutomationModel.WorksetStatus = "None" Then
                DocSetting = New WorksetConfiguration(WorksetConfigurationOption.CloseAllWorksets)
            ElseIf RFAutomationModel.WorksetStatus = "LastViewed" Then
                DocSetting = New WorksetConfiguration(WorksetConfigurationOption.OpenLastViewed)
            End If
            ModelOptions.SetOpenWorksetsConfiguration(DocSetting)

            Dim uidoc As UIDocument = Nothing

            ' A cloud model needs both GUIDs; with either one blank, the central path is treated
            ' as a file on disk instead.
            If RFAutomationModel.ProjectGUID <> "" And RFAutomationModel.ModelGUID <> "" Then
                'Open this model up as a cloud model
                Dim DocumentGuid As Guid = New Guid(RFAutomationModel.ProjectGUID)
                Dim ModelGuid As Guid = New Guid(RFAutomationModel.ModelGUID)
                ' A blank region column falls back to the US cloud region.
                Dim CloudRegion As String = ModelPathUtils.CloudRegionUS
                If RFAutomationModel.ModelGUID <> "" Then
                    CloudRegion = RFAutomationModel.BIM360CloudRegion
                    If CloudRegion = "" Then
                        CloudRegion = ModelPathUtils.CloudRegionUS
                    End If
                End If
                Dim ModelPath As ModelPath = ModelPathUtils.ConvertCloudGUIDsToCloudPath(CloudRegion, DocumentGuid, ModelGuid)
                Dim openOptions As IOpenFromCloudCallback = New DefaultOpenFromCloudCallback()
                ' OpenAndActivateDocument makes this model the active one, which is what later
                ' allows the previous model to be closed.
                uidoc = uiapp.OpenAndActivateDocument(ModelPath, ModelOptions, False, openOptions)
            Else
                'Try opening this as a stand-alone file since it's not BIM360
                If System.IO.File.Exists(RFAutomationModel.CentralPath) Then
                    Dim ModelPath As ModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(RFAutomationModel.CentralPath)
                    'If it's a central model, create a new local copy of it and open that instead.
                    Try 'Check if file is a central file
                        ' If reading the file header or creating the local fails, the error is
                        ' logged and the central path itself is opened instead, because ModelPath
                        ' is only replaced after CreateNewLocal succeeds.
                        Dim CurrentInfo As BasicFileInfo = BasicFileInfo.Extract(RFAutomationModel.CentralPath)
                        If CurrentInfo.IsCentral = True Then
                            'file is a central model
                            Dim rvtfilenameOnly As String = Path.GetFileName(RFAutomationModel.CentralPath)
                            ' Drops the last four characters, the extension: 'Tower.rvt' becomes
                            ' 'Tower', and with user name 'user1' the local becomes '<My
                            ' Documents>\Tower_user1.rvt'.
                            rvtfilenameOnly = rvtfilenameOnly.Substring(0, rvtfilenameOnly.Length - 4)
                            Dim LocalFileNameSuffix As String = "_" & uiapp.Application.Username & ".rvt"
                            'Check the filename
                            Dim LocalModelFileName As String = MyDocumentsPath & "\" & rvtfilenameOnly & LocalFileNameSuffix
                            Dim LocalModelPath As ModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(LocalModelFileName)
                            ' An existing local with that name is deleted first, so CreateNewLocal
                            ' starts from a fresh copy of central instead of a stale local.
                            If System.IO.File.Exists(LocalModelFileName) Then
                                'Delete the file since it's already there. Surround with try in case other users have it open
                                Try
                                    System.IO.File.Delete(LocalModelFileName)
                                Catch ex As Exception
                                    LocalModelPath = ModelPath
                                End Try
                            End If

                            'Create New local
                            WorksharingUtils.CreateNewLocal(ModelPath, LocalModelPath)
                            ' From here on the new local, not the central file, is what gets
                            ' opened.
                            ModelPath = LocalModelPath
                        End If
                    Catch ex As Exception
                        Dim ErrorMsg As String = "[Revit " & uiapp.Application.VersionNumber & ": " & "TASK ERROR]" & vbTab & "Unable to create new local of: " & RFAutomationModel.CentralPath & " ERROR TEXT: " & ex.Message
                        ListOfAllErrors.Add(ErrorMsg)
                        FileRoutines.WriteorCreateLog(strLogFilePath, ErrorMsg)
                    End Try
                    uidoc = uiapp.OpenAndActivateDocument(ModelPath, ModelOptions, False)
                Else
                    'Add error message to list
                    Dim ErrorMsg As String = "[Revit " & uiapp.Application.VersionNumber & ": " & "TASK ERROR]" & vbTab & "Model path not valid: " & RFAutomationModel.CentralPath
                    ' A missing file is logged and no model opens, yet its tasks are still passed
                    ' to RunAllTasksForModel with no document, which only logs them and strikes
                    ' them from the task file.
                    ListOfAllErrors.Add(ErrorMsg)
                    FileRoutines.WriteorCreateLog(strLogFilePath, ErrorMsg)
                    anyErrorsAtStartUp = True
                End If
            End If

            ' uidoc stays Nothing only when the file path was missing; CurrentDoc is then Nothing
            ' and RunAllTasksForModel skips every tool and sync.
            If uidoc IsNot Nothing Then CurrentDoc = uidoc.Document

            'Set flag to indicate there was an attempt to open the model.
            anyErrorsAtStartUp = True

            'Run all functions in the List of tasks associated with this model here
            RunAllTasksForModel(uiapp, CurrentDoc, RFAutomationModel, ListOfAllRFAutomationTasks)
            'Close Previous model
            If PreviousModel IsNot Nothing Then
                ' By now the current model is active, so the previous one may be closed; if Close
                ' throws, PreviousModel keeps its value and the next pass tries it again.
                Try
                    PreviousModel.Close(False)
                    PreviousModel = Nothing
                Catch ex As Exception

                End Try
            End If
            ' A LeaveOpen model is never handed to PreviousModel, so this loop never closes it.
            If RFAutomationModel.LeaveOpen = False Then
                'Don't close the document yet; it is closed after the next model has been opened.
                PreviousModel = CurrentDoc
            End If

        Next

        Return ListOfAllErrors

    End Function

    ''' <summary>
    ''' Scans the whole task list for tasks whose five identity fields match the opened model and
    ''' runs them in file order. Each matched task is logged as started, its tool runs only if the
    ''' model opened, then it may be synced. It is logged as completed and its line removed from the
    ''' task file even when nothing could run.
    ''' </summary>
    Private Sub RunAllTasksForModel(ByVal uiapp As UIApplication, ByVal CurrentModel As Document, ByVal CurrentRFAutomationModel As RFAutomationModel, ByVal ListOfAllRFAutomationTasks As List(Of RFAutomationTask))
        Dim MyDocumentsPath As String = Nothing
        MyDocumentsPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim strRFOutputFolder As String = MyDocumentsPath & "\BradeRia Files\RFAutomation\Logs\"
        My.Computer.FileSystem.CreateDirectory(strRFOutputFolder)
        Dim strLogFilePath As String = strRFOutputFolder & Date.Now.Year.ToString & "-" & Date.Now.Month.ToString & "_RFAutomationLog.txt"
        For Each Task As RFAutomationTask In ListOfAllRFAutomationTasks
            Dim RFAutomationModel As RFAutomationModel = GetRFAutomationModelFromTask(Task)
            ' Matching uses the same five fields as the grouping in RunAllRFAutomationTasks, so
            ' every task that formed this model is found again here.
            If RFAutomationModel.CentralPath = CurrentRFAutomationModel.CentralPath And RFAutomationModel.ModelGUID = CurrentRFAutomationModel.ModelGUID And RFAutomationModel.ModelName = CurrentRFAutomationModel.ModelName And RFAutomationModel.ProjectGUID = CurrentRFAutomationModel.ProjectGUID And RFAutomationModel.RevitVersion = CurrentRFAutomationModel.RevitVersion Then
                'This is the current model, so we should run this task on it
                Dim SyncValue As String
                Dim LeaveOpen As String
                Dim OpenDetached As String
                ' Flags are written back as '1' or '0', so a task whose column read 'True' is
                ' rebuilt with '1' in that place.
                If Task.SyncBeforeClose = True Then
                    SyncValue = "1"
                Else
                    SyncValue = "0"
                End If
                If Task.LeaveOpen = False Then
                    LeaveOpen = "0"
                Else
                    LeaveOpen = "1"
                End If
                If Task.OpenDetached = True Then
                    OpenDetached = "1"
                Else
                    OpenDetached = "0"
                End If

                ' Rebuilds the task in the file's column order: fourteen tab-separated fields
                ' followed by two extra tabs. The same string serves as the log detail and as the
                ' text handed to RemoveLineFromRFAutomationFile.
                Dim ModelDetails As String = Task.ModelName & vbTab & Task.CentralPath & vbTab & Task.RevitVersion & vbTab & Task.ProjectGUID _
                    & vbTab & Task.ModelGUID & vbTab & Task.Tool & vbTab & Task.RFFunction & vbTab & Task.FunctionParameters _
                    & vbTab & Task.CSFilePath & vbTab & Task.Creator & vbTab & OpenDetached & vbTab & Task.BIM360CloudRegion _
                    & vbTab & SyncValue & vbTab & LeaveOpen & vbTab & vbTab
                FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": " & "STARTING TASK]" & vbTab & ModelDetails)

                ' When the model failed to open, neither the tool nor the sync runs, but the task
                ' is still logged and removed below.
                If CurrentModel IsNot Nothing Then 'Run tasks for this model.
                    'Try to run any relevant tasks
                    If Task.Tool = "RVT/NWC Export" Then
                        'Initiate RF Export Code
                        Dim RFExportCurrentModel As String = ""
                        Dim RFExportLinkedModels As String = ""
                        Dim RFExportRevit As String = ""
                        Dim RFRemoveCADLinks As String = ""
                        Dim RFSubfolderState As String = ""
                        Dim RFSubfolderValue As String = ""
                        Dim RFNWC As String = ""
                        Dim RFSharedCoords As String = ""
                        Dim RFWholeProject As String = ""
                        Dim RFAutoSplit As String = ""
                        Dim RFSelectedViewList As String = ""
                        Dim RFIncludeNWCLinks As String = ""
                        Dim RFSaveLocation As String = ""

                        ' TextFieldParser splits FunctionParameters on commas while honouring
                        ' quotes, so a list field can carry its own commas. For example,
                        ' '1,"LinkA,LinkB",1,...' yields 'LinkA,LinkB' as the second field, which
                        ' is split again further down.
                        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(New StringReader(Task.FunctionParameters))
                            MyReader.Delimiters = New String() {","}
                            MyReader.HasFieldsEnclosedInQuotes = True
                            Dim currentRow As String()

                            ' Fields in order are current model, linked models, RVT, remove CAD
                            ' links, subfolder on, subfolder name and NWC. Then come shared
                            ' coordinates, whole project, auto split, view list, include NWC links
                            ' and save location. With fewer than 13 fields, an empty column or a
                            ' malformed row, nothing is exported and nothing is logged.
                            Try
                                currentRow = MyReader.ReadFields
                            Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                                currentRow = Nothing
                            End Try
                            'Prevent error on read line
                            If currentRow IsNot Nothing AndAlso currentRow.Length > 12 Then
                                RFExportCurrentModel = currentRow(0)
                                RFExportLinkedModels = currentRow(1)
                                RFExportRevit = currentRow(2)
                                RFRemoveCADLinks = currentRow(3)
                                RFSubfolderState = currentRow(4)
                                RFSubfolderValue = currentRow(5)
                                RFNWC = currentRow(6)
                                RFSharedCoords = currentRow(7)
                                RFWholeProject = currentRow(8)
                                RFAutoSplit = currentRow(9)
                                RFSelectedViewList = currentRow(10)
                                RFIncludeNWCLinks = currentRow(11)
                                RFSaveLocation = currentRow(12)

                                ' The export form is driven in code: each parsed field sets one of
                                ' its controls, and RunExportTask then exports with those
                                ' settings.
                                Dim RFExportForm As ExportForm = New ExportForm(uiapp, "RFProjects")

                                ' Only '0' clears this option; any other value, blank included,
                                ' turns it on. The RVT export, shared coordinates and whole
                                ' project fields follow the same rule.
                                If RFExportCurrentModel = "0" Then
                                    RFExportForm.CurrentModelCheckBox.Checked = False
                                Else
                                    RFExportForm.CurrentModelCheckBox.Checked = True
                                End If
                                'Select the links, which need to be processed to select the index to send in.
                                For i As Integer = 0 To RFExportForm.LinksCheckedListBox.Items.Count - 1
                                    RFExportForm.LinksCheckedListBox.SetItemChecked(i, False)
                                Next
                                Dim TempLinksIndexList As New List(Of Integer)

                                Dim DocLinksArray() As String = RFExportLinkedModels.Split(",")
                                For Each DocName As String In RFExportForm.LinksCheckedListBox.Items
                                    For Each checkstring As String In DocLinksArray
                                        ' '[ALL]' anywhere in the list checks every link;
                                        ' otherwise a link is checked only when its displayed name
                                        ' equals an entry exactly.
                                        If DocName = checkstring Or checkstring = "[ALL]" Then
                                            ' IndexOf returns the first matching item, so when two
                                            ' links share a name only the first of them is
                                            ' checked.
                                            TempLinksIndexList.Add(RFExportForm.LinksCheckedListBox.Items.IndexOf(DocName))
                                            Exit For
                                        End If
                                    Next

                                Next
                                'Now set these values as checked
                                For Each DocIndex As Integer In TempLinksIndexList
                                    RFExportForm.LinksCheckedListBox.SetItemChecked(DocIndex, True)
                                Next

                                If RFExportRevit = "0" Then
                                    RFExportForm.ExportRVTCheckBox.Checked = False
                                Else
                                    RFExportForm.ExportRVTCheckBox.Checked = True
                                End If
                                ' Unlike the '0' tests, only '1' turns these options on, so a
                                ' blank value leaves remove CAD links, subfolder, NWC, auto split
                                ' and include NWC links off.
                                If RFRemoveCADLinks = "1" Then
                                    RFExportForm.RemoveCADLinksCheckBox.Checked = True
                                Else
                                    RFExportForm.RemoveCADLinksCheckBox.Checked = False
                                End If
                                If RFSubfolderState = "1" Then
                                    RFExportForm.CreateLinksSubfolderCheckBox.Checked = True
                                Else
                                    RFExportForm.CreateLinksSubfolderCheckBox.Checked = False
                                End If
                                ' A blank subfolder name or save location leaves whatever default
                                ' the form already holds.
                                If RFSubfolderValue <> "" Then
                                    RFExportForm.LinkSubfolderTextBox.Text = RFSubfolderValue
                                End If
                                If RFNWC = "1" Then
                                    RFExportForm.ExportNWCCheckBox.Checked = True
                                Else
                                    RFExportForm.ExportNWCCheckBox.Checked = False
                                End If
                                If RFSharedCoords = "0" Then
                                    RFExportForm.RadioButtonSharedCoordinates.Checked = False
                                    RFExportForm.RadioButtonInternalCoordinates.Checked = True
                                Else
                                    RFExportForm.RadioButtonSharedCoordinates.Checked = True
                                    RFExportForm.RadioButtonInternalCoordinates.Checked = False
                                End If

                                If RFWholeProject = "0" Then
                                    'Run as selected views only

                                    RFExportForm.WholeProjectRadioButton.Checked = False
                                    RFExportForm.SelectedViewsRadioButton.Checked = True
                                Else
                                    'Run as whole project
                                    RFExportForm.WholeProjectRadioButton.Checked = True
                                    RFExportForm.SelectedViewsRadioButton.Checked = False
                                End If
                                If RFAutoSplit = "1" Then
                                    RFExportForm.AutoSplitLevelsCheckBox.Checked = True
                                Else
                                    RFExportForm.AutoSplitLevelsCheckBox.Checked = False
                                End If
                                'Select the view names
                                For i As Integer = 0 To RFExportForm.ViewNamesCheckedListBox.Items.Count - 1
                                    RFExportForm.ViewNamesCheckedListBox.SetItemChecked(i, False)
                                Next
                                Dim TempViewNamesIndexList As New List(Of Integer)
                                ' Views are matched by exact name with no '[ALL]' shortcut, and
                                ' names the form does not list are ignored.
                                Dim DocViewNamesArray() As String = RFSelectedViewList.Split(",")
                                For Each ViewName As String In RFExportForm.ViewNamesCheckedListBox.Items
                                    For Each checkstring As String In DocViewNamesArray
                                        If ViewName = checkstring Then
                                            TempViewNamesIndexList.Add(RFExportForm.ViewNamesCheckedListBox.Items.IndexOf(ViewName))
                                            Exit For
                                        End If
                                    Next
                                Next
                                'Now set these values as checked
                                For Each DocIndex As Integer In TempViewNamesIndexList
                                    RFExportForm.ViewNamesCheckedListBox.SetItemChecked(DocIndex, True)
                                Next
                                If RFIncludeNWCLinks = "1" Then
                                    RFExportForm.IncludeNWCLinksCheckBox.Checked = True
                                Else
                                    RFExportForm.IncludeNWCLinksCheckBox.Checked = False
                                End If
                                If RFSaveLocation <> "" Then
                                    ' The save location is added as a combo item and set as its
                                    ' text, so a folder the form does not offer can still be used.
                                    RFExportForm.SaveLocationComboBox.Items.Add(RFSaveLocation)
                                    RFExportForm.SaveLocationComboBox.Text = RFSaveLocation
                                End If

                                ' A non-empty string from RunExportTask is treated as an error and
                                ' logged.
                                Dim ErrorMsg As String = RFExportForm.RunExportTask
                                'reporting error - we already have the starting details with parameters, so no need to add them again
                                If ErrorMsg <> "" Then
                                    FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": " & "TASK ERROR]" & vbTab & ErrorMsg)
                                End If

                            End If

                        End Using

                    ElseIf Task.Tool = "Display Clashes" Then
                        'Initiate RF Display Clashes Code

                        ' A run with no main window has nobody to answer a message box.
                        If RevitWndHandle.ToString <> "0" Then MsgBox("Got To Display Clashes Function")
                    ElseIf Task.Tool = "Open Project Folder" Then
                        'Initiate open folder code
                        'Open central shared folder of current doc
                        If RevitWndHandle.ToString <> "0" Then MsgBox("Got To open folder Function")
                        ' ActiveUIDocument is the model just opened and activated by
                        ' RunAllRFAutomationTasks, so it is the same document as CurrentModel.
                        Dim UserProject As Document = uiapp.ActiveUIDocument.Document
                        Dim RFDataTools As New GeneralTools
                        Dim strCentralFilesPath As String = RFDataTools.GetOrSetCentralSharedFilesFolderPath(UserProject)
                        Shell("C:\WINDOWS\explorer.exe """ & strCentralFilesPath & "", vbNormalFocus)
                    ElseIf Task.Tool = "Run C# Code" Then
                        'Initiate RF Run C# Code

                        If System.IO.File.Exists(Task.CSFilePath) = False Then
                            ' A missing script file is only logged; the task still goes on to the
                            ' sync step and is removed from the file.
                            FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": " & "C# File Missing]" & vbTab & Task.CSFilePath & " does not exist.")

                        Else 'Run code from file

                            'Compile the file
                            ' Create an instance of CSharpCodeProvider.
                            Dim provider As Object = New Microsoft.CSharp.CSharpCodeProvider(New Dictionary(Of String, String) _
                                From {{"CompilerVersion", "v4.0"}})

                            ' Create a CompilerParameters object containing the default settings.
                            Dim CompilerParams As Object = New System.CodeDom.Compiler.CompilerParameters With {
                                .GenerateExecutable = False,
                                .GenerateInMemory = True
                            }

                            ' Create a list of assemblies that the script should have access to,
                            ' add this one
                            Dim currentAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
                            ' The script is compiled against this add-in's own assembly and every
                            ' assembly it references, so it can use the same Revit API types this
                            ' class uses.
                            CompilerParams.ReferencedAssemblies.Add(currentAssembly.Location)
                            ' add all assemblies this one refers to
                            For Each ass As Reflection.AssemblyName In currentAssembly.GetReferencedAssemblies()
                                ' Assembly.Load resolves each referenced name to a loaded assembly
                                ' so that its file location can be passed to the compiler.
                                Dim loadedAssembly As Reflection.Assembly = Reflection.Assembly.Load(ass)
                                CompilerParams.ReferencedAssemblies.Add(loadedAssembly.Location)
                            Next

                            'Actions for the compile
                            Dim result As Object = provider.CompileAssemblyFromSource(
                                CompilerParams, System.IO.File.ReadAllText(Task.CSFilePath))

                            ' provider, CompilerParams and result are declared As Object, so these
                            ' member calls are resolved by late binding at run time. Any compile
                            ' error means nothing runs, and each error is written to the log.
                            If result.Errors.Count = 0 Then
                                ' get the compiled type by its name

                                Try
                                    ' The script must declare a public class named exactly
                                    ' BradeRiaAutomation, outside any namespace, with a
                                    ' parameterless constructor. CreateInstance looks the type up
                                    ' by full name.
                                    Dim compiledType As Object = result.CompiledAssembly.CreateInstance("BradeRiaAutomation")
                                    If compiledType Is Nothing Then
                                        'Didn't find class so give an error
                                        FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & CurrentModel.Application.VersionNumber & ": " & "ERROR IN C# CODE]" & vbTab & "Class name 'BradeRiaAutomation' is missing which is required for the tool to function.")
                                    Else

                                        ' get the method you want to call
                                        ' This gets the first method in type that matches the specified name.
                                        Dim WhatToDo As String = "Built"
                                        ' GetMethod throws when Execute is overloaded and returns
                                        ' Nothing when there is no public Execute; either way the
                                        ' Catch below logs the exception message.
                                        Dim methodInfo As Reflection.MethodInfo = compiledType.GetType().GetMethod("Execute")

                                        ' invoke that method
                                        Dim parameters As Object() = New Object() {WhatToDo, uiapp}
                                        ' Execute must take a String and then a UIApplication; it
                                        ' receives 'Built' and the running application.
                                        methodInfo.Invoke(compiledType, parameters)
                                    End If

                                Catch ex As Exception
                                    FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & CurrentModel.Application.VersionNumber & ": " & "ERROR IN C# CODE]" & vbTab & ex.Message)
                                End Try

                            Else
                                'Add error to Log file
                                'list thru errors and write to log file
                                For Each compileerror As Object In result.Errors
                                    FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & CurrentModel.Application.VersionNumber & ": " & "COMPILE ERROR IN C# CODE]" & vbTab & compileerror.ToString)
                                Next
                            End If

                        End If
                    ElseIf Task.Tool = "Open" Then
                        'The model was already opened through other actions at the start, so no action is needed to specifically open a model.
                    End If

                    ' Sync follows every tool, including 'Open' and any unrecognised tool name,
                    ' and runs once per task, so two syncing tasks on one model sync it twice.
                    If Task.SyncBeforeClose = True Then
                        If Task.OpenDetached = True Then
                            'Add error that model was opened detached and can't sync.
                            FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & CurrentModel.Application.VersionNumber & ": " & "UNABLE TO SYNC]" & vbTab & "Model was opened detached, so option to sync is ignored.  Use the RVT/NWC export options to save detached copies of models.")
                        Else
                            SyncCurrentModel(CurrentModel, strLogFilePath)
                        End If
                    End If

                End If

                'At this point, the task has been done and we can delete it from the list of pending tasks.
                FileRoutines.WriteorCreateLog(strLogFilePath, "[Revit " & uiapp.Application.VersionNumber & ": " & "COMPLETED TASK]" & vbTab & ModelDetails)
                Dim RFAutomationFilePath As String = MyDocumentsPath & "\BradeRia Files\RFAutomation\RFAutomationTaskList.txt"
                FileRoutines.RemoveLineFromRFAutomationFile(RFAutomationFilePath, ModelDetails)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Synchronises a workshared model with central while relinquishing everything, or plainly
    ''' saves a model that is not workshared. Any failure is logged rather than thrown, so the
    ''' caller goes on to the next task.
    ''' </summary>
    Private Sub SyncCurrentModel(ByVal CurrentModel As Document, ByVal RFAutomationLogPath As String)
        Try
            'Get options for syncing the model with central.
            Dim twco As New TransactWithCentralOptions
            Dim swco As New SynchronizeWithCentralOptions

            Dim relinquishOptions As New RelinquishOptions(True)

            ' The five flags are set explicitly on top of the constructor argument, so every
            ' category of borrowed element and workset is released during the sync.
            relinquishOptions.CheckedOutElements = True
            relinquishOptions.FamilyWorksets = True
            relinquishOptions.StandardWorksets = True
            relinquishOptions.UserWorksets = True
            relinquishOptions.ViewWorksets = True

            swco.SetRelinquishOptions(relinquishOptions)

            'Sync current Model to central, or save it if not workshared
            If CurrentModel.IsWorkshared = True Then
                CurrentModel.SynchronizeWithCentral(twco, swco)
            Else
                Dim SaveOptions As SaveOptions = New SaveOptions
                CurrentModel.Save(SaveOptions)
            End If
        Catch ex1 As Exception
            FileRoutines.WriteorCreateLog(RFAutomationLogPath, "[Revit " & CurrentModel.Application.VersionNumber & ": " & "TASK ERROR ON SYNC]" & vbTab & ex1.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Copies only the fields that identify and open a model, leaving out the tool-specific ones,
    ''' so all tasks on one model produce matching identities.
    ''' </summary>
    Private Function GetRFAutomationModelFromTask(ByVal CurrentRFAutomationTask As RFAutomationTask) As RFAutomationModel
        Dim RFAutomationModel As New RFAutomationModel
        RFAutomationModel.CentralPath = CurrentRFAutomationTask.CentralPath
        RFAutomationModel.ModelGUID = CurrentRFAutomationTask.ModelGUID
        RFAutomationModel.ModelName = CurrentRFAutomationTask.ModelName
        RFAutomationModel.ProjectGUID = CurrentRFAutomationTask.ProjectGUID
        RFAutomationModel.RevitVersion = CurrentRFAutomationTask.RevitVersion
        RFAutomationModel.OpenDetached = CurrentRFAutomationTask.OpenDetached
        RFAutomationModel.BIM360CloudRegion = CurrentRFAutomationTask.BIM360CloudRegion
        RFAutomationModel.SyncBeforeClose = CurrentRFAutomationTask.SyncBeforeClose
        RFAutomationModel.LeaveOpen = CurrentRFAutomationTask.LeaveOpen
        'Ensure no values are null (this becomes an issue when some values in list are present, and others are null.
        If RFAutomationModel.ModelGUID Is Nothing Then
            RFAutomationModel.ModelGUID = ""
        End If
        If RFAutomationModel.ProjectGUID Is Nothing Then
            RFAutomationModel.ProjectGUID = ""
        End If
        If RFAutomationModel.BIM360CloudRegion Is Nothing Then
            RFAutomationModel.BIM360CloudRegion = ""
        End If

        'Set which worksets to open
        RFAutomationModel.WorksetStatus = "All"
        ' The tags are checked in this order, so with both present '[WorksetsClosed]' wins and
        ' without either all worksets open. For example, an RFFunction of 'Export
        ' [WorksetsLastViewed]' gives 'LastViewed'.
        If CurrentRFAutomationTask.RFFunction.Contains("[WorksetsClosed]") Then
            RFAutomationModel.WorksetStatus = "None"
        ElseIf CurrentRFAutomationTask.RFFunction.Contains("[WorksetsLastViewed]") Then
            RFAutomationModel.WorksetStatus = "LastViewed"
        End If
        Return RFAutomationModel
    End Function
#End Region

#Region "Function Called By Suppress Dialog Handler"
    ''' <summary>
    ''' Runs for every Revit dialog while the automation is active. Only task dialogs carry message
    ''' text, so only they are logged, but every dialog of any kind is answered with result 1 so
    ''' none waits for a user.
    ''' </summary>
    Private Sub AppDialogShowingHandler(sender As Object, args As DialogBoxShowingEventArgs)

        ' Find out what type of dialog box it is and log its message

        Dim sDialogId As String = args.DialogId

        Dim tdArgs As TaskDialogShowingEventArgs = TryCast(args, TaskDialogShowingEventArgs)
        Dim sDialogText As String = ""
        If (tdArgs IsNot Nothing) Then
            sDialogText = tdArgs.Message
            'write a file to record the error
            Dim MyDocumentsPath As String = Nothing
            MyDocumentsPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            Dim strRFOutputFolder As String = MyDocumentsPath & "\BradeRia Files\RFAutomation\Logs\"
            My.Computer.FileSystem.CreateDirectory(strRFOutputFolder)
            Dim strLogFilePath As String = strRFOutputFolder & Date.Now.Year.ToString & "-" & Date.Now.Month.ToString & "_RFAutomationLog.txt"
            'Add an error message to the log file
            Try
                FileRoutines.WriteorCreateLog(strLogFilePath, "[SUPPRESS DIALOG]" & vbTab & sDialogText)
            Catch ex As Exception

            End Try

        End If

        ' Dismiss the dialog
        args.OverrideResult(1)   ' 1 is "IDOK"

    End Sub
#End Region

#Region "Functions Called By Suppress Failures Handler"
    ''' <summary>
    ''' Runs when a transaction reports failures. Each message is logged. Warnings are deleted, and
    ''' errors get the first available resolution type from the fixed list below, so no failure
    ''' dialog is shown.
    ''' </summary>
    Private Sub Application_FailuresProcessing(sender As Object, e As FailuresProcessingEventArgs)
        Dim fa = e.GetFailuresAccessor()
        Dim fmas = fa.GetFailureMessages()

        For Each fma In fmas
            Dim MyDocumentsPath As String = Nothing
            MyDocumentsPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
            Dim strRFOutputFolder As String = MyDocumentsPath & "\BradeRia Files\RFAutomation\Logs\"
            My.Computer.FileSystem.CreateDirectory(strRFOutputFolder)
            Dim strLogFilePath As String = strRFOutputFolder & Date.Now.Year.ToString & "-" & Date.Now.Month.ToString & "_RFAutomationLog.txt"
            'Add an error message to the log file
            Try
                Dim fmaDescriptor As String = fma.GetDescriptionText()
                FileRoutines.WriteorCreateLog(strLogFilePath, "[SUPPRESS ERROR]" & vbTab & fmaDescriptor)
            Catch ex As Exception

            End Try

            Dim nFaSeverity As FailureSeverity = fma.GetSeverity()

            If nFaSeverity = FailureSeverity.Warning Then
                ' Deleting the warning lets the transaction continue; an error resolved earlier in
                ' this list keeps its ProceedWithCommit.
                fa.DeleteWarning(fma)

                If e.GetProcessingResult() <> FailureProcessingResult.ProceedWithCommit Then e.SetProcessingResult(FailureProcessingResult.Continue)
            Else
                ' Resolution types are tried in this order, starting with DeleteElements; a
                ' failure offering none of them still goes to ResolveFailure with its current
                ' resolution.
                If fma.HasResolutionOfType(FailureResolutionType.DeleteElements) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.DeleteElements)
                ElseIf fma.HasResolutionOfType(FailureResolutionType.FixElements) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.FixElements)
                ElseIf fma.HasResolutionOfType(FailureResolutionType.SaveDocument) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.SaveDocument)
                ElseIf fma.HasResolutionOfType(FailureResolutionType.SetValue) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.SetValue)
                ElseIf fma.HasResolutionOfType(FailureResolutionType.Default) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.Default)
                ElseIf fma.HasResolutionOfType(FailureResolutionType.DetachElements) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.DetachElements)
                ElseIf fma.HasResolutionOfType(FailureResolutionType.Others) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.Others)
                ElseIf fma.HasResolutionOfType(FailureResolutionType.ShowElements) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.ShowElements)
                ElseIf fma.HasResolutionOfType(FailureResolutionType.UnlockConstraints) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.UnlockConstraints)
                ElseIf fma.HasResolutionOfType(FailureResolutionType.CreateElements) Then
                    fma.SetCurrentResolutionType(FailureResolutionType.CreateElements)
                End If
                fa.ResolveFailure(fma)

                Dim FailHndlOpt As Object = fa.GetFailureHandlingOptions

                ' Process currently still open but permitted to proceed
                FailHndlOpt.SetClearAfterRollback(True)


                fa.SetFailureHandlingOptions(FailHndlOpt)
                ' Once any error in the list has been resolved, the result stays
                ' ProceedWithCommit, because the warning branch only sets Continue when the result
                ' is not already ProceedWithCommit.
                e.SetProcessingResult(FailureProcessingResult.ProceedWithCommit)
            End If
        Next

    End Sub


#End Region

End Class
