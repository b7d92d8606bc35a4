' Checks a set of add-in libraries against a version list downloaded from the web, downloads the
' newer ones and copies them into the install folder, with a spinning 3D model shown while it
' works. The constructor reads command-line switches and starts a BackgroundWorker whose DoWork
' does all the version checks, downloads and copies. DoWork and the download event handlers write
' shared fields, then hand them to UpdateUI through the Dispatcher, since only the UI thread may
' touch controls. When a copy is refused, the worker switches to an alternate staging folder and
' restarts its file list from the top.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Class MainWindow

    ''' <summary>
    ''' WithEvents makes each new WebFileDownloader assigned in DoWork rebind the Handles methods
    ''' below, so progress events follow whichever download is current.
    ''' </summary>
    Private WithEvents MyFileDownload As WebFileDownloader

    Public WithEvents BackgroundWorker As BackgroundWorker
    Private Const VersionYear As String = "2019"

    ''' <summary>
    ''' Two install layouts are supported: a per-user bundle under the roaming application data
    ''' folder and a per-computer bundle under common application data; DoWork picks one by testing
    ''' for the .addin manifest in PerUserAddinFolder.
    ''' </summary>
    Private UserAppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    Private AppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Private PerUserAddinFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\2019\"
    Private PerUserInstallFolder As String = UserAppDataPath & "\Autodesk\Revit\Addins\2019\ZenvarexToolsForRevit2019.bundle\Contents\"
    Private PerComputerInstallFolder As String = AppDataPath & "\Autodesk\ApplicationPlugins\ZenvarexToolsForRevit2019.bundle\Contents\"

    ''' <summary>
    ''' These fields are written on the worker thread and read by UpdateUI on the UI thread, so each
    ''' change must be followed by a Dispatcher call to UpdateUI to become visible.
    ''' </summary>
    Private ProgMax As Integer
    Private ProgCurrent As Integer
    Private LabelMessage As String
    Private ProgressMessage As String
    Private CancelDisable As Boolean
    Private UpdateCancelled As Boolean
    Private ShowForceUpdate As Boolean
    Private PerformForceUpdate As Boolean

    ''' <summary>
    ''' CurrentVersion_* come from the local Updates ini, and WebVersion_* from the downloaded
    ''' WebUpdates ini. A component is listed for download when CompareVersions(web, current)
    ''' returns a positive value.
    ''' </summary>
    Private CurrentVersion_ParameterXfmr As String
    Private CurrentVersion_AddIns As String
    Private CurrentVersion_Bridge As String
    Private CurrentVersion_FormGraph As String
    Private CurrentVersion_Ribbon As String
    Private WebVersion_ParameterXfmr As String
    Private WebVersion_AddIns As String
    Private WebVersion_Bridge As String
    Private WebVersion_FormGraph As String
    Private WebVersion_Ribbon As String

    Private QuietInstall As Boolean

    Sub New()
        InitializeComponent()

        RotateStory()

        ' Each argument is matched by substring, case-insensitively, so "-quiet", "/Quiet" or
        ' "quietmode" all hide the window and suppress message boxes, and any argument containing
        ' "force" lists every file regardless of version.
        Dim args() As String = Environment.GetCommandLineArgs
        QuietInstall = False
        PerformForceUpdate = False
        For Each argument As String In args
            If argument.ToLower.Contains("quiet") Then
                QuietInstall = True
                Me.Hide()
            End If
            If argument.ToLower.Contains("force") Then
                PerformForceUpdate = True
            End If
        Next

        ' The worker starts straight from the constructor, so the check runs as soon as the window
        ' is created, shown or not.
        BackgroundWorker = New BackgroundWorker
        BackgroundWorker.RunWorkerAsync()
    End Sub

    Private Sub RotateStory()
        Dim aStoryBoard As Animation.Storyboard
        Dim aDoubleAnimation As Animation.DoubleAnimation
        Dim aModelVisual3D As ModelVisual3D
        Dim aRotateTransform3D As RotateTransform3D


        ' All visuals share the single XAML-named myAngleRotation, so they turn together. The
        ' storyboard targets it by name, and Begin(Me) resolves that name in the window's name
        ' scope. With Angle at 0 the animation runs from 360 down to 0, one full turn about the Y
        ' axis every 10 seconds, repeated forever.
        Dim AngleRotation As AxisAngleRotation3D = myAngleRotation
        ' creates a new 3D animation for each model visual
        For Each obj In MainViewport3D.Children
            If obj.GetType() Is GetType(ModelVisual3D) Then
                aModelVisual3D = CType(obj, ModelVisual3D)
                AngleRotation.Axis = New Vector3D(0, 1, 0)
                aRotateTransform3D = New RotateTransform3D
                aRotateTransform3D.Rotation = AngleRotation
                aModelVisual3D.Transform = aRotateTransform3D
                aDoubleAnimation = New Animation.DoubleAnimation
                aDoubleAnimation.From = AngleRotation.Angle + 360
                aDoubleAnimation.To = AngleRotation.Angle
                aDoubleAnimation.AutoReverse = False
                aDoubleAnimation.RepeatBehavior = Animation.RepeatBehavior.Forever
                aDoubleAnimation.Duration = New Duration(TimeSpan.FromSeconds(10))
                aStoryBoard = New Animation.Storyboard()
                aStoryBoard.Children.Add(aDoubleAnimation)
                Animation.Storyboard.SetTargetName(aDoubleAnimation, "myAngleRotation")
                Animation.Storyboard.SetTargetProperty(aDoubleAnimation, New PropertyPath(AxisAngleRotation3D.AngleProperty))
                aStoryBoard.Begin(Me)
            End If
        Next
    End Sub

    Private Sub MyFileDownload_FileDownloadSizeObtained(ByVal iFileSize As Long) Handles MyFileDownload.FileDownloadSizeObtained
        ' Starts a fresh bar for each download: the byte count becomes the maximum and progress
        ' resets to zero.
        ProgMax = Convert.ToInt32(iFileSize)
        ProgCurrent = 0
        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
    End Sub

    Private Delegate Sub UpdateUIDelegate()
    Private Delegate Sub CloseUIDelegate()

    ''' <summary>
    ''' Raised after every completed download, including the WebUpdates ini, so the label and
    ''' disabled Cancel button are only interim until DoWork sets the next message.
    ''' </summary>
    Private Sub MyFileDownload_FileDownloadComplete() Handles MyFileDownload.FileDownloadComplete
        ProgCurrent = 0
        LabelMessage = "Comparing Version Information"
        ProgressMessage = ""
        CancelDisable = True
        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
    End Sub

    Private Sub MyFileDownload_FileDownloadFailed(ex As Exception) Handles MyFileDownload.FileDownloadFailed
        If Not QuietInstall Then MsgBox("An error has occured during download: " & ex.Message)
    End Sub

    Private Sub MyFileDownload_AmountDownloadedChanged(iNewProgress As Long) Handles MyFileDownload.AmountDownloadedChanged
        ProgressMessage = WebFileDownloader.FormatFileSize(iNewProgress) & " of " & WebFileDownloader.FormatFileSize(ProgMax) & " downloaded"
        ProgCurrent = Convert.ToInt32(iNewProgress)
        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
    End Sub

    ''' <summary>
    ''' The download loop in DoWork polls UpdateCancelled between files, and DoWork exits before
    ''' copying anything once it is set.
    ''' </summary>
    Private Sub MyFileDownload_FileDownloadStopped() Handles MyFileDownload.FileDownloadStopped
        UpdateCancelled = True
        CancelDisable = True
        LabelMessage = "Update Cancelled"
        ProgCurrent = 0
        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
    End Sub

    Private Sub BackgroundWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker.DoWork
        ' Resets per run, because ForceUpdateButton reruns this same handler on the same window.
        UpdateCancelled = False
        ShowForceUpdate = False

        ProgCurrent = 0
        ProgMax = 100
        ProgressMessage = "Waiting..."

        ' Downloaded files and both ini files are staged under the Documents folder, and
        ' CreateDirectory does nothing when the folder already exists.
        Dim MyPersonalFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        Dim TempUpdateDir As String = MyPersonalFolder & "\RFTools Files\Updates\"
        My.Computer.FileSystem.CreateDirectory(TempUpdateDir)
        Dim LocalUpdateIni As String = TempUpdateDir & "Updates" & VersionYear & ".ini"
        If IO.File.Exists(LocalUpdateIni) Then
            CurrentVersion_ParameterXfmr = GetValueFromUpdateIni(VersionYear & "ParameterXfmr", LocalUpdateIni)
            CurrentVersion_AddIns = GetValueFromUpdateIni(VersionYear & "AddIns", LocalUpdateIni)
            CurrentVersion_Bridge = GetValueFromUpdateIni(VersionYear & "Bridge", LocalUpdateIni)
            CurrentVersion_FormGraph = GetValueFromUpdateIni(VersionYear & "FormGraph", LocalUpdateIni)
            CurrentVersion_Ribbon = GetValueFromUpdateIni(VersionYear & "Ribbon", LocalUpdateIni)
        Else
            ' On first run no local ini exists, so every current version is taken as "1.0.0"; a
            ' component is then listed only if the web ini reports a version CompareVersions ranks
            ' above that.
            CreateNewUpdateIni()
            CurrentVersion_ParameterXfmr = "1.0.0"
            CurrentVersion_AddIns = "1.0.0"
            CurrentVersion_Bridge = "1.0.0"
            CurrentVersion_FormGraph = "1.0.0"
            CurrentVersion_Ribbon = "1.0.0"
        End If

        Dim WebUpdateIni As String = TempUpdateDir & "WebUpdates" & VersionYear & ".ini"
        ' A failed ini download is reported but not fatal: the web versions then fall back to
        ' "1.0.0" below, which matches a fresh install and leaves nothing listed unless a force
        ' update is requested.
        Try
            MyFileDownload = New WebFileDownloader
            MyFileDownload.DownloadFile("https://www.zenvarexprojects.com/updates/WebUpdates" & VersionYear & ".ini", WebUpdateIni)
        Catch ex As Exception
            MsgBox("Error retrieving updates: " & ex.Message, , "Unable To Connect To Web Updates")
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

        Dim PerformWindowsUpdate As Boolean = False
