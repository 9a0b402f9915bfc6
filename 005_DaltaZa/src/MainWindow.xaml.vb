' Checks for newer versions of a set of add-in libraries, downloads them and copies them into the
' host application's add-in install folder, while a spinning 3D model shows that work is in
' progress. The constructor reads the command line and starts a BackgroundWorker whose DoWork does
' all the work: it reads installed versions from a local ini, downloads a web ini, builds a list
' of outdated DLLs, downloads each one and copies it into place, recording the new version after
' each successful copy. Progress and status live in shared fields. The worker and the downloader
' event handlers set these fields and then post UpdateUI to the Dispatcher, which copies them onto
' the controls. UpdateUI closes the window once one of the two final status texts arrives. A
' "quiet" argument hides the window and suppresses message boxes, and a "force" argument treats
' every file as outdated.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading

Class MainWindow

    ''' <summary>
    ''' Downloader whose events feed the progress fields. DoWork replaces it with a new instance
    ''' before the ini download and again before the DLL downloads, so Cancel only reaches the
    ''' instance that is currently running.
    ''' </summary>
    Dim WithEvents MyFileDownload As WebFileDownloader
    Public WithEvents BackgroundWorker As BackgroundWorker
    ''' <summary>
    ''' Year suffix used in every folder name, ini key, DLL name and URL below, so all of them move
    ''' together when the value changes.
    ''' </summary>
    Const VersionYear As String = "2023"

    Dim UserAppDataPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    Dim AppDataPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    ''' <summary>
    ''' All three folder strings end with a backslash because file names are appended directly to
    ''' them.
    ''' </summary>
    Dim PerUserAddinFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\" & VersionYear & "\"
    ''' <summary>
    ''' Chosen as the install target only when the per-user .addin manifest exists in
    ''' PerUserAddinFolder; otherwise the per-computer folder is used.
    ''' </summary>
    Dim PerUserInstallFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\" & VersionYear & "\ZenvarexToolsForRevit" & VersionYear & ".bundle\Contents\"
    Dim PerComputerInstallFolder As String = AppDataPath & "\Autodesk\ApplicationPlugins\ZenvarexToolsForRevit" & VersionYear & ".bundle\Contents\"

    ''' <summary>
    ''' The worker thread and the download handlers write these status fields without locking, and
    ''' only UpdateUI reads them, on the UI thread, whenever a post is processed.
    ''' </summary>
    Dim ProgMax As Integer
    Dim ProgCurrent As Integer
    Dim LabelMessage As String
    Dim ProgressMessage As String
    ''' <summary>
    ''' Inverted flag: True disables the Cancel button.
    ''' </summary>
    Dim CancelDisable As Boolean
    ''' <summary>
    ''' Set by the stop handler; DoWork checks it before each download and after the download loop.
    ''' </summary>
    Dim UpdateCancelled As Boolean
    ''' <summary>
    ''' Enables the Force Update button; it is set only when no file needs updating.
    ''' </summary>
    Dim ShowForceUpdate As Boolean
    ''' <summary>
    ''' Makes every file, the ribbon DLL included, count as outdated.
    ''' </summary>
    Dim PerformForceUpdate As Boolean

    ''' <summary>
    ''' Filled from the local ini, or set to "1.0.0" when that ini is missing, and compared against
    ''' the matching WebVersion_ fields.
    ''' </summary>
    Dim CurrentVersion_ParameterXfmr As String
    Dim CurrentVersion_AddIns As String
    Dim CurrentVersion_Bridge As String
    Dim CurrentVersion_FormGraph As String
    Dim CurrentVersion_Ribbon As String

    Dim WebVersion_ParameterXfmr As String
    Dim WebVersion_AddIns As String
    Dim WebVersion_Bridge As String
    Dim WebVersion_FormGraph As String
    Dim WebVersion_Ribbon As String
    ''' <summary>
    ''' Suppresses message boxes and makes DoWork close the window at the end. UpdateUI also sets it
    ''' after showing a final box, so a later post carrying the same final text closes the window
    ''' without a second box.
    ''' </summary>
    Dim QuietInstall As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.RotateStory()

        ' The first element is the executable path. Matching uses Contains on lower-cased text, so
        ' "-quiet", "/Quiet" or any argument holding the word counts.
        Dim arguments() As String = System.Environment.GetCommandLineArgs
        QuietInstall = False
        PerformForceUpdate = False
        For Each arg As String In arguments
            If arg.ToLower.Contains("quiet") Then
                QuietInstall = True
                ' Hiding during construction means a quiet run never shows the window.
                Me.Hide()
            End If
            If arg.ToLower.Contains("force") Then
                PerformForceUpdate = True
            End If
        Next

        ' Create a new BackgroundWorker.
        BackgroundWorker = New BackgroundWorker()

        ' Start the asynchronous operation.
        BackgroundWorker.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' For each ModelVisual3D in the viewport, sets the shared myAngleRotation to the Y axis and
    ''' starts a storyboard that sweeps its Angle through one full turn every 10 seconds, forever.
    ''' Every model gets the same rotation object, so all models spin together.
    ''' </summary>
    Private Sub RotateStory()

        Dim local3DAR = myAngleRotation

        For Each myVisual In Me.MainViewport3D.Children

            ' This is an exact type comparison, so subclasses of ModelVisual3D are skipped.
            If myVisual.GetType() Is GetType(ModelVisual3D) Then

                Dim m = CType(myVisual, ModelVisual3D)

                local3DAR.Axis = New Vector3D(0, 1, 0)

                Dim rt = New RotateTransform3D()
                rt.Rotation = local3DAR
                m.Transform = rt

                Dim myDoubleAnimation = New DoubleAnimation()
                ' Example: with Angle at 0 the animation runs from 360 down to 0, so the angle
                ' decreases through each turn.
                myDoubleAnimation.From = local3DAR.Angle + 360
                myDoubleAnimation.To = local3DAR.Angle
                myDoubleAnimation.AutoReverse = False
                myDoubleAnimation.RepeatBehavior = RepeatBehavior.Forever
                myDoubleAnimation.Duration = New Duration(TimeSpan.FromSeconds(10))

                Dim myStoryBoard = New Storyboard()
                myStoryBoard.Children.Add(myDoubleAnimation)
                ' The storyboard resolves the target by name in the window's name scope when
                ' Begin(Me) runs, so this string must match the x:Name in the XAML.
                Storyboard.SetTargetName(myDoubleAnimation, "myAngleRotation")
                Storyboard.SetTargetProperty(myDoubleAnimation, New PropertyPath(AxisAngleRotation3D.AngleProperty))

                myStoryBoard.Begin(Me) 'invokes the storyboard'

            End If


        Next

    End Sub

    ''' <summary>
    ''' Called once per download. It resets the bar's maximum to the new file's size and restarts
    ''' the bar at zero.
    ''' </summary>
    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles MyFileDownload.FileDownloadSizeObtained
        ProgMax = iFileSize
        ProgCurrent = 0
        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
    End Sub

    ''' <summary>
    ''' Fires after every download, including each DLL. The label stays until the worker posts the
    ''' next file's text, and Cancel is disabled until the loop re-enables it.
    ''' </summary>
    Private Sub _Downloader_FileDownloadComplete() Handles MyFileDownload.FileDownloadComplete
        ProgCurrent = 0
        LabelMessage = "Comparing Version Information"
        ProgressMessage = ""
        CancelDisable = True
        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
    End Sub

    ''' <summary>
    ''' The failure is only reported here and no state changes. The DLL loop learns of a failure
    ''' through the Boolean returned by DownloadFileWithProgress.
    ''' </summary>
    Private Sub _Downloader_FileDownloadFailed(ByVal ex As System.Exception) Handles MyFileDownload.FileDownloadFailed

        If QuietInstall = False Then
            MsgBox("An error has occured during download: " & ex.Message)
        End If

    End Sub

    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles MyFileDownload.AmountDownloadedChanged
        ' Builds "<amount> of <total> downloaded" using the downloader's FormatFileSize for both
        ' numbers, and moves the bar to the bytes received so far.
        ProgressMessage = DaltaZa.WebFileDownloader.FormatFileSize((iNewProgress)) & " of " & DaltaZa.WebFileDownloader.FormatFileSize(ProgMax) & " downloaded"
        ProgCurrent = iNewProgress
        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
    End Sub

    ''' <summary>
    ''' Sets UpdateCancelled, which makes DoWork skip the remaining downloads and return before any
    ''' file is installed.
    ''' </summary>
    Private Sub _Downloader_FileDownloadStopped() Handles MyFileDownload.FileDownloadStopped
        UpdateCancelled = True
        CancelDisable = True
        LabelMessage = "Update Cancelled"
        ProgCurrent = 0
        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so every control change goes through Dispatcher.BeginInvoke. A
    ''' maximum of 100 is a placeholder until a file size arrives.
    ''' </summary>
    Private Sub BackgroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker.DoWork
        UpdateCancelled = False
        ShowForceUpdate = False

        'Get current versions and web versions
        'Create folder and check version IniFile
        ProgCurrent = 0
        ProgMax = 100
        ProgressMessage = "Waiting..."
        ' My.Computer.FileSystem.CreateDirectory does nothing when the folder already exists, so
        ' this runs on every start.
        Dim myFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim myDownloadDirectory As String = myFolder & "\BradeRia Files\Updates\"
        My.Computer.FileSystem.CreateDirectory(myDownloadDirectory)
        Dim myIniLocation As String = myDownloadDirectory & "Updates" & VersionYear & ".ini"
        ' On a first run the local ini is created and every installed version is assumed to be
        ' "1.0.0".
        If System.IO.File.Exists(myIniLocation) Then
            CurrentVersion_ParameterXfmr = GetValueFromUpdateIni(VersionYear & "ParameterXfmr", myIniLocation)
            CurrentVersion_AddIns = GetValueFromUpdateIni(VersionYear & "AddIns", myIniLocation)
            CurrentVersion_Bridge = GetValueFromUpdateIni(VersionYear & "Bridge", myIniLocation)
            CurrentVersion_FormGraph = GetValueFromUpdateIni(VersionYear & "FormGraph", myIniLocation)
            CurrentVersion_Ribbon = GetValueFromUpdateIni(VersionYear & "Ribbon", myIniLocation)
        Else
            'Create a new ini file with initial versions
            CreateNewUpdateIni()
            CurrentVersion_ParameterXfmr = "1.0.0"
            CurrentVersion_AddIns = "1.0.0"
            CurrentVersion_Bridge = "1.0.0"
            CurrentVersion_FormGraph = "1.0.0"
            CurrentVersion_Ribbon = "1.0.0"
        End If

        'Download current version file from website
        Dim myWebIniLocation As String = myDownloadDirectory & "WebUpdates" & VersionYear & ".ini"
        ' A failed web ini download is reported and the run carries on. Any WebUpdates ini left by
        ' an earlier run still passes the File.Exists check below and supplies the web versions.
        Try
            MyFileDownload = New DaltaZa.WebFileDownloader
            MyFileDownload.DownloadFile("https://www.revit-tools.example/updates/WebUpdates" & VersionYear & ".ini", myWebIniLocation)
        Catch ex As Exception
            If Not QuietInstall Then
                MsgBox("Error retrieving updates: " & ex.Message, , "Unable To Connect To Web Updates")
            End If
        End Try

        ' When no web ini is present, the web versions get the same "1.0.0" default used for a
        ' fresh local ini.
        If System.IO.File.Exists(myWebIniLocation) Then
            WebVersion_ParameterXfmr = GetValueFromUpdateIni(VersionYear & "ParameterXfmr", myWebIniLocation)
            WebVersion_AddIns = GetValueFromUpdateIni(VersionYear & "AddIns", myWebIniLocation)
            WebVersion_Bridge = GetValueFromUpdateIni(VersionYear & "Bridge", myWebIniLocation)
            WebVersion_FormGraph = GetValueFromUpdateIni(VersionYear & "FormGraph", myWebIniLocation)
            WebVersion_Ribbon = GetValueFromUpdateIni(VersionYear & "Ribbon", myWebIniLocation)
        Else
            WebVersion_ParameterXfmr = "1.0.0"
            WebVersion_AddIns = "1.0.0"
            WebVersion_Bridge = "1.0.0"
            WebVersion_FormGraph = "1.0.0"
            WebVersion_Ribbon = "1.0.0"
        End If

        'Compare web version to current version
        Dim TryAsAdmin As Boolean = False

' Restart point for the alternate method. Jumps back here with TryAsAdmin True rebuild the whole
' file list, which then takes the first four libraries whatever their versions.
tryAgain:
        Dim myFiles() As String
        ' ReDim to index 0 leaves a one-element array, and the first match overwrites that
        ' element. Example: if only Bridge and Ribbon are newer, the array becomes {Bridge.dll}
        ' and then {Bridge.dll, Ribbon.dll}, and myFilePointer ends at 2.
        ReDim Preserve myFiles(0)
        Dim myFilePointer As Integer
        myFilePointer = 0

        If IsNewerVersion(WebVersion_ParameterXfmr, CurrentVersion_ParameterXfmr) Or PerformForceUpdate = True Or TryAsAdmin = True Then
            'Redim array to hold files
            ReDim Preserve myFiles(myFilePointer)
            myFiles(myFilePointer) = VersionYear & "ParameterXfmr.dll"
            myFilePointer += 1
        End If
        If IsNewerVersion(WebVersion_AddIns, CurrentVersion_AddIns) Or PerformForceUpdate = True Or TryAsAdmin = True Then
            'Redim array to hold files
            ReDim Preserve myFiles(myFilePointer)
            myFiles(myFilePointer) = VersionYear & "AddIns.dll"
            myFilePointer += 1
        End If
        If IsNewerVersion(WebVersion_Bridge, CurrentVersion_Bridge) Or PerformForceUpdate = True Or TryAsAdmin = True Then
            'Redim array to hold files
            ReDim Preserve myFiles(myFilePointer)
            myFiles(myFilePointer) = VersionYear & "Bridge.dll"
            myFilePointer += 1
        End If
        If IsNewerVersion(WebVersion_FormGraph, CurrentVersion_FormGraph) Or PerformForceUpdate = True Or TryAsAdmin = True Then
            'Redim array to hold files
            ReDim Preserve myFiles(myFilePointer)
            myFiles(myFilePointer) = VersionYear & "FormGraph.dll"
            myFilePointer += 1
        End If
        ' The ribbon condition leaves out TryAsAdmin, so the alternate method includes the ribbon
        ' only when it is newer or forced.
        If IsNewerVersion(WebVersion_Ribbon, CurrentVersion_Ribbon) Or PerformForceUpdate = True Then
            'Redim array to hold files
            ReDim Preserve myFiles(myFilePointer)
            myFiles(myFilePointer) = VersionYear & "Ribbon.dll"
            myFilePointer += 1
        End If

        Dim AlreadyFailedError As Boolean = False

        ' No files are outdated. The worker enables Force Update and jumps past the final status
        ' texts, so the window stays open unless the run is quiet.
        If myFilePointer = 0 Then
            LabelMessage = "All Files Are Up To Date"
            ProgressMessage = "File versions: " & CurrentVersion_ParameterXfmr & ", " & CurrentVersion_AddIns & ", " & CurrentVersion_Bridge & ", " & CurrentVersion_FormGraph & ", " & CurrentVersion_Ribbon
            CancelDisable = True
            ShowForceUpdate = True
            Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
            GoTo Done
        Else

            'Otherwise, check if the addin is located in the common files or the user folder
            'Then perform updates
            Try

                Dim myInstallFolder As String

                If System.IO.File.Exists(PerUserAddinFolder & "ZenvarexToolsForRevit" & VersionYear & ".addin") Then
                    myInstallFolder = PerUserInstallFolder
                Else
                    myInstallFolder = PerComputerInstallFolder
                End If

                'Now test if .dlls can be copied
                If TryAsAdmin = False Then
                    ' First check if we tried this before.  If so then don't bother testing and just switch to admin method
                    If System.IO.File.Exists(myFolder & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\" & VersionYear & "Bridge.dll") Or System.IO.File.Exists("C:\BradeRia\" & VersionYear & "UpdatedLibraries\" & VersionYear & "Bridge.dll") Then
                        TryAsAdmin = True
                        GoTo tryAgain
                    End If
                    ' If it is a first attempt, test all files to see if they can be written
                    ' If a single file cannot be written to, try again from start using the admin method
                    Try
                        Dim fileNum As Short
                        fileNum = FreeFile()
                        FileOpen(fileNum, myDownloadDirectory & VersionYear & "ParameterXfmr.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(fileNum)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            TryAsAdmin = True
                            GoTo tryAgain
                        End If
                    End Try
                    Try
                        Dim fileNum As Short
                        fileNum = FreeFile()
                        FileOpen(fileNum, myDownloadDirectory & VersionYear & "AddIns.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(fileNum)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            TryAsAdmin = True
                            GoTo tryAgain
                        End If
                    End Try
                    Try
                        Dim fileNum As Short
                        fileNum = FreeFile()
                        FileOpen(fileNum, myDownloadDirectory & VersionYear & "Bridge.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(fileNum)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            TryAsAdmin = True
                            GoTo tryAgain
                        End If
                    End Try
                    Try
                        Dim fileNum As Short
                        fileNum = FreeFile()
                        FileOpen(fileNum, myDownloadDirectory & VersionYear & "FormGraph.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(fileNum)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            TryAsAdmin = True
                            GoTo tryAgain
                        End If
                    End Try
                End If

                Dim SuccessfullyDownloadedFiles As List(Of String)

                ' A fresh downloader is created so that progress events and Cancel apply to the
                ' DLL downloads.
                MyFileDownload = New DaltaZa.WebFileDownloader

                SuccessfullyDownloadedFiles = New List(Of String)

                Dim FileCounter As Integer = 1
                ' A failed download is never installed, but it marks the run as completed with
                ' errors.
                For Each myFile As String In myFiles
                    If UpdateCancelled = True Then Exit For
                    ' Cancel is re-enabled before each file because the completion handler
                    ' disables it after every download.
                    CancelDisable = False
                    LabelMessage = "Downloading file " & FileCounter & " of " & myFiles.Length
                    Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))

                    If MyFileDownload.DownloadFileWithProgress("https://www.revit-tools.example/updates/" & myFile, myDownloadDirectory & myFile) = True Then
                        SuccessfullyDownloadedFiles.Add(myFile)
                    Else
                        AlreadyFailedError = True
                    End If
                    FileCounter += 1
                Next

                ' After a cancel the worker returns without posting a final status or closing the
                ' window; the stop handler has already shown "Update Cancelled".
                If UpdateCancelled = True Then Exit Sub

                'Update each file
                Try

                    ' Errors creating either folder are swallowed. A missing target is caught
                    ' later by the File.Exists check and reported as a missing install folder.
                    My.Computer.FileSystem.CreateDirectory(myInstallFolder)

                    If TryAsAdmin = True Then
                        My.Computer.FileSystem.CreateDirectory(myFolder & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\")
                    End If


                Catch ex As Exception

                End Try

                ' The counter runs over the downloaded files, but the total shown is
                ' myFiles.Length. Example: with 3 queued and 2 downloaded, the labels read "1 of
                ' 3" and then "2 of 3".
                FileCounter = 1
                For Each myFile As String In SuccessfullyDownloadedFiles

' Retry point for a file locked by another process. The loop repeats every 3 seconds with no limit
' until the file can be opened.
FailedAttempt:
                    LabelMessage = "Updating File " & FileCounter & " of " & myFiles.Length
                    Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))

                    Dim myNewFileLocation As String = myInstallFolder & myFile

                    ' In alternate mode, or when a copy already sits in UpdatedLibraries, the
                    ' target moves to that folder. The ribbon DLL always goes to the install
                    ' folder.
                    Dim myAdminLocation As String = myFolder & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\" & myFile
                    If (TryAsAdmin = True Or System.IO.File.Exists(myAdminLocation)) AndAlso Not myFile.Contains(VersionYear & "Ribbon") Then
                        myNewFileLocation = myFolder & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\" & myFile
                    End If

                    ' Outside alternate mode only files that are already installed get replaced;
                    ' otherwise the install folder is reported as missing.
                    If System.IO.File.Exists(myNewFileLocation) Or TryAsAdmin = True Then
                        'Check if revit has locked the file, and if so advise user to shut down revit and try again

                        Dim fileIsLocked As Boolean = False

                        ' Attempts to open a file and catches the exception that will be 
                        ' thrown if the file is already being used in another process.
                        Try
                            Dim fileNum As Short
                            fileNum = FreeFile()
                            FileOpen(fileNum, myNewFileLocation, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                            FileClose(fileNum)
                        Catch ex As Exception
                            If ex.Message.ToLower.Contains("is denied.") Then
                                If TryAsAdmin = False And Not myFile.Contains(VersionYear & "Ribbon") Then
                                    TryAsAdmin = True
                                    GoTo tryAgain
                                End If
                            Else
                                fileIsLocked = True
                            End If
                        End Try

                        If fileIsLocked = True Then
                            LabelMessage = "Keep this window open and close Revit to continue..."
                            Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
                            System.Threading.Thread.Sleep(3000)
                            GoTo FailedAttempt
                        End If

                        ' The copy overwrites the target. The local ini is updated per file only
                        ' after its copy succeeds, so an interrupted run records only the files it
                        ' installed and the next run picks up the rest.
                        Try
                            System.IO.File.Copy(myDownloadDirectory & myFile, myNewFileLocation, True)
                            'Update the ini file
                            If myFile.Contains(VersionYear & "ParameterXfmr") Then
                                WriteValueToIni(myIniLocation, VersionYear & "ParameterXfmr", WebVersion_ParameterXfmr)
                            ElseIf myFile.Contains(VersionYear & "AddIns") Then
                                WriteValueToIni(myIniLocation, VersionYear & "AddIns", WebVersion_AddIns)
                            ElseIf myFile.Contains(VersionYear & "Bridge") Then
                                WriteValueToIni(myIniLocation, VersionYear & "Bridge", WebVersion_Bridge)
                            ElseIf myFile.Contains(VersionYear & "FormGraph") Then
                                WriteValueToIni(myIniLocation, VersionYear & "FormGraph", WebVersion_FormGraph)
                            ElseIf myFile.Contains(VersionYear & "Ribbon") Then
                                WriteValueToIni(myIniLocation, VersionYear & "Ribbon", WebVersion_Ribbon)
                            End If
                        Catch ex As Exception

                            ' The first copy failure in normal mode restarts from tryAgain in
                            ' alternate mode, which rebuilds the list and downloads every file
                            ' again.
                            If TryAsAdmin = False Then
                                TryAsAdmin = True
                                If Not QuietInstall Then
                                    MsgBox("Failed to update using the default method.  This could be caused by lack of admin privileges.  The updater will now attempt the update using an alternate method.", , "Update Alternate Method")
                                End If

                                GoTo tryAgain
                            Else

                                ' Determine if the ribbon is trying to update - this is the most likely scenario
                                If myFile.Contains(VersionYear & "Ribbon") Then
                                    If Not AlreadyFailedError Then
                                        If Not QuietInstall Then
                                            If Not PerformForceUpdate Then
                                                MsgBox("Tools have been updated, but the ribbon interface has not.  You may need administrator privileges to update this file." & vbNewLine & vbNewLine & "THIS UPDATER WILL NOW RETRY THE FILE UPDATE AS ADMINISTRATOR." & vbNewLine & vbNewLine & "You may also try re-installing the latest version of the application from www.revit-tools.example" & vbNewLine & vbNewLine & ex.Message)
                                                WriteValueToIni(myIniLocation, VersionYear & "Ribbon", WebVersion_Ribbon)
                                                ' Relaunch the application
                                                Dim exeName = GetType(MainWindow).Assembly.Location
                                                Dim processinfo = New ProcessStartInfo() With {
                                                    .Verb = "runas",
                                                    .UseShellExecute = True,
                                                    .FileName = exeName,
                                                    .Arguments = " -force"
                                                }

                                                Process.Start(processinfo)

                                                QuietInstall = True
                                            Else
                                                MsgBox("Tools have been updated, but the ribbon interface has not." & vbNewLine & vbNewLine & "You may try re-installing the latest version of the application from www.revit-tools.example" & vbNewLine & vbNewLine & ex.Message)
                                            End If
                                        End If
                                        ' The ribbon version is written even though its copy
                                        ' failed, so a later run picks the ribbon again only when
                                        ' a newer web version appears or the run is forced.
                                        WriteValueToIni(myIniLocation, VersionYear & "Ribbon", WebVersion_Ribbon)
                                    Else
                                        If Not QuietInstall Then
                                            MsgBox("There was an error updating the file " & myFile & ".  Try running the Update again or contact support@revit-tools.example if the problem persists.  You may also try re-installing the latest version of the applications from www.revit-tools.example" & vbNewLine & vbNewLine & ex.Message)
                                        End If
                                        AlreadyFailedError = True
                                    End If
                                Else

                                    If Not QuietInstall Then
                                        MsgBox("There was an error updating the file " & myFile & ".  Try running the Update again or contact support@revit-tools.example if the problem persists.  You may also try re-installing the latest version of the applications from www.revit-tools.example" & vbNewLine & vbNewLine & ex.Message)
                                    End If
                                    AlreadyFailedError = True
                                End If

                            End If

                        End Try

                    Else
                        ' Reached only outside alternate mode, when the target file does not exist
                        ' in the chosen install folder.
                        If Not QuietInstall Then
                            MsgBox("Unable to locate the install folder on this computer.  Verify that the tools are installed correctly or contact support@revit-tools.example if the problem persists.", , "Install Files not Found")
                        End If
                        AlreadyFailedError = True
                    End If
                    FileCounter += 1
                Next

            Catch ex As Exception
                If Not QuietInstall Then
                    MsgBox("Error: " & ex.Message)
                End If
                AlreadyFailedError = True
            End Try
        End If

        'Update complete
        If AlreadyFailedError Then
            LabelMessage = "Update Completed With Errors"
        Else
            LabelMessage = "Finished Update"
        End If
        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
' Quiet runs close here. CloseUI is queued after the final UpdateUI post, so the last status is
' applied first.
Done:
        If QuietInstall = True Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf CloseUI))
        End If

    End Sub

    Private Delegate Sub CloseUIDelegate()
    Private Sub CloseUI()
        Me.Close()
    End Sub

    Private Delegate Sub UpdateUIDelegate()
    ''' <summary>
    ''' Runs on the UI thread. It applies a snapshot of the shared status fields and closes the
    ''' window when the label holds one of DoWork's two final texts.
    ''' </summary>
    Private Sub UpdateUI()
        ProgBar.Value = ProgCurrent
        ProgBar.Maximum = ProgMax
        Label1.Content = LabelMessage
        lblProgress.Content = ProgressMessage
        CancelButton.IsEnabled = Not CancelDisable
        ForceUpdateButton.IsEnabled = ShowForceUpdate

        If LabelMessage = "Update Completed With Errors" Then
            If Not QuietInstall Then
                MsgBox("Update Completed With Errors", , "BradeRia Updater")
                QuietInstall = True
            End If

            Me.Close()

        ElseIf LabelMessage = "Finished Update" Then
            If Not QuietInstall Then
                MsgBox("Finished Update", , "BradeRia Updater")
                QuietInstall = True
            End If

            Me.Close()
        End If

    End Sub

    Private Sub BackgroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker.RunWorkerCompleted
        ' Work is complete.
    End Sub

    ''' <summary>
    ''' Only asks the current downloader to stop. The worker reacts through the stop handler's
    ''' UpdateCancelled flag.
    ''' </summary>
    Private Sub CancelButton_Click_1(sender As Object, e As Windows.RoutedEventArgs) Handles CancelButton.Click
        If Not MyFileDownload Is Nothing Then
            MyFileDownload.StopDownload()
        End If

    End Sub

    ''' <summary>
    ''' The address is opened through the shell; any failure shows a message box instead.
    ''' </summary>
    Private Sub LinkLabel_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles LinkLabel.MouseDown
        Try
            Process.Start("www.revit-tools.example")
        Catch ex As Exception
            MsgBox("Unable to open web page.  Please go to www.revit-tools.example", , "Web error")
        End Try

    End Sub

    ''' <summary>
    ''' Reruns DoWork with every file forced, but only when the worker is idle. DoWork clears
    ''' UpdateCancelled and ShowForceUpdate at its start.
    ''' </summary>
    Private Sub ForceUpdateButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ForceUpdateButton.Click
        PerformForceUpdate = True
        If Not BackgroundWorker.IsBusy Then BackgroundWorker.RunWorkerAsync()
    End Sub

    Private Sub ProxyLabel_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ProxyLabel.MouseDown
        Dim myProxySettings As ProxySettings = New ProxySettings
        myProxySettings.ShowDialog()
    End Sub

End Class
