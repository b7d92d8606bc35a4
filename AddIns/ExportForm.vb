#Region "Namespaces"
Imports System
Imports System.Diagnostics
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.DB.ExtensibleStorage
Imports System.Runtime.InteropServices
Imports System.Text

#End Region

Partial Public Class ExportForm

    ''' <summary>
    ''' Comes from the external command that opens this form. The constructor takes the application,
    ''' the active UI document and its document from it, and nothing else reads it afterwards.
    ''' </summary>
    Dim commandData As Autodesk.Revit.UI.ExternalCommandData
    Dim MyApp As Autodesk.Revit.UI.UIApplication
    Dim MyUIDoc As Autodesk.Revit.UI.UIDocument
    ''' <summary>
    ''' The document that was active when the form opened. Link discovery, the 3D view list and the
    ''' stored export path all use it. Exporting opens other documents, but this field is never
    ''' reassigned.
    ''' </summary>
    Dim MyDoc As Autodesk.Revit.DB.Document
    ''' <summary>
    ''' Stays False while the constructor and the save-folder list rebuild set control values. The
    ''' CheckedChanged and SelectedIndexChanged handlers check it, so those programmatic changes
    ''' neither toggle control states nor rewrite the ini file.
    ''' </summary>
    Dim DoneInitializing As Boolean
    ''' <summary>
    ''' Set only by the Cancel button. The export loops poll it at fixed checkpoints after
    ''' Application.DoEvents, because a click can only be handled while DoEvents pumps messages. It
    ''' is cleared at the start of each export and again at EndExport.
    ''' </summary>
    Dim HasCancelled As Boolean

    Dim MyDocsPath As String
    Dim RFToolsFilesPath As String
    ''' <summary>
    ''' The two most recent save folders, newest first, kept in the settings ini under matching key
    ''' names. Together they fill the save-location drop-down.
    ''' </summary>
    Dim ExportPathLastUsed1 As String = ""
    Dim ExportPathLastUsed2 As String = ""
    ''' <summary>
    ''' Built in the constructor as RFTools Files\RFSettings.ini under the user's Documents folder.
    ''' Every read and write of the recent folders goes through this path.
    ''' </summary>
    Dim MyIniFilePath As String = ""
    ''' <summary>
    ''' Filled once in the constructor. The export rebuilds the same display names from it so it can
    ''' map checked list entries back to documents, so links loaded after the form opened are not
    ''' offered.
    ''' </summary>
    Dim ListOfLinkedDocs As Autodesk.Revit.DB.DocumentSet = New Autodesk.Revit.DB.DocumentSet

    ''' <summary>
    ''' Created on the first export and started only while a model is being processed. Each tick
    ''' looks for known pop-up windows and presses a button in them.
    ''' </summary>
    Dim timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' Timer interval in milliseconds: 1000 means the windows are scanned about once a second while
    ''' a model is processed.
    ''' </summary>
    Dim timer_interval As Integer = 1000
    Dim timer_attempts As Integer


    ''' <summary>
    ''' messageString acts as a gate for users outside the accepted domains. After the gate, the
    ''' constructor loads the recent folders, the link list and the 3D view names, in that order.
    ''' DoneInitializing is set only at the very end.
    ''' </summary>
    Public Sub New(ByVal RevitData As Autodesk.Revit.UI.ExternalCommandData, ByVal messageString As String)
        HasCancelled = False
        DoneInitializing = False
        commandData = RevitData
        MyApp = commandData.Application
        MyUIDoc = MyApp.ActiveUIDocument
        MyDoc = MyApp.ActiveUIDocument.Document

        ' This call is required by the designer.
        InitializeComponent()

        ' Unless the Windows user domain matches one of the two accepted values, the form
        ' continues only when messageString contains the expected marker. Otherwise it shows a
        ' message and returns early, leaving the lists empty and DoneInitializing False.
        If Environment.UserDomainName.ToUpper.Contains("GARNETRA") = False And Environment.UserDomainName.ToUpper <> "TT" Then
            If messageString.Contains("RFProjects") = False Then
                MsgBox("Unable to initialize form.", vbOKOnly, "ERROR CODE: ID-10-T")
                Exit Sub
            End If
        End If

        'Initialize folders for storage in User Documents Folder
        MyDocsPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        ' The settings folder lives under the user's Documents. CreateDirectory does nothing if
        ' the folder already exists, so this runs safely on every open.
        RFToolsFilesPath = MyDocsPath & "\RFTools Files\"
        My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath)
        MyIniFilePath = RFToolsFilesPath & "RFSettings.ini"

        'Get the User Profile Path
        Dim userProfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)

        'Set the Location last used to be the User's Documents Folder
        If IO.File.Exists(MyIniFilePath) Then
            ' Both recent folders are read through FileRoutines only when the ini file exists; on
            ' a first run they keep their empty initial values.
            ExportPathLastUsed1 = FileRoutines.ReadValueFromIni("ExportPathLastUsed1", MyIniFilePath)
            ExportPathLastUsed2 = FileRoutines.ReadValueFromIni("ExportPathLastUsed2", MyIniFilePath)
        End If
        ' Makes sure the drop-down always has at least one entry. On a first run the Documents
        ' folder, with a trailing backslash, becomes the newest path and is written back to the
        ' ini.
        If ExportPathLastUsed1 = "" Then
            ExportPathLastUsed1 = MyDocsPath & "\"
            FileRoutines.WriteorCreateValueAndIni(MyIniFilePath, "ExportPathLastUsed1", ExportPathLastUsed1)
        End If
        SaveLocationComboBox.Items.Clear()
        SaveLocationComboBox.Items.Add(ExportPathLastUsed1)
        If ExportPathLastUsed2 <> "" Then SaveLocationComboBox.Items.Add(ExportPathLastUsed2)

        ' A folder stored inside the model itself takes precedence over the per-user ini history.
        ' It is added to the list if missing and shown as the current choice. For example, a model
        ' last exported to D:\Out\ opens with D:\Out\ selected even if the ini lists other
        ' folders.
        Dim MyStoredPath As String = RetrieveStoredExportPath()
        If MyStoredPath <> "" Then
            If SaveLocationComboBox.Items.Contains(MyStoredPath) = False Then SaveLocationComboBox.Items.Add(MyStoredPath)
            SaveLocationComboBox.Text = MyStoredPath
        Else
            SaveLocationComboBox.Text = ExportPathLastUsed1
        End If

        ' Only link documents that are currently loaded come back, one per distinct document, even
        ' if a link is placed several times.
        ListOfLinkedDocs = GetLinkedDocuments(MyDoc)
        For Each LinkedDoc As Autodesk.Revit.DB.Document In ListOfLinkedDocs
            ' The display name is the central (or file) name. When two loaded links share that
            ' name, the workshared ones get "_" plus their central GUID, so the entries differ.
            ' ExportButton_Click repeats exactly this naming to match checked entries, so any
            ' change here must be mirrored there.
            Dim MoreThanOnce As Boolean = False
            Dim CountOfSameName As Integer = 0
            Dim TestCentralName As String = GetDocCentralName(LinkedDoc)
            For Each CompareDoc As Autodesk.Revit.DB.Document In ListOfLinkedDocs
                Dim CompareName As String = GetDocCentralName(CompareDoc)
                If CompareName = TestCentralName Then
                    CountOfSameName = CountOfSameName + 1
                    ' Counting includes the document itself, so a count above 1 means a second
                    ' link shares the name; the scan stops as soon as that is known.
                    If CountOfSameName > 1 Then
                        MoreThanOnce = True
                        Exit For
                    End If
                End If
            Next
            ' Example: two links both named Site.rvt from different centrals become
            ' "Site.rvt_<guid A>" and "Site.rvt_<guid B>". A link that is not workshared keeps the
            ' bare name, even when the name is shared.
            If MoreThanOnce Then
                If LinkedDoc.IsWorkshared Then
                    Try
                        ' Reading the central GUID can throw. The user is told, and the entry gets
                        ' the "_ErrorReadingGUID" suffix instead so the list can still be built.
                        TestCentralName = TestCentralName & "_" & LinkedDoc.WorksharingCentralGUID.ToString
                    Catch ex As Exception
                        MsgBox("Error reading Central GUID of model '" & TestCentralName & "'" & vbNewLine & vbNewLine & ex.Message)
                        TestCentralName = TestCentralName & "_ErrorReadingGUID"
                    End Try
                End If
            End If
            ' Every link starts checked. The list is sorted, so display order is alphabetical
            ' rather than collection order.
            LinksCheckedListBox.Items.Add(TestCentralName)
            LinksCheckedListBox.SetItemChecked(LinksCheckedListBox.Items.IndexOf(TestCentralName), True)
        Next

        ' Only the names of 3D views in the current model are listed. At export time each model is
        ' searched again for a 3D view with the same name, so a checked view is exported from a
        ' link only if that link has an identically named 3D view.
        Dim collector As FilteredElementCollector = _
            New FilteredElementCollector(MyDoc).OfCategory(BuiltInCategory.OST_Views).OfClass(GetType(View3D))
        For Each threeDView As View3D In collector
            ViewNamesCheckedListBox.Items.Add(threeDView.ViewName)
        Next

        ' Set last, so the control changes made during setup (such as SaveLocationComboBox.Text)
        ' reach the change handlers while they still ignore events.
        DoneInitializing = True
    End Sub
    ''' <summary>
    ''' Callback for User32.EnumWindows, called once per top-level window. Titles are read into a
    ''' 256-character buffer, so longer titles are cut short. The first window whose title matches
    ''' one of the dialog texts, or is exactly "revit" in any case, has its child controls scanned
    ''' for a button to press. Returning False then ends the scan, so at most one dialog is handled
    ''' per timer tick.
    ''' </summary>
    Public Function EnumWindowsProc(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean
        Dim sb As StringBuilder = New StringBuilder(256)
        User32.GetWindowText(hwnd, sb, sb.Capacity)
        Dim strTitle As String = sb.ToString()
        ' Untitled windows are skipped; returning True keeps the enumeration going.
        If strTitle.Length = 0 Then Return True
        ' The empty Then branch lets matching windows fall through to the child scan, while every
        ' other title returns True and the scan moves on.
        If strTitle.Contains("Elements Lost") Or strTitle.Contains("Navisworks NWC Exporter") Or strTitle.ToLower = "revit" Then
        Else
            Return True
        End If
        ' The same hwnd is handed to EnumChildWindows so EnumChildProc can look for a button among
        ' this window's children.
        User32.EnumChildWindows(hwnd, AddressOf EnumChildProc, 0)
        Return False ' false causes it to stop EnumWindows()
    End Function
    ''' <summary>
    ''' Callback for EnumChildWindows. It presses the first child whose caption contains "Close" or
    ''' "OK" (matched case-sensitively) or "yes" (any case). Returning False stops the child scan,
    ''' so only one button is pressed per dialog.
    ''' </summary>
    Public Function EnumChildProc(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean
        Dim sb As StringBuilder = New StringBuilder(256)
        User32.GetWindowText(hwnd, sb, sb.Capacity)
        Dim strTitle As String = sb.ToString()
        If strTitle.Length = 0 Then Return True
        If strTitle.Contains("Close") Or strTitle.Contains("OK") Or strTitle.ToLower.Contains("yes") Then
        Else
            Return True
        End If
        ' The button is shown as pushed and then sent a left-button down and up with lParam 0,
        ' meaning a click at the button's top-left client point. This makes the button act as if
        ' it were clicked.
        User32.SendMessage(hwnd, User32.BM_SETSTATE, 1, 0)
        User32.SendMessage(hwnd, User32.WM_LBUTTONDOWN, 0, 0)
        User32.SendMessage(hwnd, User32.WM_LBUTTONUP, 0, 0)
        User32.SendMessage(hwnd, User32.BM_SETSTATE, 1, 0)
        Return False ' false causes it to stop EnumChildWindows()
    End Function
    ''' <summary>
    ''' The timer is stopped while the window scan runs and restarted afterwards, so the next
    ''' interval starts counting only after the current scan has finished.
    ''' </summary>
    Sub timer1_Tick(ByVal sender As Object, ByVal e As EventArgs)
        timer1.Stop()
        User32.EnumWindows(AddressOf EnumWindowsProc, 0)
        timer1.Start()
    End Sub
    ''' <summary>
    ''' Runs the whole export on the UI thread. First it validates and stores the folder and builds
    ''' shared options. Then it processes the current model, creates the optional links subfolder
    ''' and processes each checked link. Every model goes through copy, open detached, optional CAD
    ''' removal, save and NWC export, and errors are gathered into a single report at the end.
    ''' </summary>
    Private Sub ExportButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportButton.Click
        'Add a hook to an external timer to "capture" dialogs that come up from saving
        If timer1 Is Nothing Then timer1 = New System.Windows.Forms.Timer
        ' The timer interval and Tick handler are set on every click, the handler replacing the
        ' one of an earlier click; the timer itself is created only once.
        timer1.Interval = timer_interval
        RemoveHandler timer1.Tick, AddressOf timer1_Tick
        AddHandler timer1.Tick, AddressOf timer1_Tick
        HasCancelled = False

        Dim ExportRoot As String = SaveLocationComboBox.Text
        ' Directory.Exists is False for an empty or missing path, so a blank save location also
        ' stops here before anything is written.
        If IO.Directory.Exists(ExportRoot) = False Then
            MsgBox("Please select a valid save path above.  Unable to locate the path specified: " & ExportRoot, vbOKOnly, "Specify Save Path")
            Exit Sub
        End If
        If ExportRoot <> "" Then
            ' A trailing backslash is added so file names can be joined directly: "D:\Out" becomes
            ' "D:\Out\".
            If Strings.Right(ExportRoot, 1) <> "\" Then ExportRoot = ExportRoot & "\"
        Else
            MsgBox("No path specified.", vbOKOnly, "No Path Specified.")
            Exit Sub
        End If

        ' The chosen root is written into the current model before any model is processed. That
        ' write runs in its own transaction on MyDoc.
        SetStoredExportPath(ExportRoot)

        ' Timing covers the whole run, including open and save time. The elapsed time is shown in
        ' the final message box.
        Dim stp As New Stopwatch()
        stp.Start()

        ' Collects messages separated by new lines. Most additions first check Contains, so the
        ' same text is not repeated. Any content at all switches the final box to the warnings
        ' version.
        Dim ErrorString As String = ""

        'Get user options
        Dim ExportRVT As Boolean = ExportRVTCheckBox.Checked
        ' These choices are read once here, so the values used for every model are those set when
        ' Export was clicked.
        Dim ExportNWC As Boolean = ExportNWCCheckBox.Checked
        Dim AutoSplitLevels As Boolean = AutoSplitLevelsCheckBox.Checked
        Dim IsEntireModel As Boolean = WholeProjectRadioButton.Checked
        Dim ExportLinksInNWC As Boolean = IncludeNWCLinksCheckBox.Checked

        ' A single options object is shared by every model in the run. ExportScope and ViewId are
        ' overwritten before each NWC export, so each call sees only what was set just before it.
        Dim navisworksExpOptions As NavisworksExportOptions = New NavisworksExportOptions()
        ' The other NWC settings here (element properties on, missing materials not searched) are
        ' fixed for every model. Level splitting and the inclusion of linked files come from the
        ' user's choices.
        navisworksExpOptions.ConvertElementProperties = True
        ' The coordinate system follows the Internal radio button; any other state, including the
        ' designer default, gives Shared.
        If RadioButtonInternalCoordinates.Checked Then
            navisworksExpOptions.Coordinates = NavisworksCoordinates.Internal
        Else
            navisworksExpOptions.Coordinates = NavisworksCoordinates.Shared
        End If
        navisworksExpOptions.DivideFileIntoLevels = AutoSplitLevels
        navisworksExpOptions.ExportLinks = ExportLinksInNWC
        navisworksExpOptions.FindMissingMaterials = False

        Dim saveAsOpts As SaveAsOptions = New SaveAsOptions()
        ' Existing files at the target are overwritten. SaveAsCentral makes each detached
        ' workshared copy a central model in its own right at the export path, and
        ' AskUserToSpecify sets how worksets are offered when that copy is opened later.
        saveAsOpts.OverwriteExistingFile = True
        Dim worksharingOpts As WorksharingSaveAsOptions = New WorksharingSaveAsOptions()
        worksharingOpts.SaveAsCentral = True
        worksharingOpts.OpenWorksetsDefault = SimpleWorksetConfiguration.AskUserToSpecify
        saveAsOpts.SetWorksharingOptions(worksharingOpts)

        ' Used for documents that are not workshared, which are saved where they were opened: the
        ' copy in the export folder, or the model's own path when the current model is used
        ' directly.
        Dim SaveOpt As New SaveOptions()

        Try

            ' Rebuilds each link's display name exactly as the constructor did, then keeps the
            ' documents whose name is checked. Unlike the constructor, a failure to read the GUID
            ' here is not caught locally.
            Dim LinkedDocsToExport As New DocumentSet
            For Each LinkedDoc As Autodesk.Revit.DB.Document In ListOfLinkedDocs
                Dim MoreThanOnce As Boolean = False
                Dim CountOfSameName As Integer = 0
                Dim TestCentralName As String = GetDocCentralName(LinkedDoc)
                For Each CompareDoc As Autodesk.Revit.DB.Document In ListOfLinkedDocs
                    Dim CompareName As String = GetDocCentralName(CompareDoc)
                    If CompareName = TestCentralName Then
                        CountOfSameName = CountOfSameName + 1
                        If CountOfSameName > 1 Then
                            MoreThanOnce = True
                            Exit For
                        End If
                    End If
                Next
                If MoreThanOnce Then
                    If LinkedDoc.IsWorkshared Then
                        TestCentralName = TestCentralName & "_" & LinkedDoc.WorksharingCentralGUID.ToString
                    End If
                End If
                ' The check is by string value against the list entries. A change in naming on
                ' either side means checked links would silently be skipped.
                If LinksCheckedListBox.CheckedItems.Contains(TestCentralName) Then LinkedDocsToExport.Insert(LinkedDoc)
            Next

            CancelButton.Visible = True
            Dim TotalCount As Integer = 0
            ' Example: with the current model checked and three links checked, TotalCount is 4 and
            ' the progress bar reaches 4 after the last model.
            If CurrentModelCheckBox.Checked = True Then TotalCount = 1
            TotalCount = TotalCount + LinkedDocsToExport.Size
            ExportButton.Visible = False
            Dim ProgressCount As Integer = 0
            ProgressBar1.Maximum = TotalCount
            ProgressBar1.Value = 0
            ProgressBar1.Visible = True
            ProgressLabel.Text = ""
            ProgressLabel.Visible = True
            ' The Export button is hidden and Cancel shown, so a second export cannot start during
            ' this run. The refresh paints that before the blocking work begins.
            Me.Refresh()

            'Add Dialog Box hooks to allow for closing family window docs without saving
            AddHandler MyApp.DialogBoxShowing, AddressOf AppDialogShowingHandler
            AddHandler MyApp.Application.FailuresProcessing, AddressOf Application_FailuresProcessing

            Dim user As String = MyApp.Application.LoginUserId.ToString() ' Current user name
            Dim collabcachepath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            ' The local collaboration cache for this Revit version and user:
            ' LocalApplicationData\Autodesk\Revit\Autodesk Revit
            ' <version>\CollaborationCache\<user>\. Server-hosted models are copied from here.
            collabcachepath = collabcachepath & "\Autodesk\Revit\Autodesk Revit " & MyApp.Application.VersionNumber & "\CollaborationCache\" & user & "\" 'Path to CollaborationCache

            'Open each document, save-as
            Dim RVTDoc As Autodesk.Revit.DB.Document = Nothing
            If CurrentModelCheckBox.Checked = True Then
                ' The dialog scan runs only while a model is processed; the timer is stopped again
                ' once the model is done.
                timer1.Start()
                ProgressCount = ProgressCount + 1
                If HasCancelled = True Then
                    If ErrorString.Contains("User Cancelled.") = False Then ErrorString = ErrorString & vbNewLine & "User Cancelled."
                    GoTo EndExport
                End If

                'Copy .rvt file to target location
                Dim sSourceFile As String = ""
                ' For a workshared model the central's user-visible path names the output file. In
                ' VB, "= Nothing" on a String is also True for "", so an empty central path falls
                ' back to PathName as well.
                If MyDoc.IsWorkshared Then
                    If MyDoc.GetWorksharingCentralModelPath IsNot Nothing Then
                        sSourceFile = Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(MyDoc.GetWorksharingCentralModelPath)
                    End If
                End If
                If sSourceFile = Nothing Then sSourceFile = MyDoc.PathName

                ' Only the file name is kept: a source of \\srv\proj\Tower.rvt is written as
                ' ExportRoot & "Tower.rvt".
                Dim RVTFileName As String = System.IO.Path.GetFileName(sSourceFile)
                ProgressLabel.Text = "Copying model " & ProgressCount & " of " & TotalCount & ": " & RVTFileName
                ProgressLabel.Refresh()
                Dim MyPath As Autodesk.Revit.DB.ModelPath = Nothing
                If MyDoc.IsWorkshared Then MyPath = MyDoc.GetWorksharingCentralModelPath
                Dim FileLocation As String
                Dim isServer As Boolean = False
                ' Server-hosted centrals are read from the cache file named by the project and
                ' model GUIDs. Any other model is read from the open document's PathName, which
                ' for a workshared model is its local copy.
                If MyPath IsNot Nothing Then
                    If MyPath.ServerPath Then
                        isServer = True
                        Dim projGUID As String = MyPath.GetProjectGUID().ToString()
                        Dim modString As String = MyPath.GetModelGUID().ToString()
                        'example: ...\CollaborationCache\<user>\<project GUID>\<model GUID>.rvt
                        FileLocation = collabcachepath & projGUID & "\" & modString & ".rvt"
                    Else
                        'Unknown
                        FileLocation = MyDoc.PathName
                    End If
                Else
                    FileLocation = MyDoc.PathName
                End If

                ' If the expected file is missing, the model is skipped with a message naming both
                ' the file and the path searched, and the progress bar still advances.
                If IO.File.Exists(FileLocation) Then
                    Dim currentFile As Autodesk.Revit.DB.Document
                    ' The file is copied and reopened only when a detached .rvt is requested, CAD
                    ' links are to be removed or the model is server-hosted. The copy is opened
                    ' detached with worksets preserved and all worksets open, and becomes the
                    ' active document. Otherwise the open model itself is used, so the NWC is
                    ' exported from it without making a copy.
                    If ExportRVTCheckBox.Checked Or isServer Or RemoveCADLinksCheckBox.Checked Then
                        IO.File.Copy(FileLocation, ExportRoot & RVTFileName, True)
                        Dim OptOpen As OpenOptions = New OpenOptions()
                        OptOpen.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets
                        Dim worksetConfig As WorksetConfiguration = _
                                New WorksetConfiguration(WorksetConfigurationOption.OpenAllWorksets)
                        OptOpen.SetOpenWorksetsConfiguration(worksetConfig)
                        Dim MP As ModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(ExportRoot & RVTFileName)
                        Dim uidoc As Autodesk.Revit.UI.UIDocument = MyApp.OpenAndActivateDocument(MP, OptOpen, False)
                        currentFile = uidoc.Document
                    Else
                        currentFile = MyDoc
                    End If
                    ' Close(False) discards any unsaved changes in the previous copy. Exceptions
                    ' are ignored so the run continues even if that document cannot be closed.
                    If RVTDoc IsNot Nothing Then
                        Try
                            RVTDoc.Close(False)
                        Catch ex As Exception
                            Dim ErrorMessage As String = ""
                        End Try
                    End If
                    RVTDoc = currentFile
                    ' Pumps messages so a Cancel click can register; this is one of the
                    ' checkpoints where the run can stop.
                    Application.DoEvents()
                    If HasCancelled = True Then
                        If ErrorString.Contains("User Cancelled.") = False Then ErrorString = ErrorString & vbNewLine & "User Cancelled."
                        GoTo EndExport
                    End If
                    'If Remove CAD Links is checked, delete all CAD Instances from model
                    If RemoveCADLinksCheckBox.Checked Then
                        Dim LstDeletedIDs As List(Of Element) = New List(Of Element)
                        Dim trans As New Transaction(RVTDoc, "RemoveCAD")
                        trans.Start()
                        Dim collector As FilteredElementCollector = New FilteredElementCollector(RVTDoc)
                        Dim CADs As ICollection(Of Element)
                        Dim filter As ElementFilter = New ElementClassFilter(GetType(ImportInstance))
                        CADs = collector.WherePasses(filter).ToElements()
                        For Each CADElement As Element In CADs
                            If Not (LstDeletedIDs.Contains(CADElement)) Then LstDeletedIDs.Add(CADElement)
                        Next
                        For Each TheElement As Element In LstDeletedIDs
                            Try
                                If TheElement Is Nothing = False Then RVTDoc.Delete(TheElement.Id)
                            Catch ex As Exception
                                Dim MyError As String = ""
                            End Try
                        Next
                        trans.Commit()
                    End If
                    Try
                        If ExportRVT Then
                            ProgressLabel.Text = "Saving detached model " & ProgressCount & " of " & TotalCount & ": " & RVTFileName
                            ProgressLabel.Refresh()
                            ' A workshared copy is saved as a new central at the export path. A
                            ' non-workshared one is saved in place, since the opened document
                            ' already sits at the export path when it was copied. A failure is
                            ' recorded and the NWC step still runs.
                            If RVTDoc.IsWorkshared Then
                                RVTDoc.SaveAs(ExportRoot & RVTFileName, saveAsOpts)
                            Else
                                RVTDoc.Save(SaveOpt)
                            End If
                        End If
                    Catch ex As Exception
                        If ErrorString.Contains(ex.Message) = False Then ErrorString = ErrorString & vbNewLine & ex.Message
                    End Try
                    Application.DoEvents()
                    If HasCancelled = True Then
                        If ErrorString.Contains("User Cancelled.") = False Then ErrorString = ErrorString & vbNewLine & "User Cancelled."
                        GoTo EndExport
                    End If
                    Try
                        If ExportNWC Then
                            ProgressLabel.Text = "Creating .nwc for model " & ProgressCount & " of " & TotalCount & ": " & RVTFileName
                            ProgressLabel.Refresh()

                            ' Whole-model export names the file by changing the extension of the
                            ' file name: Tower.rvt becomes Tower.nwc in ExportRoot.
                            If IsEntireModel Then
                                navisworksExpOptions.ExportScope = NavisworksExportScope.Model
                                RVTDoc.Export(ExportRoot,
                                         IO.Path.ChangeExtension(RVTFileName, "nwc"),
                                         navisworksExpOptions)
                            Else
                                ' One NWC is made for each checked view name that exists as a 3D
                                ' view in this model, named after the model and the view: for
                                ' example Tower.rvt with view "Coord" gives Tower-Coord.nwc. A
                                ' missing view adds one message per model and view name.
                                navisworksExpOptions.ExportScope = NavisworksExportScope.View
                                Dim collector As FilteredElementCollector =
                                    New FilteredElementCollector(RVTDoc).OfCategory(BuiltInCategory.OST_Views).OfClass(GetType(View3D))
                                For Each selectedViewName As String In ViewNamesCheckedListBox.CheckedItems
                                    Dim ViewID As ElementId = Nothing
                                    For Each threeDView As View3D In collector
                                        If selectedViewName = threeDView.ViewName Then
                                            ViewID = threeDView.Id
                                            navisworksExpOptions.ViewId = ViewID
                                            Exit For
                                        End If
                                    Next

                                    If Not ViewID Is Nothing Then
                                        RVTDoc.Export(ExportRoot,
                                              RVTFileName.Replace(".rvt", "-") & selectedViewName & ".nwc",
                                              navisworksExpOptions)
                                    Else
                                        Dim NotFoundMessage As String = "View: " & selectedViewName & " not found in model: " & RVTFileName

                                        If ErrorString.Contains(NotFoundMessage) = False Then ErrorString = ErrorString & vbNewLine & NotFoundMessage
                                    End If
                                Next selectedViewName
                            End If
                        End If
                    Catch ex As Exception
                        If ErrorString.Contains(ex.Message) = False Then ErrorString = ErrorString & vbNewLine & ex.Message
                    End Try

                Else
                    ErrorString = ErrorString & vbNewLine & "Unable to locate file: " & RVTFileName & vbNewLine & "At expected location: " & FileLocation
                End If
                ' The progress bar advances once per model whatever the outcome, and the timer is
                ' stopped so no dialogs are pressed between models.
                ProgressBar1.Value = ProgressBar1.Value + 1
                ProgressBar1.Refresh()
                Application.DoEvents()
                timer1.Stop()
            End If  'End If to skip exporting the current document if the box is not checked

            ' ExportRoot is redirected for the links only; the current model has already been
            ' written to the root. If the folder cannot be created, ExportRoot is left unchanged
            ' and the links go to the root.
            If CreateLinksSubfolderCheckBox.Checked Then
                If LinkSubfolderTextBox.Text <> "" Then
                    Try
                        My.Computer.FileSystem.CreateDirectory(ExportRoot & LinkSubfolderTextBox.Text)
                        ExportRoot = ExportRoot & LinkSubfolderTextBox.Text
                        If ExportRoot <> "" Then
                            If Strings.Right(ExportRoot, 1) <> "\" Then ExportRoot = ExportRoot & "\"
                        End If

                    Catch ex As Exception
                        ErrorString = ErrorString & vbNewLine & "Unable to create subfolder: " & LinkSubfolderTextBox.Text
                    End Try
                End If
            End If

            'open each doc if workshared and re-save detached
            For Each LinkedDoc As Autodesk.Revit.DB.Document In LinkedDocsToExport
                ' Each link gets the same steps as the current model, except that links are always
                ' copied and reopened detached, never exported from the loaded link document
                ' itself.
                timer1.Start()
                ProgressCount = ProgressCount + 1
                ' Unlike the current-model checks, the cancel message here is added without
                ' checking whether it is already present.
                If HasCancelled = True Then
                    ErrorString = ErrorString & vbNewLine & "User Cancelled."
                    GoTo EndExport
                End If

                'Copy .rvt file to target location
                Dim sSourceFile As String = Nothing
                If LinkedDoc.IsWorkshared Then
                    If LinkedDoc.GetWorksharingCentralModelPath IsNot Nothing Then
                        sSourceFile = Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(LinkedDoc.GetWorksharingCentralModelPath)
                    End If
                End If
                If sSourceFile = Nothing Then sSourceFile = LinkedDoc.PathName

                Dim RVTFileName As String = System.IO.Path.GetFileName(sSourceFile)

                ' Counts how many checked links share this file name. Any second match sends the
                ' copy to its own subfolder, so files with the same name do not land on the same
                ' path.
                Dim MoreThanOnce As Boolean = False
                Dim CountOfSameName As Integer = 0
                For Each CompareDoc As Autodesk.Revit.DB.Document In LinkedDocsToExport
                    Dim CompareFileName As String = Nothing

                    If CompareDoc.IsWorkshared Then
                        If CompareDoc.GetWorksharingCentralModelPath IsNot Nothing Then
                            CompareFileName = Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(CompareDoc.GetWorksharingCentralModelPath)
                        End If
                    End If
                    If CompareFileName = Nothing Then CompareFileName = CompareDoc.PathName

                    CompareFileName = System.IO.Path.GetFileName(CompareFileName)

                    If CompareFileName = RVTFileName Then
                        CountOfSameName = CountOfSameName + 1
                        If CountOfSameName > 1 Then
                            MoreThanOnce = True
                            Exit For
                        End If
                    End If
                Next


                Dim LinkSubfolder As String = ""
                ' Workshared duplicates go to "Link_" plus the final 12 characters of the central
                ' GUID string. Others share "Link_Duplicate\". If the folder cannot be created,
                ' the subfolder is dropped and the file goes to ExportRoot.
                If MoreThanOnce Then
                    LinkSubfolder = "Link_Duplicate\"
                    If LinkedDoc.IsWorkshared Then
                        LinkSubfolder = "Link_" & Strings.Right(LinkedDoc.WorksharingCentralGUID.ToString, 12) & "\"
                    End If
                    Try
                        My.Computer.FileSystem.CreateDirectory(ExportRoot & LinkSubfolder)
                    Catch ex As Exception
                        ErrorString = ErrorString & vbNewLine & "Unable to create subfolder: " & LinkSubfolder
                        LinkSubfolder = ""
                    End Try
                End If

                Try
                    ProgressLabel.Text = "Copying model " & ProgressCount & " of " & TotalCount & ": " & RVTFileName
                    ProgressLabel.Refresh()

                    Dim MyPath As Autodesk.Revit.DB.ModelPath = Nothing
                    If LinkedDoc.IsWorkshared Then MyPath = LinkedDoc.GetWorksharingCentralModelPath
                    Dim FileLocation As String
                    Dim isServer As Boolean = False
                    If MyPath IsNot Nothing Then
                        If MyPath.ServerPath Then
                            isServer = True
                            Dim projGUID As String = MyPath.GetProjectGUID().ToString()
                            Dim modString As String = MyPath.GetModelGUID().ToString()
                            'example: ...\CollaborationCache\<user>\<project GUID>\LinkedModels\<model GUID>.rvt
                            FileLocation = collabcachepath & projGUID & "\LinkedModels\" & modString & ".rvt"
                        Else
                            'Unknown
                            FileLocation = LinkedDoc.PathName
                        End If
                    Else
                        FileLocation = LinkedDoc.PathName
                    End If

                    If IO.File.Exists(FileLocation) Then
                        ' The copy is overwritten if present. Reopening it detached means the save
                        ' and NWC export work on this copy, not on the loaded link.
                        IO.File.Copy(FileLocation, ExportRoot & LinkSubfolder & RVTFileName, True)

                        'Open and Save-as each file
                        Dim OptOpen As OpenOptions = New OpenOptions()
                        OptOpen.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets
                        Dim worksetConfig As WorksetConfiguration = _
                                New WorksetConfiguration(WorksetConfigurationOption.OpenAllWorksets)
                        OptOpen.SetOpenWorksetsConfiguration(worksetConfig)
                        Dim MP As ModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(ExportRoot & LinkSubfolder & RVTFileName)
                        Dim uidoc As Autodesk.Revit.UI.UIDocument = MyApp.OpenAndActivateDocument(MP, OptOpen, False)

                        Dim rvtFile As Autodesk.Revit.DB.Document = uidoc.Document
                        ' The current model, when it was exported without a copy, stays open.
                        If RVTDoc IsNot Nothing AndAlso RVTDoc IsNot MyDoc Then
                            Try
                                RVTDoc.Close(False)
                            Catch ex As Exception
                                Dim ErrorMessage As String = ""
                            End Try
                        End If
                        ' From here RVTDoc and rvtFile refer to the same document. RVTDoc keeps it
                        ' so the next model, or nothing, closes it.
                        RVTDoc = rvtFile
                        Application.DoEvents()
                        If HasCancelled = True Then
                            ErrorString = ErrorString & vbNewLine & "User Cancelled."
                            GoTo EndExport
                        End If
                        'If Remove CAD Links is checked, delete all CAD Instances from model
                        If RemoveCADLinksCheckBox.Checked Then
                            Dim LstDeletedIDs As List(Of Element) = New List(Of Element)
                            Dim trans As New Transaction(rvtFile, "RemoveCAD")
                            trans.Start()
                            Dim collector As FilteredElementCollector = New FilteredElementCollector(rvtFile)
                            Dim CADs As ICollection(Of Element)
                            Dim filter As ElementFilter = New ElementClassFilter(GetType(ImportInstance))
                            CADs = collector.WherePasses(filter).ToElements()
                            For Each CADElement As Element In CADs
                                If Not (LstDeletedIDs.Contains(CADElement)) Then LstDeletedIDs.Add(CADElement)
                            Next
                            For Each TheElement As Element In LstDeletedIDs
                                Try
                                    If TheElement Is Nothing = False Then rvtFile.Delete(TheElement.Id)
                                Catch ex As Exception
                                    Dim MyError As String = ""
                                End Try
                            Next
                            trans.Commit()
                        End If
                        Try
                            If ExportRVT Then
                                ProgressLabel.Text = "Saving detached model " & ProgressCount & " of " & TotalCount & ": " & RVTFileName
                                ProgressLabel.Refresh()
                                If rvtFile.IsWorkshared Then
                                    rvtFile.SaveAs(ExportRoot & LinkSubfolder & RVTFileName, saveAsOpts)
                                Else
                                    rvtFile.Save(SaveOpt)
                                End If
                            End If
                        Catch ex As Exception
                            If ErrorString.Contains(ex.Message) = False Then ErrorString = ErrorString & vbNewLine & ex.Message
                        End Try
                        Application.DoEvents()
                        If HasCancelled = True Then
                            ErrorString = ErrorString & vbNewLine & "User Cancelled."
                            GoTo EndExport
                        End If
                        Try
                            If ExportNWC Then
                                ProgressLabel.Text = "Creating .nwc for model " & ProgressCount & " of " & TotalCount & ": " & RVTFileName
                                ProgressLabel.Refresh()

                                ' Output names and scopes follow the same rules as for the current
                                ' model, but files go under ExportRoot plus any duplicate
                                ' subfolder.
                                If IsEntireModel Then
                                    navisworksExpOptions.ExportScope = NavisworksExportScope.Model
                                    rvtFile.Export(ExportRoot & LinkSubfolder,
                                             IO.Path.ChangeExtension(RVTFileName, "nwc"),
                                             navisworksExpOptions)
                                Else
                                    navisworksExpOptions.ExportScope = NavisworksExportScope.View
                                    Dim collector As FilteredElementCollector =
                                        New FilteredElementCollector(rvtFile).OfCategory(BuiltInCategory.OST_Views).OfClass(GetType(View3D))
                                    For Each selectedViewName As String In ViewNamesCheckedListBox.CheckedItems
                                        Dim ViewID As ElementId = Nothing
                                        For Each threeDView As View3D In collector
                                            If selectedViewName = threeDView.ViewName Then
                                                ViewID = threeDView.Id
                                                navisworksExpOptions.ViewId = ViewID
                                                Exit For
                                            End If
                                        Next

                                        If Not ViewID Is Nothing Then
                                            rvtFile.Export(ExportRoot & LinkSubfolder,
                                                  RVTFileName.Replace(".rvt", "-") & selectedViewName & ".nwc",
                                                  navisworksExpOptions)
                                        Else
                                            Dim NotFoundMessage As String = "View: " & selectedViewName & " not found in model: " & RVTFileName

                                            If ErrorString.Contains(NotFoundMessage) = False Then ErrorString = ErrorString & vbNewLine & NotFoundMessage
                                        End If
                                    Next selectedViewName
                                End If
                            End If
                        Catch ex As Exception
                            If ErrorString.Contains(ex.Message) = False Then ErrorString = ErrorString & vbNewLine & ex.Message
                        End Try

                    Else
                        ErrorString = ErrorString & vbNewLine & "Unable to locate file: " & RVTFileName & vbNewLine & "At expected location: " & FileLocation
                    End If


                Catch ex As Exception
                    ErrorString = ErrorString & vbNewLine & "Error saving model: " & RVTFileName & "   :" & ex.Message
                End Try

                ProgressBar1.Value = ProgressBar1.Value + 1
                ProgressBar1.Refresh()
                Me.Refresh()
                Application.DoEvents()
                timer1.Stop()
            Next 'For Each LinkedDoc As Autodesk.Revit.DB.Document In LinkedDocsToExport

' Reached after the last link or by GoTo on cancel. The flag is reset, and both automatic-answer
' handlers are detached so later Revit dialogs and warnings behave normally.
EndExport:
            HasCancelled = False
            'Remove Dialog Box hooks to allow for closing family window docs without saving
            RemoveHandler MyApp.DialogBoxShowing, AddressOf AppDialogShowingHandler
            RemoveHandler MyApp.Application.FailuresProcessing, AddressOf Application_FailuresProcessing

        Catch ex As Exception
            ErrorString = ErrorString & vbNewLine & "Error saving. " & ex.Message
            RemoveHandler MyApp.DialogBoxShowing, AddressOf AppDialogShowingHandler
            RemoveHandler MyApp.Application.FailuresProcessing, AddressOf Application_FailuresProcessing
        End Try

        ' The dialog scan is stopped in every path out of the Try, whether the run finished, was
        ' cancelled or failed.
        timer1.Stop()

        stp.Stop()
        ' Restores the idle layout: Cancel and progress hidden, Export shown again.
        CancelButton.Visible = False
        ProgressBar1.Value = 0
        ProgressBar1.Visible = False
        ProgressLabel.Text = "Completed."
        ProgressLabel.Visible = False
        ExportButton.Visible = True

        If ErrorString <> "" Then
            ' Elapsed time is shown as the TimeSpan's parts: 3725 seconds reads as 0 days, 1
            ' hours, 2 minutes, 5 seconds.
            MsgBox("Process Completed with Warnings:" & vbNewLine & "Elapsed time: " & stp.Elapsed.Days.ToString & " days, " & stp.Elapsed.Hours.ToString & " hours, " & stp.Elapsed.Minutes.ToString & " minutes, " & stp.Elapsed.Seconds.ToString & " seconds." & vbNewLine & ErrorString, MsgBoxStyle.Exclamation, "Process Completed With Warnings")
        Else
            MsgBox("Process Completed." & vbNewLine & "Elapsed time: " & stp.Elapsed.Days.ToString & " days, " & stp.Elapsed.Hours.ToString & " hours, " & stp.Elapsed.Minutes.ToString & " minutes, " & stp.Elapsed.Seconds.ToString & " seconds.", vbOKOnly, "Process Completed")
        End If
    End Sub

    ''' <summary>
    ''' A file dialog serves as a folder picker. Existence checks are off and a placeholder file
    ''' name is set, so clicking OK in any folder returns a path whose directory is the chosen
    ''' folder. That folder becomes the newest recent path.
    ''' </summary>
    Private Sub SaveBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveBrowseButton.Click
        Dim ExportRoot As String = ""
        Dim DefaultFolder As IO.FileInfo
        Dim DefaultDirectory As IO.DirectoryInfo
        Dim MyFileDialog As New OpenFileDialog()
        With MyFileDialog
            .CheckPathExists = True
            .ShowReadOnly = False
            .ReadOnlyChecked = True
            .CheckFileExists = False
            .ValidateNames = False
            ' Example: the user opens D:\Out and clicks OK. FileName is then D:\Out\[CURRENT
            ' FOLDER], and its Directory gives D:\Out, saved as D:\Out\.
            .FileName = "[CURRENT FOLDER]"
            .Filter = "Folders Only|Folders"
            .Title = "Choose location to save all files."
        End With
        Dim Result As System.Windows.Forms.DialogResult
        Try
            ' If the dialog throws, a message is shown and Result keeps its default value, so the
            ' OK branch below is skipped and nothing changes.
            Result = MyFileDialog.ShowDialog
        Catch ex As Exception
            MsgBox("Autodesk Revit Version .Net Framework is not compatible with .NET framework required for browsing files on BIM360.  Autodesk fixed this in Revit 2019 and later.", vbOKOnly, ".NET Framework Mismatch")
        End Try

        If Result = System.Windows.Forms.DialogResult.OK Then
            DefaultFolder = New IO.FileInfo(MyFileDialog.FileName)
            DefaultDirectory = DefaultFolder.Directory
            ExportRoot = DefaultDirectory.FullName
            If ExportRoot <> "" Then
                If Strings.Right(ExportRoot, 1) <> "\" Then ExportRoot = ExportRoot & "\"
            Else
                MsgBox("No path specified.", vbOKOnly, "No Path Specified.")
                Exit Sub
            End If
            ' The previous newest path drops to second place, the old second path is discarded,
            ' and both are written to the ini.
            ExportPathLastUsed2 = ExportPathLastUsed1
            ExportPathLastUsed1 = ExportRoot
            FileRoutines.WriteorCreateValueAndIni(MyIniFilePath, "ExportPathLastUsed1", ExportPathLastUsed1)
            FileRoutines.WriteorCreateValueAndIni(MyIniFilePath, "ExportPathLastUsed2", ExportPathLastUsed2)
            ' The drop-down is rebuilt with DoneInitializing False, so setting its text does not
            ' shift the history a second time through SelectedIndexChanged.
            DoneInitializing = False
            SaveLocationComboBox.Items.Clear()
            SaveLocationComboBox.Items.Add(ExportPathLastUsed1)
            If ExportPathLastUsed2 <> "" Then SaveLocationComboBox.Items.Add(ExportPathLastUsed2)
            SaveLocationComboBox.Text = ExportPathLastUsed1
            DoneInitializing = True
        End If
    End Sub
    ''' <summary>
    ''' Attached only during an export. Every Revit dialog that would be shown is instead answered
    ''' with result code 1, whatever dialog it is.
    ''' </summary>
    Private Sub AppDialogShowingHandler(ByVal sender As Object, ByVal args As Autodesk.Revit.UI.Events.DialogBoxShowingEventArgs)
        args.OverrideResult(1)
    End Sub
    ''' <summary>
    ''' Attached only during an export. Every failure of Warning severity is deleted, and processing
    ''' continues. Failures of higher severity are left for Revit to handle.
    ''' </summary>
    Private Sub Application_FailuresProcessing(ByVal sender As Object, ByVal e As Autodesk.Revit.DB.Events.FailuresProcessingEventArgs)

        Dim failuresAccessor As FailuresAccessor = e.GetFailuresAccessor()

        Dim failList As IEnumerable(Of FailureMessageAccessor) = failuresAccessor.GetFailureMessages()

        For Each f As FailureMessageAccessor In failList

            Dim fSeverity As FailureSeverity = f.GetSeverity()

            If fSeverity = FailureSeverity.Warning Then
                failuresAccessor.DeleteWarning(f)
            End If
        Next
        e.SetProcessingResult(Autodesk.Revit.DB.FailureProcessingResult.Continue)
    End Sub
    ''' <summary>
    ''' NWC scope and coordinate choices can be changed only while NWC export is checked.
    ''' </summary>
    Private Sub ExportNWCCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExportNWCCheckBox.CheckedChanged
        If DoneInitializing = True Then
            ScopeGroupBox.Enabled = ExportNWCCheckBox.Checked
            RadioButtonSharedCoordinates.Enabled = ExportNWCCheckBox.Checked
            RadioButtonInternalCoordinates.Enabled = ExportNWCCheckBox.Checked
        End If
    End Sub

    ''' <summary>
    ''' The view list can be used only while the selected-views option is chosen.
    ''' </summary>
    Private Sub SelectedViewsRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectedViewsRadioButton.CheckedChanged
        If DoneInitializing = True Then ViewNamesCheckedListBox.Enabled = SelectedViewsRadioButton.Checked
    End Sub

    Private Sub WholeProjectRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WholeProjectRadioButton.CheckedChanged

    End Sub

    ''' <summary>
    ''' Walks every Revit link instance in the document and collects its loaded link document.
    ''' Unloaded links return no document and are skipped. A link placed several times is added
    ''' once, because documents are de-duplicated by hash code. An instance that throws is skipped.
    ''' </summary>
    Private Function GetLinkedDocuments(ByVal MyCurrentDocument As Autodesk.Revit.DB.Document) As Autodesk.Revit.DB.DocumentSet
        Dim myDocSet As New Autodesk.Revit.DB.DocumentSet

        'Get all linked instances to elements in the current model
        Dim ElemCollector3 As FilteredElementCollector =
            New FilteredElementCollector(MyCurrentDocument)
        Dim Links As IList(Of Element) =
        ElemCollector3.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(GetType(RevitLinkInstance)).ToElements()
        Dim Link As Autodesk.Revit.DB.Element

        Dim AllLinks As List(Of String) = New List(Of String)
        For Each Link In Links
            Try
                Dim rli As RevitLinkInstance = TryCast(Link, RevitLinkInstance)
                Dim linkDoc As Autodesk.Revit.DB.Document = rli.GetLinkDocument
                If linkDoc IsNot Nothing Then
                    ' AllLinks is a list of strings, so each hash code is compared and stored as
                    ' text.
                    If AllLinks.Contains(linkDoc.GetHashCode) = False Then
                        myDocSet.Insert(linkDoc)
                        AllLinks.Add(linkDoc.GetHashCode)
                    End If
                End If
            Catch ex As Exception
                Dim MyError As String = ""
            End Try
        Next

        Return myDocSet
    End Function
    ''' <summary>
    ''' Returns only the file name, taken from the central path when the document is workshared and
    ''' has one, otherwise from PathName. Example: a central at \\srv\p\Arch.rvt gives "Arch.rvt". A
    ''' document with neither path returns "", so several such documents would all get the same
    ''' display name.
    ''' </summary>
    Private Function GetDocCentralName(ByVal CurrentDoc As Autodesk.Revit.DB.Document) As String
        Dim MyCentralName As String
        If CurrentDoc.IsWorkshared Then
            If CurrentDoc.GetWorksharingCentralModelPath IsNot Nothing Then
                MyCentralName = Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(CurrentDoc.GetWorksharingCentralModelPath)
            End If
        End If
        If MyCentralName = Nothing Then MyCentralName = CurrentDoc.PathName

        If MyCentralName <> Nothing Then MyCentralName = IO.Path.GetFileName(MyCentralName)

        Return MyCentralName
    End Function

    ''' <summary>
    ''' This only sets the flag; the export stops at its next checkpoint, after the current open,
    ''' save or export call returns.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        HasCancelled = True
    End Sub

    Private Sub ButtonCheckAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCheckAll.Click
        ' Checks every link entry; CurrentModelCheckBox is separate and not affected.
        For intI As Integer = 0 To LinksCheckedListBox.Items.Count - 1
            LinksCheckedListBox.SetItemChecked(intI, True)
        Next

    End Sub

    Private Sub ButtonCheckNone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCheckNone.Click
        For intI As Integer = 0 To LinksCheckedListBox.Items.Count - 1
            LinksCheckedListBox.SetItemChecked(intI, False)
        Next

    End Sub


    ''' <summary>
    ''' Picking a different recent entry makes it the newest and moves the previous newest to second
    ''' place, then writes both to the ini. Typing a path does not raise this event, so typed paths
    ''' are not added to the history here.
    ''' </summary>
    Private Sub SaveLocationComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveLocationComboBox.SelectedIndexChanged
        If DoneInitializing Then
            If SaveLocationComboBox.Text <> ExportPathLastUsed1 Then
                ExportPathLastUsed2 = ExportPathLastUsed1
                ExportPathLastUsed1 = SaveLocationComboBox.Text
                FileRoutines.WriteorCreateValueAndIni(MyIniFilePath, "ExportPathLastUsed1", ExportPathLastUsed1)
                FileRoutines.WriteorCreateValueAndIni(MyIniFilePath, "ExportPathLastUsed2", ExportPathLastUsed2)
            End If
        End If
    End Sub

    Private Sub CreateLinksSubfolderCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles CreateLinksSubfolderCheckBox.CheckedChanged
        ' The subfolder name can be edited only while the subfolder option is checked; its
        ' designer default is "Linked Files".
        If DoneInitializing Then LinkSubfolderTextBox.Enabled = CreateLinksSubfolderCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Rebuilds the same schema (fixed GUID, one string field) used by SetStoredExportPath and
    ''' reads that field from the model's Project Information. A leading %UserProfile% token is
    ''' expanded, and a trailing backslash ensured. Any failure, or no stored entity, returns "".
    ''' Example: stored "%UserProfile%\Exports" returns "&lt;profile path&gt;\Exports\".
    ''' </summary>
    Private Function RetrieveStoredExportPath() As String
        Dim LastExportPath As String = ""
        Try
            Dim MyGUID As System.Guid = New Guid("DF008ACB-DA99-41DC-9415-E53F280AA1FD")
            Dim SchBuilder1 As SchemaBuilder = _
            New SchemaBuilder(MyGUID)
            SchBuilder1.SetReadAccessLevel(AccessLevel.Public)
            SchBuilder1.SetWriteAccessLevel(AccessLevel.Vendor)
            SchBuilder1.SetVendorId("RUSH")
            Dim UIVal1 As FieldBuilder = _
            SchBuilder1.AddSimpleField("LastExportPath", GetType(String))
            SchBuilder1.SetSchemaName("RFProjectsExport")
            Dim RushSchema As Schema = If(Schema.Lookup(MyGUID), SchBuilder1.Finish())
            Dim ExportStorage As Entity = New Entity(RushSchema)
            Dim ExportPath As Field = RushSchema.GetField("LastExportPath")

            'Retrieve data from storage, matching the schema
            Dim ExportEntity As Entity = MyDoc.ProjectInformation.GetEntity(RushSchema)
            If Not ExportEntity Is Nothing Then
                If Not ExportEntity.Schema Is Nothing Then
                    Try
                        LastExportPath = ExportEntity.Get(Of String)(ExportPath)
                        ' Paths are stored with the profile folder as a token, so a model shared
                        ' between users points each one to their own profile.
                        If LastExportPath.StartsWith("%UserProfile%") Then
                            Dim UserProfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                            LastExportPath = LastExportPath.Replace("%UserProfile%", UserProfilePath)
                        End If
                        If Strings.Right(LastExportPath, 1) <> "\" Then LastExportPath = LastExportPath & "\"
                    Catch ex As Exception
                        'do nothing
                    End Try
                End If
            End If
        Catch ex As Exception
            'do nothing
        End Try
        Return LastExportPath
    End Function

    ''' <summary>
    ''' Writes the export root into the model so it is offered the next time, in any session, on any
    ''' machine. When it equals the path already stored (after expansion), it returns before opening
    ''' a transaction, so repeated exports to the same folder do not change the model.
    ''' </summary>
    Private Sub SetStoredExportPath(ByVal MyCustomProjectPath As String)
        Dim MyStoredPath As String = RetrieveStoredExportPath()
        If MyStoredPath = MyCustomProjectPath Then Exit Sub

        ' The transaction is committed even when the body throws, in which case nothing was set
        ' and the commit records no change.
        Dim trans As New Transaction(MyDoc, "StoreExportPath")
        trans.Start()
        Try
            'Store custom project path in a document storage entity, so it's available in other sessions
            Dim MyGUID As System.Guid = New Guid("DF008ACB-DA99-41DC-9415-E53F280AA1FD")
            Dim SchBuilder1 As SchemaBuilder = _
            New SchemaBuilder(MyGUID)

            'Allow read access to all add-in applications.
            SchBuilder1.SetReadAccessLevel(AccessLevel.Public)

            'Restrict write access to this vendor only. 
            SchBuilder1.SetWriteAccessLevel(AccessLevel.Vendor)

            ' required information to create a schema: fields
            SchBuilder1.SetVendorId("RUSH")

            Dim UIVal1 As FieldBuilder = _
            SchBuilder1.AddSimpleField("LastExportPath", GetType(String))

            ' Register 
            SchBuilder1.SetSchemaName("RFProjectsExport")
            Dim RushSchema As Schema = If(Schema.Lookup(MyGUID), SchBuilder1.Finish())

            ' create a data storage element 
            Dim ExportStorage As Entity = New Entity(RushSchema)
            Dim ExportPath As Field = RushSchema.GetField("LastExportPath")

            ' replace the long UserProfile type path with UserProfile for storage.
            Dim userProfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            If MyCustomProjectPath.StartsWith(userProfilePath) Then MyCustomProjectPath = MyCustomProjectPath.Replace(userProfilePath, "%UserProfile%")

            ExportStorage.Set(Of String)(ExportPath, MyCustomProjectPath)
            MyDoc.ProjectInformation.SetEntity(ExportStorage)

        Catch ex As Exception
            Dim MyError As String = ""
        End Try
        trans.Commit()

    End Sub

    ''' <summary>
    ''' Builds one message listing each Revit link type's name and load status, then the title of
    ''' every document open in the application. A link type that throws adds its error text instead.
    ''' The button that runs it is hidden in the designer.
    ''' </summary>
    Private Sub ViewLinkInfo_Click(sender As Object, e As EventArgs) Handles ViewLinkInfo.Click
        Dim myLines As New List(Of String)
        myLines.Add("________________________")
        Dim myDocSet As New Autodesk.Revit.DB.DocumentSet

        'Get all linked instances to elements in the current model
        Dim ElemCollector3 As FilteredElementCollector =
            New FilteredElementCollector(MyDoc)
        Dim Links As IList(Of Element) =
        ElemCollector3.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(GetType(RevitLinkType)).ToElements()
        Dim Link As Autodesk.Revit.DB.Element

        For Each Link In Links
            Try
                Dim rli As RevitLinkType = TryCast(Link, RevitLinkType)
                myLines.Add("Name: " & rli.Name)
                myLines.Add("Status: " & rli.GetLinkedFileStatus.ToString)
                myLines.Add("________________________")
            Catch ex As Exception
                Dim MyError As String = ""
                myLines.Add("Error: " & ex.Message)
            End Try
        Next
        myLines.Add("")
        myLines.Add("ALL MODELS IN MEMORY:")
        myLines.Add("________________________")
        ' Lists every document Revit has in memory, including loaded links and any copies opened
        ' during an export.
        For Each doc As Autodesk.Revit.DB.Document In MyApp.Application.Documents
            myLines.Add("Name: " & doc.Title)
            myLines.Add("________________________")
        Next

        Dim Msg As String = "ALL LINK INFO FROM CURRENT DOCUMENT:"
        For Each Line As String In myLines
            Msg = Msg & vbNewLine & Line
        Next
        MsgBox(Msg, vbOKOnly, "View Link Information")
    End Sub

    Private Sub ButtonViewCheckAll_Click(sender As Object, e As EventArgs) Handles ButtonViewCheckAll.Click
        ' Checks every view name; this affects only runs that use the selected-views scope.
        For intI As Integer = 0 To ViewNamesCheckedListBox.Items.Count - 1
            ViewNamesCheckedListBox.SetItemChecked(intI, True)
        Next
    End Sub

    Private Sub ButtonViewCheckNone_Click(sender As Object, e As EventArgs) Handles ButtonViewCheckNone.Click
        For intI As Integer = 0 To ViewNamesCheckedListBox.Items.Count - 1
            ViewNamesCheckedListBox.SetItemChecked(intI, False)
        Next
    End Sub

    Private Sub LinkLabelGetNWC_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabelGetNWC.LinkClicked
        Try
            ' Opens the NWC utility web page in the default browser; if the shell cannot start it,
            ' a message is shown instead.
            Process.Start("https://www.autodesk.com/products/navisworks/3d-viewers")
        Catch ex As Exception
            MsgBox("Unable to open https://www.autodesk.com/products/navisworks/3d-viewers", vbOKOnly, "Web error")
        End Try
    End Sub

End Class