' Everything from here is re-entered with GoTo whenever the worker switches to the alternate
' method (PerformWindowsUpdate), which rebuilds the list and downloads again. In that mode every
' library except the ribbon is listed, and the ribbon is listed only for a newer version or a
' force update.
tryFilesAgain:
        Dim FilesToUpdate() As String
        ReDim Preserve FilesToUpdate(0)
        Dim UpdateCount As Integer = 0
        If CompareVersions(WebVersion_ParameterXfmr, CurrentVersion_ParameterXfmr) > 0 Or PerformForceUpdate Or PerformWindowsUpdate Then
            ReDim Preserve FilesToUpdate(UpdateCount)
            FilesToUpdate(UpdateCount) = VersionYear & "ParameterXfmr.dll"
            UpdateCount += 1
        End If
        If CompareVersions(WebVersion_AddIns, CurrentVersion_AddIns) > 0 Or PerformForceUpdate Or PerformWindowsUpdate Then
            ReDim Preserve FilesToUpdate(UpdateCount)
            FilesToUpdate(UpdateCount) = VersionYear & "AddIns.dll"
            UpdateCount += 1
        End If
        If CompareVersions(WebVersion_Bridge, CurrentVersion_Bridge) > 0 Or PerformForceUpdate Or PerformWindowsUpdate Then
            ReDim Preserve FilesToUpdate(UpdateCount)
            FilesToUpdate(UpdateCount) = VersionYear & "Bridge.dll"
            UpdateCount += 1
        End If
        If CompareVersions(WebVersion_FormGraph, CurrentVersion_FormGraph) > 0 Or PerformForceUpdate Or PerformWindowsUpdate Then
            ReDim Preserve FilesToUpdate(UpdateCount)
            FilesToUpdate(UpdateCount) = VersionYear & "FormGraph.dll"
            UpdateCount += 1
        End If
        If CompareVersions(WebVersion_Ribbon, CurrentVersion_Ribbon) > 0 Or PerformForceUpdate Then
            ReDim Preserve FilesToUpdate(UpdateCount)
            FilesToUpdate(UpdateCount) = VersionYear & "Ribbon.dll"
            UpdateCount += 1
        End If

        Dim FailedToUpdate As Boolean = False
        ' Nothing newer was found, so the current versions are shown and the Force Update button
        ' is enabled as the only way to reinstall.
        If UpdateCount = 0 Then
            LabelMessage = "All Files Are Up To Date"
            ProgressMessage = "File versions: " & CurrentVersion_ParameterXfmr & ", " & CurrentVersion_AddIns & ", " & CurrentVersion_Bridge & ", " & CurrentVersion_FormGraph & ", " & CurrentVersion_Ribbon
            CancelDisable = True
            ShowForceUpdate = True
            Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
        Else
            Try
                Dim InstallFolder As String
                If IO.File.Exists(PerUserAddinFolder & "ZenvarexToolsForRevit2019.addin") Then
                    InstallFolder = PerUserInstallFolder
                Else
                    InstallFolder = PerComputerInstallFolder
                End If

                If Not PerformWindowsUpdate Then
                    ' Any Bridge.dll already in either alternate library folder means an earlier
                    ' run used the alternate method, so this run switches to it before
                    ' downloading.
                    If IO.File.Exists(MyPersonalFolder & "\RFTools Files\Updates\2019UpdatedLibraries\" & VersionYear & "Bridge.dll") Or IO.File.Exists("C:\RFTools\2019UpdatedLibraries\" & VersionYear & "Bridge.dll") Then
                        PerformWindowsUpdate = True
                        GoTo tryFilesAgain
                    End If

                    ' Each probe opens the staged copy of a library with an exclusive read-write
                    ' lock and closes it at once. An access-denied message means the file cannot
                    ' be written in place, so the worker restarts in alternate mode; any other
                    ' error is ignored.
                    Try
                        Dim errFileNumber As Short = FreeFile()
                        FileOpen(errFileNumber, TempUpdateDir & VersionYear & "ParameterXfmr.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(errFileNumber)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            PerformWindowsUpdate = True
                            GoTo tryFilesAgain
                        End If
                    End Try
                    Try
                        Dim errFileNumber As Short = FreeFile()
                        FileOpen(errFileNumber, TempUpdateDir & VersionYear & "AddIns.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(errFileNumber)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            PerformWindowsUpdate = True
                            GoTo tryFilesAgain
                        End If
                    End Try
                    Try
                        Dim errFileNumber As Short = FreeFile()
                        FileOpen(errFileNumber, TempUpdateDir & VersionYear & "Bridge.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(errFileNumber)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            PerformWindowsUpdate = True
                            GoTo tryFilesAgain
                        End If
                    End Try
                    Try
                        Dim errFileNumber As Short = FreeFile()
                        FileOpen(errFileNumber, TempUpdateDir & VersionYear & "FormGraph.dll", OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(errFileNumber)
                    Catch ex As Exception
                        If ex.Message.ToLower.Contains("is denied.") Then
                            PerformWindowsUpdate = True
                            GoTo tryFilesAgain
                        End If
                    End Try
                End If

                MyFileDownload = New WebFileDownloader
                Dim DownloadedFiles As New List(Of String)
                Dim CurrentFile As Integer = 1
                ' Only files that DownloadFileWithProgress reports as successful go into
                ' DownloadedFiles, so a failed download is skipped at the copy stage instead of
                ' stopping the run.
                For Each aFile In FilesToUpdate
                    If UpdateCancelled Then Exit For
                    CancelDisable = False
                    LabelMessage = "Downloading file " & CurrentFile & " of " & FilesToUpdate.Length

                    Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
                    If MyFileDownload.DownloadFileWithProgress("https://www.zenvarexprojects.com/updates/" & aFile, TempUpdateDir & aFile) Then
                        DownloadedFiles.Add(aFile)
                    End If
                    CurrentFile += 1
                Next
                ' Returning here also skips the quiet-mode close at the end, so the window stays
                ' open showing "Update Cancelled".
                If UpdateCancelled Then Exit Sub

                ' Folder creation errors are swallowed on purpose; a missing folder then shows up
                ' below as a failed copy or the "install folder" message.
                Try
                    My.Computer.FileSystem.CreateDirectory(InstallFolder)
                    If PerformWindowsUpdate Then
                        My.Computer.FileSystem.CreateDirectory(MyPersonalFolder & "\RFTools Files\Updates\2019UpdatedLibraries\")
                    End If
                Catch ex As Exception

                End Try
                CurrentFile = 1
                For Each aFile In DownloadedFiles
                    Dim SuccessfullyUpdated As Boolean = False
                    ' The loop repeats only through Continue While, while the destination is
                    ' locked; every other path sets SuccessfullyUpdated and moves to the next
                    ' file.
                    While Not SuccessfullyUpdated
                        LabelMessage = "Updating File " & CurrentFile & " of " & FilesToUpdate.Length
                        Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
                        Dim DestinationFile As String = InstallFolder & aFile
                        ' Libraries go to the alternate folder in alternate mode, or when a copy
                        ' already exists there. The ribbon library always goes to the install
                        ' folder.
                        If (PerformWindowsUpdate Or IO.File.Exists(MyPersonalFolder & "\RFTools Files\Updates\2019UpdatedLibraries\" & aFile)) AndAlso Not aFile.Contains("2019Ribbon") Then
                            DestinationFile = MyPersonalFolder & "\RFTools Files\Updates\2019UpdatedLibraries\" & aFile
                        End If
                        ' In normal mode a copy is made only over an existing file, so a missing
                        ' destination means the tools are not installed where expected.
                        If IO.File.Exists(DestinationFile) Or PerformWindowsUpdate Then
                            Dim TestFileFailed As Boolean = False

                            ' Access denied on the destination restarts the whole run in alternate
                            ' mode (except for the ribbon, or when already in that mode). Any
                            ' other open error, such as a sharing violation from a running host
                            ' application, marks the file as busy.
                            Try
                                Dim errFileNumber As Short = FreeFile()
                                FileOpen(errFileNumber, DestinationFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                                FileClose(errFileNumber)
                            Catch ex As Exception
                                If ex.Message.ToLower.Contains("is denied.") Then
                                    If Not PerformWindowsUpdate And Not aFile.Contains("2019Ribbon") Then
                                        PerformWindowsUpdate = True
                                        GoTo tryFilesAgain
                                    End If
                                Else
                                    TestFileFailed = True
                                End If
                            End Try

                            ' Polls every 3 seconds with no limit until the destination can be
                            ' opened, so the worker blocks here as long as the file stays in use.
                            If TestFileFailed Then
                                LabelMessage = "Waiting for user to close Revit before continuing..."
                                Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
                                System.Threading.Thread.Sleep(3000)
                                Continue While
                            End If

                            Try
                                ' The local ini is updated only after a successful copy, so a
                                ' failed file is compared again on the next run. These keys are
                                ' literal and match the keys read above only while VersionYear is
                                ' "2019".
                                IO.File.Copy(TempUpdateDir & aFile, DestinationFile, True)
                                'Update Updates.ini file
                                If aFile.Contains("2019ParameterXfmr") Then
                                    WriteValueToIni(LocalUpdateIni, "2019ParameterXfmr", WebVersion_ParameterXfmr)
                                ElseIf aFile.Contains("2019AddIns") Then
                                    WriteValueToIni(LocalUpdateIni, "2019AddIns", WebVersion_AddIns)
                                ElseIf aFile.Contains("2019Bridge") Then
                                    WriteValueToIni(LocalUpdateIni, "2019Bridge", WebVersion_Bridge)
                                ElseIf aFile.Contains("2019FormGraph") Then
                                    WriteValueToIni(LocalUpdateIni, "2019FormGraph", WebVersion_FormGraph)
                                ElseIf aFile.Contains("2019Ribbon") Then
                                    WriteValueToIni(LocalUpdateIni, "2019Ribbon", WebVersion_Ribbon)
                                End If
                            Catch ex As Exception
                                ' A first copy failure in normal mode is treated as a permissions
                                ' problem: the worker switches to alternate mode and starts again
                                ' from tryFilesAgain.
                                If Not PerformWindowsUpdate Then
                                    PerformWindowsUpdate = True
                                    If Not QuietInstall Then MsgBox("Failed to update using the default method.  This could be caused by lack of admin privileges.  The updater will now attempt the update using an alternate method.", , "Update Alternate Method")
                                    GoTo tryFilesAgain
                                Else
                                    If aFile.Contains("2019Ribbon") Then
                                        If Not FailedToUpdate Then
                                            If Not QuietInstall Then
                                                If Not PerformForceUpdate Then
                                                    MsgBox("Tools have been updated, but the ribbon interface has not.  You may need administrator privileges to update this file." & vbNewLine & vbNewLine & "THIS UPDATER WILL NOW RETRY THE FILE UPDATE AS ADMINISTRATOR." & vbNewLine & vbNewLine & "You may also try re-installing the latest version of the application from www.zenvarexprojects.com" & vbNewLine & vbNewLine & ex.Message)
                                                    WriteValueToIni(LocalUpdateIni, "2019Ribbon", WebVersion_Ribbon)
                                                    ' Relaunches this same executable with the shell
                                                    ' "runas" verb to request elevation, passing
                                                    ' "-force" so the new instance lists every file.
                                                    ' Setting QuietInstall makes this instance finish
                                                    ' without further dialogs. If the elevation prompt
                                                    ' is declined, Process.Start throws and the outer
                                                    ' handler reports the error.
                                                    Dim assemblyLoc As String = GetType(MainWindow).Assembly.Location
                                                    Dim elevatedStartInfo As New ProcessStartInfo() With {
                                                            .Verb = "runas",
                                                            .UseShellExecute = True,
                                                            .FileName = assemblyLoc,
                                                            .Arguments = " -force"
                                                    }

                                                    Process.Start(elevatedStartInfo)
                                                    QuietInstall = True
                                                Else
                                                    MsgBox("Tools have been updated, but the ribbon interface has not." & vbNewLine & vbNewLine & "You may try re-installing the latest version of the application from www.zenvarexprojects.com" & vbNewLine & vbNewLine & ex.Message)
                                                End If
                                            End If
                                            ' The ribbon version is recorded even though its copy
                                            ' failed, so later runs do not offer it again unless a
                                            ' force update is requested.
                                            WriteValueToIni(LocalUpdateIni, "2019Ribbon", WebVersion_Ribbon)
                                        Else
                                            If Not QuietInstall Then MsgBox("There was an error updating the file " & aFile & ".  Try running the Update again or contact support@zenvarexprojects.com if the problem persists.  You may also try re-installing the latest version of the applications from www.zenvarexprojects.com" & vbNewLine & vbNewLine & ex.Message)
                                            FailedToUpdate = True
                                        End If
                                    Else
                                        If Not QuietInstall Then MsgBox("There was an error updating the file " & aFile & ".  Try running the Update again or contact support@zenvarexprojects.com if the problem persists.  You may also try re-installing the latest version of the applications from www.zenvarexprojects.com" & vbNewLine & vbNewLine & ex.Message)
                                        FailedToUpdate = True
                                    End If
                                End If
                            End Try
                            ' Jumps past the "install folder not found" branch, which is reached
                            ' only when the destination was missing in normal mode.
                            GoTo continueBackgroundWorker
                        End If

                        If Not QuietInstall Then MsgBox("Unable to locate the install folder on this computer.  Verify that the tools are installed correctly or contact support@zenvarexprojects.com if the problem persists.", , "Install Files not Found")
                        FailedToUpdate = True
continueBackgroundWorker:
                        SuccessfullyUpdated = True
                    End While
                    CurrentFile += 1
                Next
            Catch ex As Exception
                If Not QuietInstall Then MsgBox("Error: " & ex.Message)
                FailedToUpdate = True
            End Try

            ' UpdateUI watches for these two exact label texts to show the final message and close
            ' the window, so changing either string also needs a matching change there.
            If FailedToUpdate Then
                LabelMessage = "Update Completed With Errors"
            Else
                LabelMessage = "Finished Update"
            End If
            Me.Dispatcher.BeginInvoke(New Action(AddressOf UpdateUI))
        End If

        ' In quiet mode the window closes here even when nothing needed updating, since UpdateUI
        ' closes it only for the two final labels.
        If QuietInstall Then
            Me.Dispatcher.BeginInvoke(New Action(AddressOf CloseUI))
        End If
    End Sub
    Private Sub CloseUI()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Runs on the UI thread and copies the shared fields onto the controls. For the two final
    ''' labels it shows one message box, unless quiet, then sets QuietInstall so a second call stays
    ''' silent, and closes the window.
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
                MsgBox("Update Completed With Errors", , "RF Tools Updater")
                QuietInstall = True
            End If
            Me.Close()
        ElseIf LabelMessage = "Finished Update" Then
            If Not QuietInstall Then
                MsgBox("Finished Update", , "RF Tools Updater")
                QuietInstall = True
            End If
            Me.Close()
        End If
    End Sub


    Private Sub BackgroundWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker.RunWorkerCompleted
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CancelButton.Click
        ' Only the current download can be stopped; cancelling reaches the worker through the
        ' FileDownloadStopped handler setting UpdateCancelled.
        If MyFileDownload IsNot Nothing Then MyFileDownload.StopDownload()
    End Sub

    Private Sub LinkLabel_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles LinkLabel.MouseDown
        Try
            ' The site is opened through the shell's default handler, and any failure falls back
            ' to telling the user the address.
            Process.Start("www.zenvarexprojects.com")
        Catch ex As Exception
            MsgBox("Unable to open web page.  Please go to www.zenvarexprojects.com", , "Web error")
        End Try
    End Sub

    ''' <summary>
    ''' This button is enabled only after an "All Files Are Up To Date" result, when the worker has
    ''' already finished, and it reruns DoWork with every file listed.
    ''' </summary>
    Private Sub ForceUpdateButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles ForceUpdateButton.Click
        PerformForceUpdate = True
        BackgroundWorker.RunWorkerAsync()
    End Sub

    Private Sub ProxyLabel_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ProxyLabel.MouseDown
        ' Shows the proxy settings dialog modally, blocking this window until it closes.
        Dim PS As New ProxySettings
        PS.ShowDialog()
    End Sub
End Class
