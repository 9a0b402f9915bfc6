' Updates a set of add-in libraries on a background worker while the window shows a spinning 3D
' model and download progress. The worker reads installed versions from a local ini file and
' downloads a web ini file. It lists each library whose web version IsNewerVersion reports as
' newer, or every library when forced, downloads them with progress and copies each into the
' install folder. When files are locked or access is denied, it switches to a per-user "alternate"
' folder and restarts at the list-building step. Downloader events and the worker write shared
' fields, then queue UpdateUI on the dispatcher to copy them into the controls.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Public Class MainWindow

    ''' <summary>
    ''' Declared WithEvents, so each New assignment in DoWork reattaches the handlers below to the
    ''' new instance; the Cancel button stops whichever instance is current.
    ''' </summary>
    Private WithEvents MyFileDownload As WebFileDownloader
    ''' <summary>
    ''' Created and started in the constructor; the Force Update button restarts it only when idle,
    ''' so DoWork never runs twice at once.
    ''' </summary>
    Public WithEvents BackgroundWorker As BackgroundWorker

    ''' <summary>
    ''' Prefix for every ini key, library name and folder used here; for example the AddIns key is
    ''' "2021AddIns", its file "2021AddIns.dll", and the local version file "Updates2021.ini".
    ''' </summary>
    Const VersionYear As String = "2021"

    Dim UserAppDataPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    Dim AppDataPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    ''' <summary>
    ''' Folder checked for the per-user .addin manifest; if that manifest exists, updates go to
    ''' PerUserInstallFolder, otherwise to PerComputerInstallFolder.
    ''' </summary>
    Dim PerUserAddinFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\" & VersionYear & "\"
    Dim PerUserInstallFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\" & VersionYear & "\ZenvarexToolsForRevit" & VersionYear & ".bundle\Contents\"
    Dim PerComputerInstallFolder As String = AppDataPath & "\Autodesk\ApplicationPlugins\ZenvarexToolsForRevit" & VersionYear & ".bundle\Contents\"


    ''' <summary>
    ''' These fields are written by the worker thread and downloader events and read by UpdateUI on
    ''' the dispatcher thread, so the UI shows whatever values are current when a queued UpdateUI
    ''' runs.
    ''' </summary>
    Dim ProgMax As Integer
    Dim ProgCurrent As Integer
    Dim LabelMessage As String
    Dim ProgressMessage As String
    ''' <summary>
    ''' True disables the Cancel button; it is cleared only while a library download is in progress.
    ''' </summary>
    Dim CancelDisable As Boolean
    ''' <summary>
    ''' Set when the downloader reports a stop; the download loop and the install step check it and
    ''' leave DoWork without a final message.
    ''' </summary>
    Dim UpdateCancelled As Boolean
    Dim ShowForceUpdate As Boolean
    ''' <summary>
    ''' When True, every library is listed regardless of version; set by a "force" argument or by
    ''' the Force Update button.
    ''' </summary>
    Dim PerformForceUpdate As Boolean

    ''' <summary>
    ''' Installed versions, read from the local ini, or "1.0.0" when that ini is missing.
    ''' </summary>
    Dim CurrentVersion_ParameterXfmr As String
    Dim CurrentVersion_AddIns As String
    Dim CurrentVersion_Bridge As String
    Dim CurrentVersion_FormGraph As String
    Dim CurrentVersion_Ribbon As String

    ''' <summary>
    ''' Versions published in the downloaded web ini, or "1.0.0" for all when no web ini file
    ''' exists.
    ''' </summary>
    Dim WebVersion_ParameterXfmr As String
    Dim WebVersion_AddIns As String
    Dim WebVersion_Bridge As String
    Dim WebVersion_FormGraph As String
    Dim WebVersion_Ribbon As String

    ''' <summary>
    ''' When True, no message boxes are shown and the window closes once DoWork finishes. UpdateUI
    ''' also sets it after its one final message, so later queued calls do not repeat that message.
    ''' </summary>
    Dim QuietInstall As Boolean

    Public Sub New()
        InitializeComponent()

        ' Must follow InitializeComponent so the viewport and the named rotation from XAML exist.
        RotateStory()

        Dim arrCommands() As String
        ' The first element is the executable path; every element is matched case-insensitively as
        ' a substring, so "-quiet" or "/Force" both count.
        arrCommands = Environment.GetCommandLineArgs()

        QuietInstall = False
        PerformForceUpdate = False
        For Each parameter In arrCommands
            If parameter.ToLower.Contains("quiet") Then
                QuietInstall = True
                ' Hidden rather than closed, so the worker still runs; CloseUI ends the window
                ' when the work is done.
                Me.Hide()
            End If
            If parameter.ToLower.Contains("force") Then
                PerformForceUpdate = True
            End If
        Next


        BackgroundWorker = New BackgroundWorker
        ' Starts DoWork on a thread-pool thread; the constructor returns at once so the window can
        ' show progress.
        BackgroundWorker.RunWorkerAsync()


    End Sub

    ''' <summary>
    ''' Spins each top-level ModelVisual3D of the viewport about the vertical axis forever, one full
    ''' turn every 10 seconds.
    ''' </summary>
    Private Sub RotateStory()

        Dim myAxisAngleRotation As AxisAngleRotation3D = myAngleRotation
        Dim myViewport3D As Viewport3D = MainViewport3D


        For Each ent In myViewport3D.Children
            ' Exact type comparison, so subclasses of ModelVisual3D are skipped.
            If ent.GetType Is GetType(ModelVisual3D) Then
                Dim model As ModelVisual3D = ent
                myAxisAngleRotation.Axis = New Vector3D(0, 1, 0)
                Dim myRotateTransform3D As New RotateTransform3D
                ' Every matching model shares the same AxisAngleRotation3D, so they all turn
                ' together.
                myRotateTransform3D.Rotation = myAxisAngleRotation

                model.Transform = myRotateTransform3D

                Dim myDoubleAnimation As New DoubleAnimation
                ' For a start angle of 0 this runs from 360 down to 0, one full turn in the
                ' decreasing-angle direction per cycle.
                myDoubleAnimation.From = myAxisAngleRotation.Angle + 360
                myDoubleAnimation.To = myAxisAngleRotation.Angle
                myDoubleAnimation.AutoReverse = False
                myDoubleAnimation.RepeatBehavior = RepeatBehavior.Forever
                myDoubleAnimation.Duration = New Duration(TimeSpan.FromSeconds(10))

                Dim myStoryboard As New Storyboard
                myStoryboard.Children.Add(myDoubleAnimation)
                ' Targeting by name needs "myAngleRotation" registered in the window's name scope,
                ' which is why Begin is passed Me. Each matching model starts another storyboard
                ' on that same rotation.
                Storyboard.SetTargetName(myDoubleAnimation, "myAngleRotation")
                Storyboard.SetTargetProperty(myDoubleAnimation, New PropertyPath(AxisAngleRotation3D.AngleProperty))

                myStoryboard.Begin(Me)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Resets progress for a new file; Convert.ToInt32 throws OverflowException for a size above
    ''' Int32.MaxValue (about 2 GiB).
    ''' </summary>
    Private Sub _Downloader_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles MyFileDownload.FileDownloadSizeObtained
        ProgMax = Convert.ToInt32(iFileSize)
        ProgCurrent = 0

        ' Downloader events can arrive off the UI thread, so control updates are queued on the
        ' dispatcher instead of done here.
        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

    End Sub

    ''' <summary>
    ''' Locks Cancel after a download finishes; DoWork re-enables it before the next library
    ''' download.
    ''' </summary>
    Private Sub _Downloader_FileDownloadComplete() Handles MyFileDownload.FileDownloadComplete

        ProgCurrent = 0
        LabelMessage = "Comparing Version Information"
        ProgressMessage = ""
        CancelDisable = True

        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

    End Sub

    ''' <summary>
    ''' Only reports the failure; DoWork decides what to do from the download call's own result.
    ''' </summary>
    Private Sub _Downloader_FileDownloadFailed(ByVal ex As System.Exception) Handles MyFileDownload.FileDownloadFailed
        If QuietInstall = False Then
            MsgBox("An error has occured during download: " & ex.Message)
        End If
    End Sub

    Private Sub _Downloader_AmountDownloadedChanged(ByVal iNewProgress As Long) Handles MyFileDownload.AmountDownloadedChanged

        ' ProgMax comes from the latest size event, so the total shown is that of the file
        ' currently downloading.
        ProgressMessage = WebFileDownloader.FormatFileSize(iNewProgress) & " of " & WebFileDownloader.FormatFileSize(ProgMax) & " downloaded"
        ProgCurrent = Convert.ToInt32(iNewProgress)

        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

    End Sub

    ''' <summary>
    ''' Follows StopDownload from the Cancel button; the flag makes DoWork skip the remaining
    ''' downloads and exit before any file is copied.
    ''' </summary>
    Private Sub _Downloader_FileDownloadStopped() Handles MyFileDownload.FileDownloadStopped

        UpdateCancelled = True
        CancelDisable = True
        LabelMessage = "Update Cancelled"
        ProgCurrent = 0
        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

    End Sub

    ''' <summary>
    ''' Reads installed versions, fetches the web ini, builds the list, downloads, then installs.
    ''' Whenever a locked or denied file forces the alternate destination, control returns to
    ''' StartUpdate with UseAlternateMethod True, which rebuilds the list and downloads again.
    ''' </summary>
    Private Sub BackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker.DoWork

        UpdateCancelled = False
        ShowForceUpdate = False
        ProgCurrent = 0
        ProgMax = 100
        ProgressMessage = "Waiting..."

        Dim strPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim UpdateDownloadFolder As String = strPath & "\BradeRia Files\Updates\"
        ' CreateDirectory creates any missing parent folders and does nothing if the folder
        ' already exists.
        My.Computer.FileSystem.CreateDirectory(UpdateDownloadFolder)
        Dim UpdatesIni As String = UpdateDownloadFolder & "Updates" & VersionYear & ".ini"

        If File.Exists(UpdatesIni) Then
            CurrentVersion_ParameterXfmr = GetValueFromUpdateIni(VersionYear & "ParameterXfmr", UpdatesIni)
            CurrentVersion_AddIns = GetValueFromUpdateIni(VersionYear & "AddIns", UpdatesIni)
            CurrentVersion_Bridge = GetValueFromUpdateIni(VersionYear & "Bridge", UpdatesIni)
            CurrentVersion_FormGraph = GetValueFromUpdateIni(VersionYear & "FormGraph", UpdatesIni)
            CurrentVersion_Ribbon = GetValueFromUpdateIni(VersionYear & "Ribbon", UpdatesIni)
        Else
            ' With no local ini every library is treated as 1.0.0.
            CreateNewUpdateIni()
            CurrentVersion_ParameterXfmr = "1.0.0"
            CurrentVersion_AddIns = "1.0.0"
            CurrentVersion_Bridge = "1.0.0"
            CurrentVersion_FormGraph = "1.0.0"
            CurrentVersion_Ribbon = "1.0.0"
        End If

        Dim DownloadedUpdatesIni As String = UpdateDownloadFolder & "WebUpdates" & VersionYear & ".ini"

        Try
            MyFileDownload = New WebFileDownloader
            ' A failure here is reported but is not fatal; if a WebUpdates file remains from an
            ' earlier run, it is still read below.
            MyFileDownload.DownloadFile("https://www.revittools.example/updates/WebUpdates" & VersionYear & ".ini", DownloadedUpdatesIni)
        Catch ex As Exception
            If QuietInstall = False Then
                MsgBox("Error retrieving updates: " + ex.Message, , "Unable To Connect To Web Updates")
            End If
        End Try

        If (File.Exists(DownloadedUpdatesIni)) Then
            WebVersion_ParameterXfmr = GetValueFromUpdateIni(VersionYear & "ParameterXfmr", DownloadedUpdatesIni)
            WebVersion_AddIns = GetValueFromUpdateIni(VersionYear & "AddIns", DownloadedUpdatesIni)
            WebVersion_Bridge = GetValueFromUpdateIni(VersionYear & "Bridge", DownloadedUpdatesIni)
            WebVersion_FormGraph = GetValueFromUpdateIni(VersionYear & "FormGraph", DownloadedUpdatesIni)
            WebVersion_Ribbon = GetValueFromUpdateIni(VersionYear & "Ribbon", DownloadedUpdatesIni)
        Else
            WebVersion_ParameterXfmr = "1.0.0"
            WebVersion_AddIns = "1.0.0"
            WebVersion_Bridge = "1.0.0"
            WebVersion_FormGraph = "1.0.0"
            WebVersion_Ribbon = "1.0.0"
        End If

        ' Becomes True on any sign that the install folder cannot be written, and is never reset
        ' afterwards; later passes send the four non-Ribbon libraries to the per-user
        ' UpdatedLibraries folder.
        Dim UseAlternateMethod As Boolean = False

StartUpdate:


        ' ReDim Preserve UpdateList(j) grows the array to j+1 entries, so after the checks j
        ' equals the number of listed files. For example, if only AddIns and Bridge are newer,
        ' UpdateList is {"2021AddIns.dll", "2021Bridge.dll"} and j is 2.
        Dim UpdateList() As String
        ReDim Preserve UpdateList(0)
        Dim j As Integer = 0

        ' On an alternate pass the first four libraries are listed whatever their versions.
        If IsNewerVersion(WebVersion_ParameterXfmr, CurrentVersion_ParameterXfmr) Or PerformForceUpdate = True Or UseAlternateMethod = True Then
            ReDim Preserve UpdateList(j)
            UpdateList(j) = VersionYear & "ParameterXfmr.dll"
            j = j + 1
        End If

        If IsNewerVersion(WebVersion_AddIns, CurrentVersion_AddIns) Or PerformForceUpdate = True Or UseAlternateMethod = True Then
            ReDim Preserve UpdateList(j)
            UpdateList(j) = VersionYear & "AddIns.dll"
            j = j + 1
        End If

        If IsNewerVersion(WebVersion_Bridge, CurrentVersion_Bridge) Or PerformForceUpdate = True Or UseAlternateMethod = True Then
            ReDim Preserve UpdateList(j)
            UpdateList(j) = VersionYear & "Bridge.dll"
            j = j + 1
        End If

        If IsNewerVersion(WebVersion_FormGraph, CurrentVersion_FormGraph) Or PerformForceUpdate = True Or UseAlternateMethod = True Then
            ReDim Preserve UpdateList(j)
            UpdateList(j) = VersionYear & "FormGraph.dll"
            j = j + 1
        End If

        ' Ribbon ignores UseAlternateMethod: it is listed only when newer or forced, and it is
        ' always installed to the bundle folder.
        If IsNewerVersion(WebVersion_Ribbon, CurrentVersion_Ribbon) Or PerformForceUpdate = True Then
            ReDim Preserve UpdateList(j)
            UpdateList(j) = VersionYear & "Ribbon.dll"
            j = j + 1
        End If


        Dim UpdateError As Boolean = False

        ' Nothing to install: shows the current versions, enables Force Update and skips the final
        ' message, so the window stays open unless quiet.
        If j = 0 Then
            LabelMessage = "All Files Are Up To Date"
            ProgressMessage = "File versions: " & CurrentVersion_ParameterXfmr & ", " & CurrentVersion_AddIns & ", " & CurrentVersion_Bridge & ", " & CurrentVersion_FormGraph & ", " & CurrentVersion_Ribbon
            CancelDisable = True
            ShowForceUpdate = True
            Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
            GoTo YesConnection

        Else

            Try
                Dim UpdateFolder As String

                If File.Exists(PerUserAddinFolder & "ZenvarexToolsForRevit" & VersionYear & ".addin") Then
                    UpdateFolder = PerUserInstallFolder
                Else
                    UpdateFolder = PerComputerInstallFolder
                End If


                If UseAlternateMethod = False Then

                    ' A Bridge.dll already in either UpdatedLibraries folder switches this run to
                    ' the alternate method before anything is downloaded.
                    If File.Exists(strPath & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\" & VersionYear & "Bridge.dll") Or File.Exists("C:\BradeRia\" & VersionYear & "UpdatedLibraries\" & VersionYear & "Bridge.dll") Then
                        UseAlternateMethod = True
                        GoTo StartUpdate
                    End If
                    Try
                        ' Probes whether the downloaded copy can be opened exclusively; only an
                        ' access-denied message switches to the alternate method, and other errors
                        ' are ignored.
                        Dim iFF As Int16 = FreeFile()
                        FileOpen(iFF, UpdateDownloadFolder & VersionYear & "ParameterXfmr.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(iFF)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            UseAlternateMethod = True
                            GoTo StartUpdate

                        End If
                    End Try
                    Try
                        Dim iFF As Int16 = FreeFile()
                        FileOpen(iFF, UpdateDownloadFolder & VersionYear & "AddIns.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(iFF)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            UseAlternateMethod = True
                            GoTo StartUpdate
                        End If
                    End Try
                    Try
                        Dim iFF As Int16 = FreeFile()
                        FileOpen(iFF, UpdateDownloadFolder & VersionYear & "Bridge.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(iFF)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            UseAlternateMethod = True
                            GoTo StartUpdate
                        End If
                    End Try
                    Try
                        Dim iFF As Int16 = FreeFile()
                        FileOpen(iFF, UpdateDownloadFolder & VersionYear & "FormGraph.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(iFF)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            UseAlternateMethod = True
                            GoTo StartUpdate
                        End If
                    End Try

                End If

                MyFileDownload = New WebFileDownloader
                Dim UpdatedFiles As List(Of String) = New List(Of String)

                Dim myCount As Integer = 1
                For Each myFile In UpdateList
                    If UpdateCancelled Then Exit For
                    CancelDisable = False
                    ' Counts over UpdateList.Length, e.g. "Downloading file 2 of 3" for the second
                    ' of three.
                    LabelMessage = "Downloading file " & myCount & " of " & UpdateList.Length
                    Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

                    If MyFileDownload.DownloadFileWithProgress("https://www.revittools.example/updates/" & myFile, UpdateDownloadFolder & myFile) Then
                        UpdatedFiles.Add(myFile)
                    Else
                        ' A failed download is left out of UpdatedFiles, so it is never copied and
                        ' the run ends with errors.
                        UpdateError = True
                    End If

                    myCount = myCount + 1
                Next

                ' A cancelled run ends here without a final message, leaving the window open on
                ' "Update Cancelled".
                If UpdateCancelled Then Exit Sub

                Try
                    ' Errors creating folders are ignored; a missing destination is caught by the
                    ' existence check below.
                    My.Computer.FileSystem.CreateDirectory(UpdateFolder)
                    If UseAlternateMethod = True Then
                        My.Computer.FileSystem.CreateDirectory(strPath & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\")
                    End If
                Catch ex As Exception

                End Try

                Dim i As Integer = 1
                For Each filename In UpdatedFiles
' Re-entered every 3 seconds while the destination file is held open by another process.
TryAgain:
                    LabelMessage = "Updating File " & i & " of " & UpdateList.Length
                    Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
                    Dim UpdateFileName As String = UpdateFolder & filename
                    Dim AlternateFileName As String = strPath & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\" & filename

                    ' Uses the alternate destination for every library but Ribbon, including in
                    ' default mode when an alternate copy already exists, so that copy stays
                    ' current.
                    If UseAlternateMethod = True Or File.Exists(AlternateFileName) Then
                        If filename.Contains(VersionYear & "Ribbon") = False Then
                            UpdateFileName = strPath & "\BradeRia Files\Updates\" & VersionYear & "UpdatedLibraries\" & filename
                        End If
                    End If

                    ' In default mode the destination file must already exist; if it is missing,
                    ' this library is skipped and counted as an error.
                    If File.Exists(UpdateFileName) = False And UseAlternateMethod = False Then
                        If QuietInstall = False Then
                            MsgBox("Unable to locate the install folder on this computer.  Verify that the tools are installed correctly or contact support@revittools.example if the problem persists.", , "Install Files not Found")
                        End If
                        UpdateError = True
                        GoTo NextRecord
                    End If

                    Dim RetryCopy As Boolean = False
                    Try
                        ' Opening with LockReadWrite succeeds only if no other process has the
                        ' file open; the handle is closed straight away.
                        Dim iFF As Int16 = FreeFile()
                        FileOpen(iFF, UpdateFileName, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(iFF)
                    Catch ex2 As Exception
                        ' Access denied in default mode switches non-Ribbon libraries to the
                        ' alternate method; for Ribbon, or in alternate mode, the copy is still
                        ' attempted. Any other error, such as a sharing violation, sets RetryCopy.
                        If ex2.Message.ToLower.Contains("is denied.") Then
                            If UseAlternateMethod = False And filename.Contains(VersionYear & "Ribbon") = False Then
                                UseAlternateMethod = True
                                GoTo StartUpdate
                            End If
                        Else
                            RetryCopy = True
                        End If
                    End Try

                    ' Waits with no limit, 3 seconds at a time, until the file can be opened.
                    If RetryCopy = True Then
                        LabelMessage = "Keep this window open and close Revit to continue..."
                        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))
                        System.Threading.Thread.Sleep(3000)
                        GoTo TryAgain
                    End If

                    Try

                        ' The version is recorded in the local ini only after the copy succeeds.
                        File.Copy(UpdateDownloadFolder & filename, UpdateFileName, True)

                        If filename.Contains(VersionYear & "ParameterXfmr") Then WriteValueToIni(UpdatesIni, VersionYear & "ParameterXfmr", WebVersion_ParameterXfmr)
                        If filename.Contains(VersionYear & "AddIns") Then WriteValueToIni(UpdatesIni, VersionYear & "AddIns", WebVersion_AddIns)
                        If filename.Contains(VersionYear & "Bridge") Then WriteValueToIni(UpdatesIni, VersionYear & "Bridge", WebVersion_Bridge)
                        If filename.Contains(VersionYear & "FormGraph") Then WriteValueToIni(UpdatesIni, VersionYear & "FormGraph", WebVersion_FormGraph)
                        If filename.Contains(VersionYear & "Ribbon") Then WriteValueToIni(UpdatesIni, VersionYear & "Ribbon", WebVersion_Ribbon)

                    Catch ex As Exception
                        ' The first copy failure in default mode switches to the alternate method
                        ' and rebuilds, re-downloads and reinstalls from StartUpdate.
                        If UseAlternateMethod = False Then
                            UseAlternateMethod = True
                            If QuietInstall = False Then
                                MsgBox("Failed to update using the default method.  This could be caused by lack of admin privileges.  The updater will now attempt the update using an alternate method.", , "Update Alternate Method")
                            End If
                            GoTo StartUpdate
                        Else
                            ' Ribbon failures are handled separately because Ribbon has no
                            ' alternate destination.
                            If filename.Contains(VersionYear & "Ribbon") = True Then
                                If UpdateError = False Then
                                    If QuietInstall = False Then
                                        If PerformForceUpdate = False Then
                                            MsgBox("Tools have been updated, but the ribbon interface has not.  You may need administrator privileges to update this file." & vbNewLine & vbNewLine & "THIS UPDATER WILL NOW RETRY THE FILE UPDATE AS ADMINISTRATOR." & vbNewLine & vbNewLine & "You may also try re-installing the latest version of the application from www.revittools.example" & vbNewLine & vbNewLine & ex.Message)
                                            WriteValueToIni(UpdatesIni, VersionYear & "Ribbon", WebVersion_Ribbon)
                                            ' Relaunches this executable through the shell with
                                            ' the "runas" verb, which requests elevation. It
                                            ' passes "-force" so the elevated run lists every
                                            ' library.
                                            Dim fileLocation As String = GetType(MainWindow).Assembly.Location
                                            Dim proc = New Process()
                                            proc.StartInfo.Verb = "runas"
                                            proc.StartInfo.UseShellExecute = True
                                            proc.StartInfo.FileName = fileLocation
                                            proc.StartInfo.Arguments = " -force"
                                            proc.Start()
                                            ' Silences this instance so it skips its final message
                                            ' and closes, leaving the elevated instance to report.
                                            QuietInstall = True
                                        Else
                                            MsgBox("Tools have been updated, but the ribbon interface has not." & vbNewLine & vbNewLine & "You may try re-installing the latest version of the application from www.revittools.example" & vbNewLine & vbNewLine & ex.Message)
                                        End If
                                    End If

                                    ' Records the Ribbon version even though its copy failed, so
                                    ' later runs list Ribbon again only when forced.
                                    WriteValueToIni(UpdatesIni, VersionYear & "Ribbon", WebVersion_Ribbon)
                                Else
                                    If QuietInstall = False Then
                                        MsgBox("There was an error updating the file " & filename & ".  Try running the Update again or contact support@revittools.example if the problem persists.  You may also try re-installing the latest version of the applications from www.revittools.example" & vbNewLine & vbNewLine & ex.Message)
                                    End If
                                    UpdateError = True
                                End If

                            Else
                                If QuietInstall = False Then
                                    MsgBox("There was an error updating the file " & filename & ".  Try running the Update again or contact support@revittools.example if the problem persists.  You may also try re-installing the latest version of the applications from www.revittools.example" & vbNewLine & vbNewLine & ex.Message)
                                End If
                                UpdateError = True
                            End If
                        End If
                    End Try
NextRecord:
                    i = i + 1
                Next

            Catch ex As Exception
                If QuietInstall = False Then
                    MsgBox("Error: " & ex.Message)
                End If
                UpdateError = True
            End Try
        End If

        ' UpdateUI matches each of these label texts exactly, shows the message and closes the
        ' window.
        If UpdateError = True Then
            LabelMessage = "Update Completed With Errors"
        Else
            LabelMessage = "Finished Update"
        End If

        Me.Dispatcher.BeginInvoke(New UpdateUIDelegate(AddressOf UpdateUI))

' Reached both after installing and when nothing needed updating.
YesConnection:

        If QuietInstall = True Then
            ' Only quiet runs close here; otherwise UpdateUI closes the window after the final
            ' message, or it stays open on "All Files Are Up To Date".
            Me.Dispatcher.BeginInvoke(New CloseUIDelegate(AddressOf CloseUI))
        End If

    End Sub

    Private Delegate Sub CloseUIDelegate()
    Private Sub CloseUI()
        Me.Close()
    End Sub

    Private Delegate Sub UpdateUIDelegate()

    ''' <summary>
    ''' Runs on the dispatcher thread; several queued calls may show the same values.
    ''' </summary>
    Private Sub UpdateUI()
        ProgBar.Value = ProgCurrent
        ProgBar.Maximum = ProgMax
        Label1.Content = LabelMessage
        lblProgress.Content = ProgressMessage
        CancelButton.IsEnabled = Not CancelDisable
        ForceUpdateButton.IsEnabled = ShowForceUpdate

        ' Setting QuietInstall keeps a later queued call carrying the same label from showing the
        ' box again.
        If LabelMessage = "Update Completed With Errors" Then
            If QuietInstall = False Then
                MsgBox("Update Completed With Errors", , "BradeRia Updater")
                QuietInstall = True
            End If
            Me.Close()
        End If

        If LabelMessage = "Finished Update" Then
            If QuietInstall = False Then
                MsgBox("Finished Update", , "BradeRia Updater")
                QuietInstall = True
            End If
            Me.Close()
        End If

    End Sub

    Private Sub BackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker.RunWorkerCompleted

    End Sub


    ''' <summary>
    ''' Works only once a downloader exists; its stop event then sets the cancel state.
    ''' </summary>
    Private Sub CancelButton_Click_1(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        If Not MyFileDownload Is Nothing Then
            MyFileDownload.StopDownload()
        End If
    End Sub

    Private Sub LinkLabel_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles LinkLabel.MouseDown
        Try
            System.Diagnostics.Process.Start("www.revittools.example")
        Catch ex As Exception
            MsgBox("Unable to open web page.  Please go to www.revittools.example", , "Web error")
        End Try
    End Sub

    ''' <summary>
    ''' Reruns DoWork with every library listed; the click is ignored while a run is still in
    ''' progress.
    ''' </summary>
    Private Sub ForceUpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles ForceUpdateButton.Click

        PerformForceUpdate = True
        If Not BackgroundWorker.IsBusy Then BackgroundWorker.RunWorkerAsync()


    End Sub

    Private Sub ProxyLabel_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ProxyLabel.MouseDown

        ' Shown modally, so this handler waits here until the dialog closes.
        Dim ProxySettings = New ProxySettings
        ProxySettings.ShowDialog()

    End Sub


End Class
