''' <summary>
''' Shows the toolbar name and one check box per tool from RFSettings.ini, as the ribbon reads
''' them: an empty name means "RF Tools", and a tool is shown unless its ShowButton_ key is "false".
''' OK writes them all back; Cancel writes nothing.
''' </summary>
Public Class ConfigureToolbarForm

    ''' <summary>The ShowButton_ keys the ribbon reads, each with the name of its button.</summary>
    Private ReadOnly ToolKeys(,) As String = {
        {"ParameterTransformer", "Model Manager/Parameter Transformer"}, {"3DSections", "3D Sections"},
        {"ParameterScheduler", "Parameter Scheduler"}, {"ProjectSetup", "Project Setup"},
        {"ParameterLinker", "Parameter Linker"}, {"DraftXL", "DraftXL"}, {"ElementTag", "Element Tagger"},
        {"QuickClash", "Display Clashes"}, {"ProjectFolder", "Project Folder"}, {"ExportRVTNWC", "RVT/NWC Export"},
        {"RayCastTools", "Ray Cast Tools"}, {"ZoomSelection", "Zoom Selection"}, {"OpenCADLink", "CAD Link Tools"},
        {"Circuiting", "Circuiting"}, {"FreeMove", "Free Move"}, {"SpaceAndZoneTools", "Space And Zone Tools"},
        {"GetUpdates", "Get Updates"}, {"Licensing", "Licensing/Activation"}}

    Private ReadOnly SettingsFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\RFTools Files\"
    Private ReadOnly SettingsPath As String = SettingsFolder & "RFSettings.ini"

    Private Sub ConfigureToolbarForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim ToolbarName As String = GetValueFromUpdateIni("ToolBarName", SettingsPath)
        If ToolbarName = "" Then ToolbarName = "RF Tools"
        ToolbarNameTextBox.Text = ToolbarName
        For i As Integer = 0 To ToolKeys.GetUpperBound(0)
            Dim ToolBox As New CheckBox With {.Name = "ShowButton_" & ToolKeys(i, 0), .Text = ToolKeys(i, 1), .AutoSize = True}
            ToolBox.Checked = GetValueFromUpdateIni(ToolBox.Name, SettingsPath).ToLower <> "false"
            ToolsPanel.Controls.Add(ToolBox)
        Next
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        My.Computer.FileSystem.CreateDirectory(SettingsFolder)
        WriteorCreateValueAndIni(SettingsPath, "ToolBarName", ToolbarNameTextBox.Text)
        For Each ToolBox As CheckBox In ToolsPanel.Controls
            WriteorCreateValueAndIni(SettingsPath, ToolBox.Name, CStr(ToolBox.Checked))
        Next
        MsgBox("The toolbar will show these settings the next time Revit starts.", MsgBoxStyle.OkOnly, "Customize Toolbar")
        Me.Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

End Class
