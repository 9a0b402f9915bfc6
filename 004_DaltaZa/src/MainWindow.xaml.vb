' Checks locally recorded versions of five add-in libraries against a downloaded version list,
' downloads the newer libraries and copies them into the add-in install folder. The constructor
' reads command-line switches and starts a BackgroundWorker whose DoWork handler does the whole
' job off the UI thread. DoWork and the downloader's event handlers write shared fields such as
' progress, messages and flags, then post UpdateUI through the Dispatcher to copy those fields to
' the controls. When a target file cannot be opened for writing or copied over, DoWork switches to
' an offline mode that writes non-ribbon libraries to a staging folder, and jumps back to rebuild
' the file list. UpdateUI closes the window when it sees either final message, and quiet mode also
' closes it at the end of DoWork.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading


Public Class MainWindow
    ''' <summary>
    ''' Concatenated into every folder, ini key, library name and download address below, so
    ''' changing it retargets all of them together.
    ''' </summary>
    Const VersionYear As String = "2022"

    ''' <summary>
    ''' WithEvents binds the Handles clauses below to whatever instance this field holds, so each
    ''' new assignment in DoWork rewires the progress and completion handlers to that instance.
    ''' </summary>
    Dim WithEvents MyFileDownload As WebFileDownloader
    Public WithEvents BackgroundWorker As BackgroundWorker

    ''' <summary>
    ''' The per-user paths are built from the roaming application data folder and the per-computer
    ''' path from the common one. Each path ends in a backslash so library names can be appended
    ''' directly.
    ''' </summary>
    Dim UserAppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    Dim AppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Dim PerUserAddinFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\" & VersionYear & "\"
    Dim PerUserInstallFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\" & VersionYear & "\ZenvarexToolsForRevit" & VersionYear & ".bundle\Contents\"
    Dim PerComputerInstallFolder As String = AppDataPath & "\Autodesk\ApplicationPlugins\ZenvarexToolsForRevit" & VersionYear & ".bundle\Contents\"

    ''' <summary>
    ''' Written by DoWork and the downloader handlers, and read by UpdateUI on the UI thread when a
    ''' posted call runs.
    ''' </summary>
    Dim ProgMax, ProgCurrent As Integer
    Dim LabelMessage, ProgressMessage As String
    ''' <summary>
    ''' CancelDisable set to True greys out the Cancel button. ShowForceUpdate enables the
    ''' force-update button, which DoWork does only when nothing needs updating.
    ''' </summary>
    Dim CancelDisable As Boolean
    Dim UpdateCancelled As Boolean
    Dim ShowForceUpdate As Boolean
    Dim PerformForceUpdate As Boolean

    ''' <summary>
    ''' Read from the local Updates ini, or set to 1.0.0 when that ini is missing. Each one is
    ''' rewritten in the ini only after its library has been copied successfully.
    ''' </summary>
    Dim CurrentVersion_ParameterXfmr As String
    Dim CurrentVersion_AddIns As String
    Dim CurrentVersion_Bridge As String
    Dim CurrentVersion_FormGraph As String
    Dim CurrentVersion_Ribbon As String

    ''' <summary>
    ''' Read from the downloaded WebUpdates ini and compared against the matching CurrentVersion
    ''' field by IsNewerVersion.
    ''' </summary>
    Dim WebVersion_ParameterXfmr As String
    Dim WebVersion_AddIns As String
    Dim WebVersion_Bridge As String
    Dim WebVersion_FormGraph As String
    Dim WebVersion_Ribbon As String

    ''' <summary>
    ''' When True, message boxes are suppressed and the window closes once the work ends. UpdateUI
    ''' also sets it to stop a final message box from appearing twice.
    ''' </summary>
    Dim QuietInstall As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Must follow InitializeComponent, because RotateStory uses MainViewport3D and
        ' myAngleRotation, which that call creates.
        RotateStory()

        Dim MyArguments() As String = Environment.GetCommandLineArgs()
        QuietInstall = False
        PerformForceUpdate = False

        ' GetCommandLineArgs includes the executable path as its first element, and every argument
        ' is matched by a case-insensitive substring. As a result "-quiet", "/Quiet" or any
        ' argument containing "force" switches the matching mode on.
        For Each MyArg As String In MyArguments
            If MyArg.ToLower.Contains("quiet") Then
                QuietInstall = True
                Hide()
            End If

            If MyArg.ToLower.Contains("force") Then
                PerformForceUpdate = True
            End If
        Next

        ' Starting the worker here means DoWork begins as soon as the window is constructed.
        ' ForceUpdateButton starts it again later only if it is idle.
        BackgroundWorker = New BackgroundWorker ' this seems to work
        BackgroundWorker.RunWorkerAsync() ' this seems to work

    End Sub


    ''' <summary>
    ''' Every direct child of MainViewport3D whose exact type is ModelVisual3D gets a transform
    ''' around the Y axis that wraps the single shared myAngleRotation. Because that rotation is
    ''' shared, all models turn together, and each matching child starts another storyboard on the
    ''' same angle.
    ''' </summary>
    Private Sub RotateStory()

        ' Give the Model3Do's a rotate transform. 

        Dim myAngleAxis As AxisAngleRotation3D = myAngleRotation

        For Each MyChild As Object In MainViewport3D.Children
            If MyChild.GetType Is GetType(ModelVisual3D) Then

                Dim myModelVisual3D As ModelVisual3D = MyChild
                myAngleAxis.Axis = New Vector3D(0, 1, 0)
                Dim myRotateTransform3D As New RotateTransform3D()
                myRotateTransform3D.Rotation = myAngleAxis
                myModelVisual3D.Transform = myRotateTransform3D

                ' Animate the axis angle rotation.

                Dim myDFAnimation As New DoubleAnimation()
                ' The angle counts down by a full turn. For example, a starting angle of 0
                ' animates from 360 to 0 every 10 seconds and then repeats.
                myDFAnimation.From = myAngleAxis.Angle + 360
                myDFAnimation.To = myAngleAxis.Angle
                myDFAnimation.AutoReverse = False
                myDFAnimation.RepeatBehavior = RepeatBehavior.Forever
                myDFAnimation.Duration = New Duration(TimeSpan.FromSeconds(10))
                Dim myDFStoryboard As Storyboard = New Storyboard()
                myDFStoryboard.Children.Add(myDFAnimation)

                ' The target is resolved by name in the name scope of Me when Begin(Me) runs, so
                ' the string must match the x:Name given in XAML.
                Storyboard.SetTargetName(myDFAnimation, "myAngleRotation")
                Storyboard.SetTargetProperty(myDFAnimation, New PropertyPath(AxisAngleRotation3D.AngleProperty))
                ' Start the animation.
                myDFStoryboard.Begin(Me)
            End If
        Next

    End Sub

    ''' <summary>
    ''' The byte size becomes the bar maximum. Narrowing the Long into the Integer ProgMax throws
    ''' OverflowException for sizes above Integer.MaxValue.
    ''' </summary>
    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles MyFileDownload.FileDownloadSizeObtained

        ProgMax = iFileSize
        ProgCurrent = 0
        ' BeginInvoke queues UpdateUI on the UI thread without waiting. The queued call reads the
        ' fields when it runs, so it may show values written after this line.
        Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

    End Sub

    ''' <summary>
    ''' Runs after each completed download. It clears the bar and disables Cancel, and the next
    ''' DoWork label update replaces this message.
    ''' </summary>
    Private Sub _Downloader_FileDownloadComplete() Handles MyFileDownload.FileDownloadComplete
        ProgCurrent = 0
        LabelMessage = "Comparing Version Information"
        ProgressMessage = ""
        CancelDisable = True
        Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

    End Sub

    ''' <summary>
    ''' DoWork decides whether a failed download counts as an error from DownloadFileWithProgress's
    ''' return value, not from this handler.
    ''' </summary>
    Private Sub _Downloader_FileDownloadFailed(ByVal ex As System.Exception) Handles MyFileDownload.FileDownloadFailed
        If Not QuietInstall Then MsgBox("An error has occured during download: " & ex.Message)
    End Sub

    ''' <summary>
    ''' ProgMax holds the size from FileDownloadSizeObtained, so the text reads as bytes received
    ''' out of the total file size.
    ''' </summary>
    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles MyFileDownload.AmountDownloadedChanged
        ProgressMessage = WebFileDownloader.FormatFileSize(iNewProgress) & " of " & WebFileDownloader.FormatFileSize(ProgMax) & " downloaded"
        ProgCurrent = iNewProgress
        Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

    End Sub

    ''' <summary>
    ''' UpdateCancelled is checked before each download and again after the download loop. In both
    ''' places DoWork leaves without copying any file.
    ''' </summary>
    Private Sub _Downloader_FileDownloadStopped() Handles MyFileDownload.FileDownloadStopped

        UpdateCancelled = True
        CancelDisable = True
        LabelMessage = "Update Cancelled"
        ProgCurrent = 0
        Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

    End Sub

    ''' <summary>
    ''' Reads the local and web versions, builds the list of libraries to fetch, probes whether
    ''' targets can be overwritten, downloads, then copies each library and records its new version.
    ''' Setting InstallOffline and jumping to StartDownloadAgain restarts the list building with
    ''' staging targets.
    ''' </summary>
    Private Sub BackgroundWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles BackgroundWorker.DoWork

        ' Reset on every run, because ForceUpdateButton can start the worker again on the same
        ' window.
        UpdateCancelled = False
        ShowForceUpdate = False
        ProgCurrent = 0
        ProgMax = 100
        ProgressMessage = "Waiting..."


        Dim DocsFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)

        ' CreateDirectory builds the whole folder chain and does nothing if it already exists.
        My.Computer.FileSystem.CreateDirectory(DocsFolder & "\BradeRia Files\Updates\")

        Dim UpdateIni As String = DocsFolder & "\BradeRia Files\Updates\Updates" & VersionYear & ".ini"
        ' With no local ini, a new one is created and all five libraries are treated as version
        ' 1.0.0.
        If IO.File.Exists(UpdateIni) Then
            CurrentVersion_ParameterXfmr = GetValueFromUpdateIni(VersionYear & "ParameterXfmr", UpdateIni)
            CurrentVersion_AddIns = GetValueFromUpdateIni(VersionYear & "AddIns", UpdateIni)
            CurrentVersion_Bridge = GetValueFromUpdateIni(VersionYear & "Bridge", UpdateIni)
            CurrentVersion_FormGraph = GetValueFromUpdateIni(VersionYear & "FormGraph", UpdateIni)
            CurrentVersion_Ribbon = GetValueFromUpdateIni(VersionYear & "Ribbon", UpdateIni)
        Else
            CreateNewUpdateIni()

            CurrentVersion_ParameterXfmr = "1.0.0"
            CurrentVersion_AddIns = "1.0.0"
            CurrentVersion_Bridge = "1.0.0"
            CurrentVersion_FormGraph = "1.0.0"
            CurrentVersion_Ribbon = "1.0.0"

        End If

        Dim WebUpdateIni As String = DocsFolder & "\BradeRia Files\Updates\WebUpdates" & VersionYear & ".ini"
        ' A failed version-list download is only reported. The run continues with any WebUpdates
        ' ini already on disk, or with 1.0.0 defaults if there is none.
        Try

            MyFileDownload = New WebFileDownloader
            MyFileDownload.DownloadFile("https://www.zenvarexprojects.example/updates/WebUpdates" & VersionYear & ".ini", WebUpdateIni)

        Catch ex As Exception
            If Not QuietInstall Then MsgBox("Error retrieving updates: " & ex.Message, vbOKOnly, "Unable To Connect To Web Updates")
        End Try

        If IO.File.Exists(WebUpdateIni) Then
            WebVersion_ParameterXfmr = GetValueFromUpdateIni(VersionYear & "ParameterXfmr", WebUpdateIni)
            WebVersion_AddIns = GetValueFromUpdateIni(VersionYear & "AddIns", WebUpdateIni)
            WebVersion_Bridge = GetValueFromUpdateIni(VersionYear & "Bridge", WebUpdateIni)
            WebVersion_FormGraph = GetValueFromUpdateIni(VersionYear & "FormGraph", WebUpdateIni)
            WebVersion_Ribbon = GetValueFromUpdateIni(VersionYear & "Ribbon", WebUpdateIni)
        Else
            WebVersion_ParameterXfmr = "1.0.0"
            WebVersion_AddIns = "1.0.0"
            WebVersion_Bridge = "1.0.0"
            WebVersion_FormGraph = "1.0.0"
            WebVersion_Ribbon = "1.0.0"
        End If


        ' Set to True below when an overwrite probe is denied, a staged copy already exists, or a
        ' copy fails. The jump then rebuilds the list with every non-ribbon library included
        ' whatever its version.
        Dim InstallOffline As Boolean = False

StartDownloadAgain:

        ' The array starts with one empty slot, and each ReDim Preserve UpdateList(Count) grows it
        ' to Count + 1 entries. For example, two selected libraries end at indices 0 and 1 with
        ' Length 2.
        Dim UpdateList(0) As String
        Dim Count As Integer = 0
        If IsNewerVersion(WebVersion_ParameterXfmr, CurrentVersion_ParameterXfmr) Or PerformForceUpdate Or InstallOffline Then
            ReDim Preserve UpdateList(Count)
            UpdateList(Count) = VersionYear & "ParameterXfmr.dll"
            Count += 1
        End If

        If IsNewerVersion(WebVersion_AddIns, CurrentVersion_AddIns) Or PerformForceUpdate Or InstallOffline Then
            ReDim Preserve UpdateList(Count)
            UpdateList(Count) = VersionYear & "AddIns.dll"
            Count += 1
        End If


        If IsNewerVersion(WebVersion_Bridge, CurrentVersion_Bridge) Or PerformForceUpdate Or InstallOffline Then
            ReDim Preserve UpdateList(Count)
            UpdateList(Count) = VersionYear & "Bridge.dll"
            Count += 1
        End If


        If IsNewerVersion(WebVersion_FormGraph, CurrentVersion_FormGraph) Or PerformForceUpdate Or InstallOffline Then
            ReDim Preserve UpdateList(Count)
            UpdateList(Count) = VersionYear & "FormGraph.dll"
            Count += 1
        End If


        ' The ribbon condition leaves out InstallOffline, so an offline pass includes the ribbon
        ' only when it is newer or when a forced update was asked for.
        If IsNewerVersion(WebVersion_Ribbon, CurrentVersion_Ribbon) Or PerformForceUpdate Then
            ReDim Preserve UpdateList(Count)
            UpdateList(Count) = VersionYear & "Ribbon.dll"
            Count += 1
        End If

        Dim ErrorOccured As Boolean = False

        ' No library selected: show the current versions, enable the force button and skip
        ' straight to the quiet-mode close check.
        If Count = 0 Then ' the updates are current
            LabelMessage = "All Files Are Up To Date"
            ProgressMessage = "File versions: " & CurrentVersion_ParameterXfmr & ", " & CurrentVersion_AddIns & ", " & CurrentVersion_Bridge & ", " & CurrentVersion_FormGraph & ", " & CurrentVersion_Ribbon
            CancelDisable = True
            ShowForceUpdate = True
            Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
            GoTo CheckQuietInstall
        End If

        Try
            ' should move the files from the updates folder to the install folder

            ' look for the per-user addin folder

            Dim InstallFolder As String
            ' The per-user bundle is used only when its .addin manifest exists in the per-user
            ' Addins folder. Otherwise the per-computer bundle folder is the target.
            If IO.File.Exists((PerUserAddinFolder & "ZenvarexToolsForRevit" & VersionYear & ".addin")) Then
                InstallFolder = PerUserInstallFolder
            Else
                InstallFolder = PerComputerInstallFolder
            End If

            ' next, test if it is possible to overwrite the files.  
            ' if not, try to move them to the \update folder
            ' then show a message for the users to close revit


            If Not InstallOffline Then

                ' A staged Bridge library in either staging folder means offline copies are
                ' already in use. Later updates must keep going there, so the run restarts in
                ' offline mode.
                If IO.File.Exists(DocsFolder & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\" & VersionYear & "Bridge.dll") Or
                   IO.File.Exists("C:\BradeRia\" & VersionYear & "UpdatedLibraries\" & VersionYear & "Bridge.dll") Then

                    InstallOffline = True
                    GoTo StartDownloadAgain
                End If

                ' Each probe opens the downloaded copy in the updates folder with an exclusive
                ' read-write lock and closes it at once. Only an exception message containing "is
                ' denied." switches to offline mode, and any other exception is ignored.
                Try
                    Dim iFileNo1 As Short = FreeFile()
                    FileOpen(iFileNo1, DocsFolder & "\BradeRia Files\Updates\" & VersionYear & "ParameterXfmr.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                    FileClose(iFileNo1)
                Catch ex As Exception
                    If ex.Message.ToLower.Contains("is denied.") Then
                        InstallOffline = True
                        GoTo StartDownloadAgain
                    End If
                End Try

                Try
                    Dim iFileNo1 As Short = FreeFile()
                    FileOpen(iFileNo1, DocsFolder & "\BradeRia Files\Updates\" & VersionYear & "AddIns.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                    FileClose(iFileNo1)
                Catch ex As Exception
                    If ex.Message.ToLower.Contains("is denied.") Then
                        InstallOffline = True
                        GoTo StartDownloadAgain
                    End If
                End Try

                Try
                    Dim iFileNo1 As Short = FreeFile()
                    FileOpen(iFileNo1, DocsFolder & "\BradeRia Files\Updates\" & VersionYear & "Bridge.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                    FileClose(iFileNo1)
                Catch ex As Exception
                    If ex.Message.ToLower.Contains("is denied.") Then
                        InstallOffline = True
                        GoTo StartDownloadAgain
                    End If
                End Try

                Try
                    Dim iFileNo1 As Short = FreeFile()
                    FileOpen(iFileNo1, DocsFolder & "\BradeRia Files\Updates\" & VersionYear & "FormGraph.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                    FileClose(iFileNo1)
                Catch ex As Exception
                    If ex.Message.ToLower.Contains("is denied.") Then
                        InstallOffline = True
                        GoTo StartDownloadAgain
                    End If
                End Try

            End If


            ' A new downloader for the library downloads. Assigning it through the WithEvents
            ' field attaches the progress handlers above.
            MyFileDownload = New WebFileDownloader

            Dim DownloadList As New List(Of String)
            Dim DownloadCount As Integer = 1

            ' A failed download sets ErrorOccured but the loop continues, and only successful
            ' downloads reach DownloadList and get copied.
            For Each MyUpdate As String In UpdateList

                If UpdateCancelled Then Exit For
                CancelDisable = False
                ' The total is the number of selected libraries. For example, three selected
                ' libraries give "Downloading file 1 of 3".
                LabelMessage = "Downloading file " & DownloadCount & " of " & UpdateList.Length
                Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
                If MyFileDownload.DownloadFileWithProgress("https://www.zenvarexprojects.example/updates/" & MyUpdate, DocsFolder & "\BradeRia Files\Updates\" & MyUpdate) Then
                    DownloadList.Add(MyUpdate)
                Else
                    ErrorOccured = True
                End If
                DownloadCount += 1
            Next

            ' Leaving here skips both the final message and the quiet-mode close, so the window
            ' stays open showing "Update Cancelled".
            If UpdateCancelled Then Exit Sub

            ' Errors creating these folders are ignored. A missing folder then shows up at the
            ' existence check or the copy below.
            Try
                ' make sure both BradeRia and Updates folders exist

                My.Computer.FileSystem.CreateDirectory(InstallFolder)

                If InstallOffline Then
                    My.Computer.FileSystem.CreateDirectory(DocsFolder & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\")
                End If
            Catch ex As Exception

            End Try

            ' The counter covers only downloaded files, but the label total is UpdateList.Length.
            ' For example, three selected libraries with two downloaded show "Updating File 1 of
            ' 3" and then "2 of 3".
            Dim i As Integer = 1

            For Each FileName As String In DownloadList

' Reached again by GoTo after a three-second wait while the target stays locked, so the same file
' is probed again.
RetryUpdate:

                LabelMessage = "Updating File " & i & " of " & UpdateList.Length

                Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))


                Dim OutputPath As String = InstallFolder & FileName
                Dim UpdatePath As String = DocsFolder & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\" & FileName

                ' Non-ribbon libraries go to the staging folder when in offline mode or when a
                ' staged copy already exists. The ribbon library always targets the install
                ' folder.
                If (InstallOffline Or IO.File.Exists(UpdatePath)) AndAlso Not FileName.Contains(VersionYear & "Ribbon") Then
                    OutputPath = DocsFolder & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\" & FileName
                End If

                ' Outside offline mode the target file must already exist. Otherwise the install
                ' is reported as not found and the file is skipped.
                If IO.File.Exists(OutputPath) Or InstallOffline Then
                    Dim fileIsLocked As Boolean = False
                    Try

                        Dim iFileNo1 As Short = FreeFile()
                        ' An "is denied." failure on a non-ribbon library outside offline mode
                        ' restarts in offline mode. In every other "is denied." case the code
                        ' falls through to the copy attempt. Any other exception marks the file as
                        ' locked.
                        FileOpen(iFileNo1, OutputPath, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(iFileNo1)

                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then

                            If Not InstallOffline And Not FileName.Contains(VersionYear & "Ribbon") Then

                                InstallOffline = True
                                GoTo StartDownloadAgain

                            End If

                        Else

                            fileIsLocked = True

                        End If
                    End Try

                    ' While locked, the loop prompts the user to close the host application and
                    ' retries every three seconds with no limit on attempts.
                    If fileIsLocked Then

                        LabelMessage = "Keep this window open and close Revit to continue..."
                        Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
                        System.Threading.Thread.Sleep(3000)

                        GoTo RetryUpdate

                    End If

                    Try

                        ' Copies with overwrite from the updates folder. The version is written to
                        ' the local ini only after the copy succeeds, so a failed copy keeps the
                        ' old version and a later run offers the file again.
                        System.IO.File.Copy(DocsFolder & "\BradeRia Files\Updates\" & FileName, OutputPath, True)

                        If FileName.Contains(VersionYear & "ParameterXfmr") Then
                            WriteValueToIni(UpdateIni, VersionYear & "ParameterXfmr", WebVersion_ParameterXfmr)
                        ElseIf FileName.Contains(VersionYear & "AddIns") Then
                            WriteValueToIni(UpdateIni, VersionYear & "AddIns", WebVersion_AddIns)
                        ElseIf FileName.Contains(VersionYear & "Bridge") Then
                            WriteValueToIni(UpdateIni, VersionYear & "Bridge", WebVersion_Bridge)
                        ElseIf FileName.Contains(VersionYear & "FormGraph") Then
                            WriteValueToIni(UpdateIni, VersionYear & "FormGraph", WebVersion_FormGraph)
                        ElseIf FileName.Contains(VersionYear & "Ribbon") Then
                            WriteValueToIni(UpdateIni, VersionYear & "Ribbon", WebVersion_Ribbon)
                        End If

                    Catch ex As Exception

                        ' The first copy failure outside offline mode switches to offline mode and
                        ' rebuilds the list, instead of reporting an error for this file.
                        If Not InstallOffline Then

                            InstallOffline = True
                            If Not QuietInstall Then MsgBox("Failed to update using the default method.  This could be caused by lack of admin privileges.  The updater will now attempt the update using an alternate method.", vbOKOnly, "Update Alternate Method")
                            GoTo StartDownloadAgain

                        End If

                        ' Reached only in offline mode. The ribbon library is never staged, so a
                        ' failure here means the install folder itself could not be written.
                        If FileName.Contains(VersionYear & "Ribbon") Then
                            ' With no earlier error, an interactive run that was not forced
                            ' relaunches this executable elevated through the "runas" verb with
                            ' -force. That argument matches the "force" switch, so the new
                            ' instance reinstalls everything. Setting QuietInstall lets this
                            ' instance close without further prompts.
                            If Not ErrorOccured Then ' Try running as administrator
                                If Not QuietInstall Then
                                    If Not PerformForceUpdate Then
                                        MsgBox("Tools have been updated, but the ribbon interface has not.  You may need administrator privileges to update this file." _
                                        & vbCrLf & vbCrLf & "THIS UPDATER WILL NOW RETRY THE FILE UPDATE AS ADMINISTRATOR." _
                                        & vbCrLf & vbCrLf & "You may also try re-installing the latest version of the application from www.zenvarexprojects.example" _
                                        & vbCrLf & vbCrLf & ex.Message)

                                        WriteValueToIni(UpdateIni, VersionYear & "Ribbon", WebVersion_Ribbon)
                                        Dim assemblyFile As String = GetType(MainWindow).Assembly.Location
                                        Dim startInfo As New ProcessStartInfo()
                                        startInfo.Verb = "runas"
                                        startInfo.UseShellExecute = True
                                        startInfo.FileName = assemblyFile
                                        ' Specify the arguments for the new instance
                                        startInfo.Arguments = " -force"
                                        Process.Start(startInfo)
                                        QuietInstall = True
                                    Else
                                        If Not QuietInstall Then MsgBox("Tools have been updated, but the ribbon interface has not." _
                                        & vbCrLf & vbCrLf & "You may try re-installing the latest version of the application from www.zenvarexprojects.example" _
                                        & vbCrLf & vbCrLf & ex.Message)
                                    End If

                                End If

                                ' The ribbon version is recorded even though the copy failed, so
                                ' version comparison no longer selects the ribbon on later runs.
                                WriteValueToIni(UpdateIni, VersionYear & "Ribbon", WebVersion_Ribbon)
                            Else
                                ' Other errors already occurred, so no elevated retry is attempted
                                ' and the ribbon failure is simply reported.
                                If Not QuietInstall Then MsgBox("There was an error updating the file " & FileName & ".  Try running the Update again or contact support@zenvarexprojects.example if the problem persists.  You may also try re-installing the latest version of the applications from www.zenvarexprojects.example" _
                                & vbCrLf & vbCrLf & ex.Message)
                                ErrorOccured = True
                            End If
                        Else
                            If Not QuietInstall Then MsgBox("There was an error updating the file " & FileName & ".  Try running the Update again or contact support@zenvarexprojects.example if the problem persists.  You may also try re-installing the latest version of the applications from www.zenvarexprojects.example" _
                                     & vbCrLf & vbCrLf & ex.Message)
                            ErrorOccured = True
                        End If
                    End Try
                Else
                    If Not QuietInstall Then MsgBox("Unable to locate the install folder on this computer.  Verify that the tools are installed correctly or contact support@zenvarexprojects.example if the problem persists.", vbOKOnly, "Install Files not Found")
                    ErrorOccured = True
                End If

                i += 1
            Next

        Catch ex As Exception
            ' Catches anything unexpected in the probe, download or copy phases, so the run still
            ' ends with an error message.
            If Not QuietInstall Then MsgBox("Error: " & ex.Message)
            ErrorOccured = True
        End Try

        ' UpdateUI compares the label against these exact strings to show the final message and
        ' close the window. Both places must stay identical.
        If ErrorOccured Then
            LabelMessage = "Update Completed With Errors"

        Else

            LabelMessage = "Finished Update"

        End If

        Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

' Reached from the up-to-date shortcut and from the normal end. Close must run on the UI thread,
' so it is posted through the Dispatcher.
CheckQuietInstall:

        If QuietInstall Then

            Dispatcher.BeginInvoke(New CloseUIDelegate(AddressOf CloseUI))

        End If


    End Sub

    Private Sub CloseUI()

        Me.Close()

    End Sub

    Private Delegate Sub CloseUIDelegate()

    ''' <summary>
    ''' Copies the shared fields to the controls, and is always called through
    ''' Dispatcher.BeginInvoke from the worker or the downloader handlers.
    ''' </summary>
    Private Sub UpdateUI()
        ProgBar.Value = ProgCurrent
        ProgBar.Maximum = ProgMax
        Label1.Content = LabelMessage
        lblProgress.Content = ProgressMessage
        CancelButton.IsEnabled = Not CancelDisable
        ForceUpdateButton.IsEnabled = ShowForceUpdate

        ' Setting QuietInstall before Close means another queued UpdateUI carrying the same final
        ' label shows no second message box.
        If LabelMessage = "Update Completed With Errors" Then
            If Not QuietInstall Then MsgBox("Update Completed With Errors", vbOKOnly, "BradeRia Updater")
            QuietInstall = True

            Me.Close()
            Exit Sub
        End If

        If LabelMessage = "Finished Update" Then
            If Not QuietInstall Then MsgBox("Finished Update", vbOKOnly, "BradeRia Updater")

            QuietInstall = True

            Me.Close()

        End If
    End Sub
    Private Delegate Sub UpdateUIDelegate()

    Private Sub BackgroundWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BackgroundWorker.RunWorkerCompleted

    End Sub

    ''' <summary>
    ''' StopDownload's effect comes back through FileDownloadStopped, which sets UpdateCancelled for
    ''' DoWork. Nothing happens before DoWork has created a downloader.
    ''' </summary>
    Private Sub CancelButton_Click_1(sender As Object, e As Windows.RoutedEventArgs) Handles CancelButton.Click

        If MyFileDownload IsNot Nothing Then
            MyFileDownload.StopDownload()
        End If

    End Sub

    Private Sub LinkLabel_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles LinkLabel.MouseDown

        Try
            ' A failure shows the fallback message box even in quiet mode, because this handler
            ' does not check QuietInstall.
            Process.Start("www.zenvarexprojects.example")
        Catch ex As Exception
            MsgBox("Unable to open web page.  Please go to www.zenvarexprojects.example", vbOKOnly, "Web error")
        End Try

    End Sub

    ''' <summary>
    ''' If the worker is still busy, only the flag changes, and a running pass sees it at its next
    ''' list rebuild or ribbon error check.
    ''' </summary>
    Private Sub ForceUpdateButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ForceUpdateButton.Click

        PerformForceUpdate = True
        If Not BackgroundWorker.IsBusy Then BackgroundWorker.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' The dialog is modal, so the updater window is blocked until it closes.
    ''' </summary>
    Private Sub ProxyLabel_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles ProxyLabel.MouseDown

        Dim tempForm As New ProxySettings
        tempForm.ShowDialog()
    End Sub
End Class
