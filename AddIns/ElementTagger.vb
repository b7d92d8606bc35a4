Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.IO
Imports System.Windows.Forms
Imports System.DirectoryServices.AccountManagement
Imports Autodesk.Revit.UI.Selection
Partial Public Class ElementTagger
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Prepares the element tagger form. It stores the Revit application, the active UI document
    ''' and the document, builds the designer controls, and then allows further setup only for
    ''' accepted Windows domains or when the caller's message string permits it. It resolves the
    ''' preset template file path through an ini file in the user's Documents folder, choosing a
    ''' shared network file or a local fallback and saving that choice to the ini. A missing
    ''' template file is seeded from the embedded resource, the current and previous template paths
    ''' are loaded into the template combo box, and only then is DoneInitializing raised.
    ''' </summary>
    Friend WithEvents TextBoxValueToCheck2 As System.Windows.Forms.TextBox
    Friend WithEvents ComboBoxCompareOperator2 As System.Windows.Forms.ComboBox
    Friend WithEvents TextBoxParam2 As System.Windows.Forms.TextBox
    Friend WithEvents LabelParam2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox180degreeLimit As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxFactorY As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxFactorX As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxParametersAreDistanceType As System.Windows.Forms.CheckBox
    Friend WithEvents LabelNumElementsSelected As System.Windows.Forms.Label
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents DeleteTemplateButton As System.Windows.Forms.Button
    Friend WithEvents RenameButton As System.Windows.Forms.Button
    Friend WithEvents DeleteFromSourceButton As System.Windows.Forms.Button
    Friend WithEvents LabelTagWarning As System.Windows.Forms.Label
    Friend WithEvents LabelThisTagNotLoaded As System.Windows.Forms.Label
    Friend WithEvents CheckBoxScale As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxDeleteExistingTags As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSameSideLimit As System.Windows.Forms.CheckBox
    Friend WithEvents RadioButtonAllElements As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents LabelCustomActive As System.Windows.Forms.Label
    Friend WithEvents TextBoxBaseScale As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox6 As GroupBox
    Friend WithEvents RadioButtonOR As RadioButton
    Friend WithEvents RadioButtonAND As RadioButton
    Friend WithEvents CheckBoxIncludeLinks As CheckBox
    Friend WithEvents TextBoxValueToCheck4 As TextBox
    Friend WithEvents ComboBoxCompareOperator4 As ComboBox
    Friend WithEvents TextBoxParam4 As TextBox
    Friend WithEvents LabelParam4 As Label
    Friend WithEvents TextBoxValueToCheck3 As TextBox
    Friend WithEvents ComboBoxCompareOperator3 As ComboBox
    Friend WithEvents TextBoxParam3 As TextBox
    Friend WithEvents LabelParam3 As Label
    Friend WithEvents WatchVideoButton As Button
    Friend WithEvents NoPresetsLabel As Label


    ''' <summary>
    ''' The Revit handles are stored before InitializeComponent runs. messageString only matters
    ''' when the domain check fails.
    ''' </summary>
    Public Sub New(RevitData As ExternalCommandData, messageString As String)
        revit = RevitData
        MyApp = revit.Application
        MyUIDoc = MyApp.ActiveUIDocument
        MyDoc = MyApp.ActiveUIDocument.Document

        InitializeComponent()


        '------ FIRST check for authorized user, else exit ------

        If System.Environment.UserDomainName.ToUpper.Contains("GARNETRA") _
            Or System.Environment.UserDomainName.ToUpper = "CORPDOM" _
            Then
            'do nothing, it's good to proceed


        Else
            ' Users outside the accepted domains get through only when the caller's message string
            ' contains "RFProjects".
            If messageString.Contains("RFProjects") Then
                'it's activated through ribbon tab
            Else
                MsgBox("Unable to initialize form.", MsgBoxStyle.OkOnly, "ERROR CODE: ID-10-T")
                ' Leaving here skips all template setup, so on this path DoneInitializing is never
                ' set to True and the template combo box stays empty.
                Exit Sub
            End If

        End If



        MyDocsPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        ' The trailing backslash lets file names be appended directly, as in RFToolsFilesPath +
        ' "RFSettings.ini".
        RFToolsFilesPath = MyDocsPath + "\RFTools Files\"
        ' My.Computer.FileSystem.CreateDirectory does nothing when the folder already exists, so
        ' it runs on every open and the ini and the local template file always have a folder to go
        ' in.
        My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath)

        Dim ReferencesFileIniPath As String = RFToolsFilesPath + "RFSettings.ini"

        ' Used both to expand and to write the %UserProfile% token, so ini entries stay valid for
        ' whichever user profile reads them.
        Dim MyUserProfileFolder As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile)


        'Find path of templates file from settings ini
        If File.Exists(ReferencesFileIniPath) Then
            MyTemplatesFilePath = ReadValueFromIni("ElementTaggerTemplatePath", ReferencesFileIniPath)

            'Check if the settings are set to look inside the userprofile

            If MyTemplatesFilePath.StartsWith("%UserProfile%") Then
                ' Example: with profile C:\Users\ab, "%UserProfile%\Documents\RFTools
                ' Files\ElementTaggerTemplates.txt" becomes "C:\Users\ab\Documents\RFTools
                ' Files\ElementTaggerTemplates.txt".
                MyTemplatesFilePath = MyTemplatesFilePath.Replace("%UserProfile%", MyUserProfileFolder)
            End If

            ' Any stored path containing this host name, matched case-insensitively, is redirected
            ' to the shared network template file whatever its file name was. The redirected path
            ' is not written back to the ini here.
            If MyTemplatesFilePath.ToLower.Contains("\\legacydata.example") Then
                MyTemplatesFilePath = "\\fileserver.example\Share\~Common\Standards\RevitCommittee\Tools\AddIns\Resources\Common\ElementTaggerTemplates - GARNETRA.txt"
            End If

            ' An empty stored value is treated like a missing ini, so the path is chosen again by
            ' domain and then saved.
            If MyTemplatesFilePath = "" Then

                'Try to use the network path as the path
                If (System.Environment.UserDomainName.ToUpper.Contains("GARNETRA") _
                    Or System.Environment.UserDomainName.ToUpper = "CORPDOM" Or System.Environment.UserDomainName.ToUpper = "GLUMACSH") Then

                    If System.Environment.UserDomainName.ToUpper = "GLUMACSH" Then
                        MyTemplatesFilePath = "\\branchserver.example\Data\GARNETRA RESOURCE\STANDARDS\Revit\Tools\AddIns\Resources\Common\ElementTaggerTemplates - GARNETRA.txt"
                    Else
                        MyTemplatesFilePath = "\\fileserver.example\Share\~Common\Standards\RevitCommittee\Tools\AddIns\Resources\Common\ElementTaggerTemplates - GARNETRA.txt"
                    End If


                    ' File.Exists also returns False when the share can't be reached, so users off
                    ' the network fall back to the local copy in RFToolsFilesPath.
                    If Not File.Exists(MyTemplatesFilePath) Then
                        MyTemplatesFilePath = RFToolsFilesPath + "ElementTaggerTemplates.txt"
                    End If
                Else
                    MyTemplatesFilePath = RFToolsFilesPath + "ElementTaggerTemplates.txt"
                End If

                Dim ValueToBeWritten As String = MyTemplatesFilePath

                ' This reverses the expansion done on read. For example,
                ' "C:\Users\ab\Documents\..." is saved as "%UserProfile%\Documents\...".
                ' StartsWith is case-sensitive, so a path whose casing differs is saved in full.
                If MyTemplatesFilePath.StartsWith(MyUserProfileFolder) Then
                    ValueToBeWritten = MyTemplatesFilePath.Replace(MyUserProfileFolder, "%UserProfile%")
                End If

                ' Once a non-empty path is stored, later opens take the ini branch and use it
                ' as-is, without checking the network again.
                WriteorCreateValueAndIni(ReferencesFileIniPath, "ElementTaggerTemplatePath", ValueToBeWritten)
            End If




        Else
            'No ini file found yet. Create one.


            'Try to use the network path as the path
            If (System.Environment.UserDomainName.ToUpper.Contains("GARNETRA") _
                Or System.Environment.UserDomainName.ToUpper = "CORPDOM" Or System.Environment.UserDomainName.ToUpper = "GLUMACSH") Then

                If System.Environment.UserDomainName.ToUpper = "GLUMACSH" Then
                    MyTemplatesFilePath = "\\branchserver.example\Data\GARNETRA RESOURCE\STANDARDS\Revit\Tools\AddIns\Resources\Common\ElementTaggerTemplates - GARNETRA.txt"
                Else
                    MyTemplatesFilePath = "\\fileserver.example\Share\~Common\Standards\RevitCommittee\Tools\AddIns\Resources\Common\ElementTaggerTemplates - GARNETRA.txt"
                End If


                If Not File.Exists(MyTemplatesFilePath) Then
                    MyTemplatesFilePath = RFToolsFilesPath + "ElementTaggerTemplates.txt"
                End If
            Else
                MyTemplatesFilePath = RFToolsFilesPath + "ElementTaggerTemplates.txt"
            End If

            Dim ValueToBeWritten As String = MyTemplatesFilePath

            If MyTemplatesFilePath.StartsWith(MyUserProfileFolder) Then
                ValueToBeWritten = MyTemplatesFilePath.Replace(MyUserProfileFolder, "%UserProfile%")
            End If

            WriteorCreateValueAndIni(ReferencesFileIniPath, "ElementTaggerTemplatePath", ValueToBeWritten)


        End If


        'Write templates file if there isn't one
        If Not File.Exists(MyTemplatesFilePath) Then

            Try
                ' The parent folder is created first because the stored path may point to a folder
                ' that does not exist yet. The new file's content is the ElementTaggerTemplates
                ' resource.
                My.Computer.FileSystem.CreateDirectory(FolderFromFileName(MyTemplatesFilePath))
                File.WriteAllBytes(MyTemplatesFilePath, My.Resources.ElementTaggerTemplates)

            Catch ex As Exception
                ' On failure, for example a read-only share or a bad path, the user is told and
                ' setup continues, so the path is still listed in the combo box.
                MsgBox("Unable to find or create templates file: " _
                    + MyTemplatesFilePath, MsgBoxStyle.OkOnly, "Missing File")
            End Try
        End If

        Dim PreviousTemplateFilePath As String = ""

        ' The previous path is only read here, never written, and it gets the same %UserProfile%
        ' expansion as the current path.
        PreviousTemplateFilePath = ReadValueFromIni("ElementTaggerTemplatePreviousPath", ReferencesFileIniPath)

        If PreviousTemplateFilePath.StartsWith("%UserProfile%") Then
            PreviousTemplateFilePath = PreviousTemplateFilePath.Replace("%UserProfile%", MyUserProfileFolder)
        End If

        ' The current path is always the first item and the shown text. The previous path is added
        ' as a second choice only when the ini gives a non-empty value.
        CurrentTemplateFileBox.Items.Clear()
        CurrentTemplateFileBox.Items.Add(MyTemplatesFilePath)

        If PreviousTemplateFilePath <> "" Then
            CurrentTemplateFileBox.Items.Add(PreviousTemplateFilePath)
        End If

        CurrentTemplateFileBox.Text = MyTemplatesFilePath

        ' Set last, after the combo box Text is assigned, and reached only when the authorization
        ' check passed.
        DoneInitializing = True


    End Sub

End Class
