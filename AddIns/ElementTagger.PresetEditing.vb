#Region "Imports"
Imports System.Collections.Generic
Imports System.IO
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB


#End Region ' Namespaces

Partial Public Class ElementTagger
    Inherits System.Windows.Forms.Form

#Region "More UI"
    ''' <summary>
    ''' Opens an existing templates file or names a new one, stores the choice and the prior path in
    ''' RFSettings.ini, and reloads the presets from the chosen file. The folder is created first so
    ''' the dialog's starting directory always exists.
    ''' </summary>
    Private Sub TemplateBrowseButton_Click(sender As Object, e As EventArgs) Handles TemplateBrowseButton.Click

        My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath)
        Dim CurrDir As String = RFToolsFilesPath
        Dim fd As OpenFileDialog = New OpenFileDialog()
        fd.InitialDirectory = CurrDir
        fd.AddExtension = True
        fd.Title = "Open or Create"
        ' With CheckFileExists off, a name that does not exist yet is accepted. With AddExtension
        ' on and the text filter listed first, a name typed without an extension gets ".txt"
        ' added.
        fd.CheckFileExists = False
        fd.Filter = "Template files|*.txt|All files (*.*)|*.*"
        Dim filedialogresult As DialogResult
        Try
            ' If ShowDialog throws, filedialogresult keeps its default of DialogResult.None, so
            ' the OK branch below is skipped and nothing changes.
            filedialogresult = fd.ShowDialog
        Catch ex As Exception
            MsgBox("Autodesk Revit Version .Net Framework is not compatible with .NET framework required for browsing files on BIM360.  Autodesk fixed this in Revit 2019 and later.", , ".NET Framework Mismatch")
        End Try

        If filedialogresult = DialogResult.OK Then
            Try
                ' The path shown before the change is kept so it can be stored as the previous
                ' path and offered again in the dropdown.
                Dim PreviousPath As String = Me.CurrentTemplateFileBox.Text
                Dim SettingsFilePath As String = RFToolsFilesPath & "RFSettings.ini"
                ' MyTemplatesFilePath names the new file from here on, even if creating or loading
                ' it later fails.
                MyTemplatesFilePath = fd.FileName
                ' A new file name is filled with the embedded default templates so the reader
                ' below has presets to load. If writing fails, the message is shown and loading is
                ' still attempted.
                If Not File.Exists(MyTemplatesFilePath) Then
                    Try
                        File.WriteAllBytes(MyTemplatesFilePath, My.Resources.ElementTaggerTemplates)
                    Catch ex As Exception
                        MsgBox("Unable to find or create templates file: " & MyTemplatesFilePath, , "Missing File")
                    End Try
                End If


                Dim UserProfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                Dim SavedPreviousPath As String = PreviousPath
                ' Paths under the user's profile are stored with the %UserProfile% token. For
                ' example, a path under the profile folder ending in "\Templates\a.txt" is saved
                ' as "%UserProfile%\Templates\a.txt".
                If PreviousPath.StartsWith(UserProfilePath) Then SavedPreviousPath = PreviousPath.Replace(UserProfilePath, "%UserProfile%")
                FileRoutines.WriteorCreateValueAndIni(SettingsFilePath, "ElementTaggerTemplatePreviousPath", SavedPreviousPath)

                ' Setting the combo box text can raise its SelectedIndexChanged. With
                ' DoneInitializing False that handler exits at once instead of rewriting the
                ' settings and loading a second time.
                DoneInitializing = False
                CurrentTemplateFileBox.Text = MyTemplatesFilePath
                DoneInitializing = True

                Dim SavedPath As String = MyTemplatesFilePath
                If (MyTemplatesFilePath.StartsWith(UserProfilePath)) Then SavedPath = MyTemplatesFilePath.Replace(UserProfilePath, "%UserProfile%")
                FileRoutines.WriteorCreateValueAndIni(SettingsFilePath, "ElementTaggerTemplatePath", SavedPath)

                ' The dropdown is rebuilt to hold just two entries, the new path and the previous
                ' one, so the user can switch back with one pick.
                CurrentTemplateFileBox.Items.Clear()
                CurrentTemplateFileBox.Items.Add(MyTemplatesFilePath)
                CurrentTemplateFileBox.Items.Add(PreviousPath)

                ReadTemplatesToListBoxes()


            Catch ex As Exception
                MsgBox("Cannot load File: " & fd.FileName & ControlChars.NewLine & "Error: " & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Picking the other entry in the dropdown makes the file that was in use the stored previous
    ''' path and the picked one the current path. The two settings keys therefore swap before the
    ''' presets are reloaded.
    ''' </summary>
    Private Sub CurrentTemplateFileBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CurrentTemplateFileBox.SelectedIndexChanged
        ' Skips changes the code itself makes while DoneInitializing is False.
        If Not DoneInitializing Then Exit Sub
        Dim PreviousPath As String = MyTemplatesFilePath
        Dim SettingsFilePath As String = RFToolsFilesPath & "RFSettings.ini"

        MyTemplatesFilePath = CurrentTemplateFileBox.Text

        Dim UserProfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        Dim SavedPreviousPath As String = PreviousPath
        If PreviousPath.StartsWith(UserProfilePath) Then SavedPreviousPath = PreviousPath.Replace(UserProfilePath, "%UserProfile%")
        FileRoutines.WriteorCreateValueAndIni(SettingsFilePath, "ElementTaggerTemplatePreviousPath", SavedPreviousPath)


        Dim SavedPath As String = MyTemplatesFilePath
        If (MyTemplatesFilePath.StartsWith(UserProfilePath)) Then SavedPath = MyTemplatesFilePath.Replace(UserProfilePath, "%UserProfile%")
        FileRoutines.WriteorCreateValueAndIni(SettingsFilePath, "ElementTaggerTemplatePath", SavedPath)

        ReadTemplatesToListBoxes()

    End Sub

    ''' <summary>
    ''' Shared reload sequence: read the presets of the file named in the combo box, refill the list
    ''' boxes for the first selected preset, then rebuild the tag list. SelectedItems(0) is read
    ''' after the file is loaded, so at least one preset must be selected by then or the call
    ''' throws.
    ''' </summary>
    Private Sub ReadTemplatesToListBoxes()
        ReadElementTaggerPresetsFromTextFile(CurrentTemplateFileBox.Text)
        ' Lowered while the list boxes are refilled so their change handlers do not start a
        ' refresh midway. RefreshTagListFromSelectedPreset then runs once afterwards.
        DoneInitializing = False
        SetListBoxesFromPresets(ListBoxPresets.SelectedItems(0).ToString)
        DoneInitializing = True
        RefreshTagListFromSelectedPreset()
    End Sub

    ''' <summary>
    ''' Returns the path up to and including the last backslash. For "C:\a\b.txt" the last backslash
    ''' is at index 4, so i becomes 5 and the result is "C:\a\". With no backslash, LastIndexOfAny
    ''' gives -1, i becomes 0 and the result is empty.
    ''' </summary>
    Public Function FolderFromFileName(ByVal FileFullPath As String) As String
        Dim i As Integer = FileFullPath.LastIndexOfAny("\")
        i = i + 1
        FolderFromFileName = FileFullPath.Substring(0, i)
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash. For "C:\a\b.txt", i is 5 and the length is 10, so
    ''' 5 characters are taken, giving "b.txt". With no backslash, i is 0 and the whole string is
    ''' returned.
    ''' </summary>
    Public Function NameOnlyFromFullPath(ByVal FileFullPath As String) As String
        Dim i As Integer = FileFullPath.LastIndexOfAny("\")
        i = i + 1
        NameOnlyFromFullPath = FileFullPath.Substring(i, Len(FileFullPath) - i) 'this string is everything after the last "\"
    End Function


    ''' <summary>
    ''' Saves the form's current settings as one tag entry under a preset name and description
    ''' picked in ElementTaggerNameDialog, which is offered the existing preset names. The entry is
    ''' added to AllTagCreationProperties, written to the templates file and read back, so memory
    ''' and file stay in step.
    ''' </summary>
    Private Sub ButtonSaveToPreset_Click(sender As Object, e As EventArgs) Handles ButtonSaveToPreset.Click
        Dim d As New ElementTaggerNameDialog
        d.ComboBoxPreset.Items.Clear()
        For Each word As String In ListOfPresetNames
            d.ComboBoxPreset.Items.Add(word)
        Next
        d.ShowDialog()
        If d.SelectedCancel Then Exit Sub
        Dim TempTagCreationProperties As TagCreationProperty
        TempTagCreationProperties = New TagCreationProperty

        'define new preset
        TempTagCreationProperties.PresetName = d.SelectedPresetName
        TempTagCreationProperties.TagPresetDescription = d.SelectedTagDescription

        ' Get all variables from form
        TempTagCreationProperties.Category = ComboBoxCategory.Text
        TempTagCreationProperties.FamilyType = ComboBoxTagType.Text

        TempTagCreationProperties.HasLeader = CheckBoxLeader.Checked
        ' Leader end is stored as text. SetTagBoxesFromSelectedTag treats any value other than
        ' "Attached End" as a free end, so these strings must stay matched with that reader.
        If RadioButtonAttachedEnd.Checked = True Then
            TempTagCreationProperties.LeaderType = "Attached End"
        Else
            TempTagCreationProperties.LeaderType = "Free End"
        End If

        TempTagCreationProperties.OffsetFrom = ComboBoxOffsetFrom.Text
        TempTagCreationProperties.OffsetUnits = ComboBoxUnits.Text
        TempTagCreationProperties.OffsetX = TextBoxOffsetX.Text
        TempTagCreationProperties.OffsetXOperand = ComboBoxOffsetXOperation.Text
        TempTagCreationProperties.OffsetXParameter = TextBoxOffsetXParameter.Text
        TempTagCreationProperties.XFactor = TextBoxFactorX.Text
        TempTagCreationProperties.OffsetY = TextBoxOffsetY.Text
        TempTagCreationProperties.OffsetYOperand = ComboBoxOffsetYOperation.Text
        TempTagCreationProperties.OffsetYParameter = TextBoxOffsetYParameter.Text
        TempTagCreationProperties.Yfactor = TextBoxFactorY.Text
        TempTagCreationProperties.Orientation = ComboBoxOrientation.Text
        TempTagCreationProperties.RelativeToRotation = CheckBoxRelativeRotation.Checked
        TempTagCreationProperties.OnlyTagIf = CheckBoxOnlyTagIf.Checked
        TempTagCreationProperties.Param1 = TextBoxParam1.Text
        TempTagCreationProperties.Param1Operator = ComboBoxCompareOperator1.Text
        TempTagCreationProperties.CompareValue1 = TextBoxValueToCheck1.Text
        TempTagCreationProperties.Param2 = TextBoxParam2.Text
        TempTagCreationProperties.Param2Operator = ComboBoxCompareOperator2.Text
        TempTagCreationProperties.CompareValue2 = TextBoxValueToCheck2.Text
        TempTagCreationProperties.Rotation180DegreeLimit = CheckBox180degreeLimit.Checked
        TempTagCreationProperties.RotationSameSideLimit = CheckBoxSameSideLimit.Checked
        TempTagCreationProperties.ParametersAreDistanceType = CheckBoxParametersAreDistanceType.Checked
        TempTagCreationProperties.UseScaleFactor = CheckBoxScale.Checked
        TempTagCreationProperties.BaseScaleFactor = TextBoxBaseScale.Text

        ' Only the OR button is stored. On load, the AND button is set to the opposite, so exactly
        ' one of the pair ends up checked.
        TempTagCreationProperties.UseORforParams = RadioButtonOR.Checked

        TempTagCreationProperties.Param3 = TextBoxParam3.Text
        TempTagCreationProperties.Param3Operator = ComboBoxCompareOperator3.Text
        TempTagCreationProperties.CompareValue3 = TextBoxValueToCheck3.Text
        TempTagCreationProperties.Param4 = TextBoxParam4.Text
        TempTagCreationProperties.Param4Operator = ComboBoxCompareOperator4.Text
        TempTagCreationProperties.CompareValue4 = TextBoxValueToCheck4.Text

        ' add tag properties to saved list of tag properties if it doesn't exist
        If AllTagCreationProperties.Contains(TempTagCreationProperties) Then
            ' allow to save but check for overwrite
            Dim result As DialogResult = MessageBox.Show("The Tag Description already exists in the selected preset.  Do you want to overwrite it?",
                                     "Confirm Overwrite",
                                     MessageBoxButtons.YesNo,
                                     MessageBoxIcon.Question,
                                     MessageBoxDefaultButton.Button1)
            If result = DialogResult.No Then
                MsgBox("Save has been cancelled.  Specify a new tag description and save again.", , "Save Cancelled.")
                Exit Sub
            Else
                ' Contains and Remove go through TagCreationProperty's equality. Which stored
                ' entry counts as the same one, and is replaced here, is therefore decided by that
                ' type's Equals.
                AllTagCreationProperties.Remove(TempTagCreationProperties)
            End If
        End If

        ' Reached either for a new entry or after the matching one was removed, so an overwrite
        ' leaves one entry rather than two.
        AllTagCreationProperties.Add(TempTagCreationProperties)

        ' Written first and then re-read, so the lists show what is actually in the file.
        WriteTextFileFromPresets()
        ReadElementTaggerPresetsFromTextFile(CurrentTemplateFileBox.Text)
        DoneInitializing = False
        SetListBoxesFromPresets(ListBoxPresets.SelectedItems(0).ToString)
        DoneInitializing = True
        RefreshTagListFromSelectedPreset()

    End Sub

    ''' <summary>
    ''' The not-loaded warning belonged to the tag shown before, so it is hidden when the preset
    ''' selection changes.
    ''' </summary>
    Private Sub ListBoxPresets_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBoxPresets.SelectedIndexChanged
        If Not DoneInitializing Then Exit Sub
        RefreshTagListFromSelectedPreset()
        LabelThisTagNotLoaded.Visible = False
    End Sub

    ''' <summary>
    ''' Clicking a tag loads its saved settings into the form. If the "&lt;Current Selected
    ''' Settings&gt;" item is checked, the user's edits are kept instead and the custom label is
    ''' shown. When that item is absent, IndexOf returns -1, which CheckedIndices never contains, so
    ''' the tag loads.
    ''' </summary>
    Private Sub CheckedListBoxTags_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CheckedListBoxTags.SelectedIndexChanged
        ' Clearing the highlight at the end sets SelectedIndex to -1 and raises this event again.
        ' This check ends that second call.
        If CheckedListBoxTags.SelectedIndex = -1 Then Exit Sub
        If Not DoneInitializing Then Exit Sub
        If CheckedListBoxTags.CheckedIndices.Contains(CheckedListBoxTags.Items.IndexOf("<Current Selected Settings>")) Then
            LabelCustomActive.Visible = True
        Else
            SetTagBoxesFromSelectedTag()
            LabelCustomActive.Visible = False
        End If

        Try
            ' The highlight is cleared so that a second click on the same tag raises the event
            ' again and reloads it.
            CheckedListBoxTags.SetSelected(CheckedListBoxTags.SelectedIndex, False)
        Catch Ex As Exception
            Dim whatisex As String = ""
        End Try

    End Sub

    ''' <summary>
    ''' Finds the first entry, in list order, whose preset is one of the selected presets and whose
    ''' description matches the clicked tag, then copies its fields into the controls. If nothing
    ''' matches, CurrentTag stays a fresh instance, and the controls are filled only if its Category
    ''' is set.
    ''' </summary>
    Private Sub SetTagBoxesFromSelectedTag()

        Dim CurrentTagName As String = CheckedListBoxTags.Items(CheckedListBoxTags.SelectedIndex).ToString
        Dim CurrentTag As TagCreationProperty
        CurrentTag = New TagCreationProperty
        Dim foundit As Boolean = False 'found the appropriate line of tag settings
        For Each selectedpreset As String In ListBoxPresets.SelectedItems
            For Each tg As TagCreationProperty In AllTagCreationProperties 'look for tag properties of selected preset and selected tag
                If tg.PresetName = selectedpreset And tg.TagPresetDescription = CurrentTagName Then
                    CurrentTag = tg
                    foundit = True

                    Exit For
                End If
            Next
            ' The inner Exit For leaves only the inner loop, so this flag ends the outer one too.
            If foundit Then Exit For
        Next

        ' Kept False while controls are filled so their change handlers, including those that call
        ' StartedCustomEdit, ignore the load.
        DoneInitializing = False

        If CurrentTag.Category IsNot Nothing Then  ' fill form from tag properties datamodel
            ComboBoxCategory.Text = CurrentTag.Category
            ComboBoxTagType.Text = CurrentTag.FamilyType
            Dim DoNotLoadTheTag As Boolean = False
            ' If GetTagIDFromLoadedTags returns Nothing, the label saying this tag type is not
            ' loaded is shown.
            If GetTagIDFromLoadedTags(CurrentTag) Is Nothing Then DoNotLoadTheTag = True
            LabelThisTagNotLoaded.Visible = DoNotLoadTheTag

            CheckBoxLeader.Checked = CurrentTag.HasLeader

            If CurrentTag.LeaderType = "Attached End" Then
                RadioButtonAttachedEnd.Checked = True
            Else
                RadioButtonFreeEnd.Checked = True
            End If

            ComboBoxOffsetFrom.Text = CurrentTag.OffsetFrom
            ComboBoxUnits.Text = CurrentTag.OffsetUnits
            TextBoxOffsetX.Text = CurrentTag.OffsetX
            ComboBoxOffsetXOperation.Text = CurrentTag.OffsetXOperand
            TextBoxOffsetXParameter.Text = CurrentTag.OffsetXParameter
            TextBoxFactorX.Text = CurrentTag.XFactor
            TextBoxOffsetY.Text = CurrentTag.OffsetY
            ComboBoxOffsetYOperation.Text = CurrentTag.OffsetYOperand
            TextBoxOffsetYParameter.Text = CurrentTag.OffsetYParameter
            TextBoxFactorY.Text = CurrentTag.Yfactor
            ComboBoxOrientation.Text = CurrentTag.Orientation
            CheckBoxRelativeRotation.Checked = CurrentTag.RelativeToRotation
            CheckBoxOnlyTagIf.Checked = CurrentTag.OnlyTagIf
            TextBoxParam1.Text = CurrentTag.Param1
            ComboBoxCompareOperator1.Text = CurrentTag.Param1Operator
            TextBoxValueToCheck1.Text = CurrentTag.CompareValue1
            TextBoxParam2.Text = CurrentTag.Param2
            ComboBoxCompareOperator2.Text = CurrentTag.Param2Operator
            TextBoxValueToCheck2.Text = CurrentTag.CompareValue2
            CheckBox180degreeLimit.Checked = CurrentTag.Rotation180DegreeLimit
            CheckBoxSameSideLimit.Checked = CurrentTag.RotationSameSideLimit
            CheckBoxParametersAreDistanceType.Checked = CurrentTag.ParametersAreDistanceType
            CheckBoxScale.Checked = CurrentTag.UseScaleFactor
            TextBoxBaseScale.Text = CurrentTag.BaseScaleFactor

            RadioButtonOR.Checked = CurrentTag.UseORforParams
            RadioButtonAND.Checked = Not RadioButtonOR.Checked

            TextBoxParam3.Text = CurrentTag.Param3
            ComboBoxCompareOperator3.Text = CurrentTag.Param3Operator
            TextBoxValueToCheck3.Text = CurrentTag.CompareValue3
            TextBoxParam4.Text = CurrentTag.Param4
            ComboBoxCompareOperator4.Text = CurrentTag.Param4Operator
            TextBoxValueToCheck4.Text = CurrentTag.CompareValue4

            ' A blank base scale from an entry is replaced with "96" so the field is never left
            ' empty.
            If TextBoxBaseScale.Text = "" Then TextBoxBaseScale.Text = "96"
        End If

        DoneInitializing = True
    End Sub

    ''' <summary>
    ''' CheckedChanged fires both when the button is checked and when it is unchecked. Only the
    ''' checked case updates the count, taken from the current element selection.
    ''' </summary>
    Private Sub RadioButtonCurrentSelection_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonCurrentSelection.CheckedChanged
        If Not RadioButtonCurrentSelection.Checked Then Exit Sub
        Dim SelectionList As List(Of ElementId) = MyUIDoc.Selection.GetElementIds
        LabelNumElementsSelected.Text = SelectionList.Count & " Elements in Selection"
    End Sub

    Private Sub RadioButtonAllInView_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonAllInView.CheckedChanged
        If Not RadioButtonAllInView.Checked Then Exit Sub
        ' For these view types the count is set to zero and a message asks for another view.
        If MyDoc.ActiveView.ViewType = ViewType.ColumnSchedule Or
            MyDoc.ActiveView.ViewType = ViewType.CostReport Or
            MyDoc.ActiveView.ViewType = ViewType.DrawingSheet Or
            MyDoc.ActiveView.ViewType = ViewType.Internal Or
            MyDoc.ActiveView.ViewType = ViewType.LoadsReport Or
            MyDoc.ActiveView.ViewType = ViewType.PanelSchedule Or
            MyDoc.ActiveView.ViewType = ViewType.PresureLossReport Or
            MyDoc.ActiveView.ViewType = ViewType.ProjectBrowser Or
            MyDoc.ActiveView.ViewType = ViewType.Rendering Or
            MyDoc.ActiveView.ViewType = ViewType.Report Or
            MyDoc.ActiveView.ViewType = ViewType.Schedule Or
            MyDoc.ActiveView.ViewType = ViewType.SystemBrowser Or
            MyDoc.ActiveView.ViewType = ViewType.Undefined Or
            MyDoc.ActiveView.ViewType = ViewType.Walkthrough Then
            MsgBox("Please activate a compatible view before opening the tool to enable tagging.", , "Activate Compatible View")
            LabelNumElementsSelected.Text = "0 Elements in Selection"
        Else
            ' The collector is limited to the active view and excludes type elements. The label
            ' therefore counts every instance element in the view, tagged or not.
            Dim fec As FilteredElementCollector = New FilteredElementCollector(MyDoc, MyDoc.ActiveView.Id)
            Dim view1coll As ICollection(Of Element) = fec.WhereElementIsNotElementType.ToElements()
            LabelNumElementsSelected.Text = view1coll.Count & " Elements in Selection"
        End If

    End Sub

    ''' <summary>
    ''' Checks every tag, then unchecks index 0. The list must hold at least one item for that last
    ''' call.
    ''' </summary>
    Private Sub ButtonCheckAll_Click(sender As Object, e As EventArgs) Handles ButtonCheckAll.Click
        Dim i As Integer
        For i = 0 To CheckedListBoxTags.Items.Count - 1
            CheckedListBoxTags.SetItemChecked(i, True)
        Next
        CheckedListBoxTags.SetItemChecked(0, False)
    End Sub

    Private Sub ButtonCheckNone_Click(sender As Object, e As EventArgs) Handles ButtonCheckNone.Click
        Dim i As Integer
        For i = 0 To CheckedListBoxTags.Items.Count - 1
            CheckedListBoxTags.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        ' Only records the cancel in HasCancelled.
        HasCancelled = True
    End Sub

    ''' <summary>
    ''' Removes the checked tag entries from the single selected preset, then writes the file and
    ''' reloads the lists.
    ''' </summary>
    Private Sub DeleteFromSourceButton_Click(sender As Object, e As EventArgs) Handles DeleteFromSourceButton.Click
        If ListBoxPresets.SelectedItems.Count <> 1 Then
            MsgBox("Please select only one Preset in the Presets list in order to delete Tag Settigns", , "Select One Preset")
            Exit Sub
        End If
        Dim result As DialogResult = MessageBox.Show("Are you sure you want to delete (" & CheckedListBoxTags.CheckedItems.Count & ") CHECKED Tag Settings from the preset?",
                                     "Confirm Delete CHECKED Tags",
                                     MessageBoxButtons.YesNo,
                                     MessageBoxIcon.Question,
                                     MessageBoxDefaultButton.Button1)
        If result = DialogResult.Yes Then
            Dim currentpresetname As String = ListBoxPresets.SelectedItem.ToString
            If currentpresetname = "" Then Exit Sub
            ' Matches are collected first and removed in a second loop, because a list must not
            ' change while For Each walks it.
            Dim TagSettingsToDelete As IList(Of TagCreationProperty) = New List(Of TagCreationProperty)
            For Each CTg As String In CheckedListBoxTags.CheckedItems
                For Each tg As TagCreationProperty In AllTagCreationProperties
                    ' Entries are matched by preset name and description, so every entry with that
                    ' description in this preset is removed, duplicates included.
                    If tg.PresetName = currentpresetname And tg.TagPresetDescription = CTg Then
                        TagSettingsToDelete.Add(tg)
                    End If
                Next
            Next

            For Each tg As TagCreationProperty In TagSettingsToDelete
                AllTagCreationProperties.Remove(tg)
            Next
            WriteTextFileFromPresets()
            ReadElementTaggerPresetsFromTextFile(CurrentTemplateFileBox.Text)
            DoneInitializing = False
            SetListBoxesFromPresets(ListBoxPresets.SelectedItems(0).ToString)
            DoneInitializing = True
            RefreshTagListFromSelectedPreset()
            MsgBox("Selected Tag Settings have been deleted from the preset.", , "Finished Delete")
        End If

    End Sub

    ''' <summary>
    ''' Removes every entry of each selected preset, then writes the file and reloads the lists once
    ''' for all of them.
    ''' </summary>
    Private Sub DeleteTemplateButton_Click(sender As Object, e As EventArgs) Handles DeleteTemplateButton.Click

        Dim result As DialogResult = MessageBox.Show("Are you sure you want to delete (" & ListBoxPresets.SelectedItems.Count & ") preset?",
                                     "Confirm Delete",
                                     MessageBoxButtons.YesNo,
                                     MessageBoxIcon.Question,
                                     MessageBoxDefaultButton.Button1)
        If result = DialogResult.Yes Then
            For Each presetname As String In ListBoxPresets.SelectedItems
                ' Blank names are skipped.
                If presetname = "" Then Continue For
                Dim TagSettingsToDelete As IList(Of TagCreationProperty) = New List(Of TagCreationProperty)
                For Each tg As TagCreationProperty In AllTagCreationProperties
                    If tg.PresetName = presetname Then
                        TagSettingsToDelete.Add(tg)
                    End If
                Next
                For Each tg As TagCreationProperty In TagSettingsToDelete
                    AllTagCreationProperties.Remove(tg)
                Next
            Next
            WriteTextFileFromPresets()
            ReadElementTaggerPresetsFromTextFile(CurrentTemplateFileBox.Text)
            DoneInitializing = False
            SetListBoxesFromPresets(ListBoxPresets.SelectedItems(0).ToString)
            DoneInitializing = True
            RefreshTagListFromSelectedPreset()
            MsgBox("Selected Presets have been deleted.", , "Finished Delete")
        End If

    End Sub

    ''' <summary>
    ''' Renames the one selected preset by giving all its entries the new name. Entries that already
    ''' carry the new name are removed first, so renaming "A" to an existing "B" leaves only A's
    ''' former entries under "B".
    ''' </summary>
    Private Sub RenameButton_Click(sender As Object, e As EventArgs) Handles RenameButton.Click
        If ListBoxPresets.SelectedItems.Count <> 1 Then
            MsgBox("Please select only one Preset in the Presets list in order to delete Tag Settigns", , "Select One Preset")
            Exit Sub
        End If

        Dim RenameDialog As New SPTemplateSave(ListOfPresetNames)
        RenameDialog.Text = "Rename Preset"
        RenameDialog.Label1.Text = "Enter new preset name:"
        RenameDialog.ShowDialog()
        Dim newpresetname As String = RenameDialog.SelectedName

        ' An empty name or the unchanged name ends the rename before anything is written.
        If newpresetname = "" Then Exit Sub
        If newpresetname = ListBoxPresets.SelectedItem.ToString Then Exit Sub

        Dim TagPropertiesToChange As IList(Of TagCreationProperty) = New List(Of TagCreationProperty)
        For Each tg As TagCreationProperty In AllTagCreationProperties
            If tg.PresetName = newpresetname Then
                TagPropertiesToChange.Add(tg)
            End If
        Next

        ' The old-name entries go into both lists. The removal loop drops them from their place,
        ' and the add loop appends them again under the new name, so they end up at the end of the
        ' collection.
        Dim NewTagPropertiesToAdd As IList(Of TagCreationProperty) = New List(Of TagCreationProperty)
        If ListBoxPresets.SelectedItem IsNot Nothing Then
            For Each tg As TagCreationProperty In AllTagCreationProperties
                If tg.PresetName = ListBoxPresets.SelectedItem.ToString Then
                    TagPropertiesToChange.Add(tg)
                    tg.PresetName = newpresetname
                    NewTagPropertiesToAdd.Add(tg)
                End If
            Next

        End If

        For Each tg As TagCreationProperty In TagPropertiesToChange
            AllTagCreationProperties.Remove(tg)
        Next

        For Each tg As TagCreationProperty In NewTagPropertiesToAdd
            tg.PresetName = newpresetname
            AllTagCreationProperties.Add(tg)
        Next


        WriteTextFileFromPresets()
        ReadElementTaggerPresetsFromTextFile(CurrentTemplateFileBox.Text)
        DoneInitializing = False
        SetListBoxesFromPresets(ListBoxPresets.SelectedItems(0).ToString)
        DoneInitializing = True
        RefreshTagListFromSelectedPreset()
        Try
            ' If the new name is not in the refreshed list, IndexOf gives -1 and SetSelected
            ' throws. The Catch lets the finish message still show.
            ListBoxPresets.SetSelected(ListBoxPresets.Items.IndexOf(newpresetname), True)
            ListBoxPresets.SetSelected(0, False)
        Catch Ex As Exception
            Dim whatisex As String = ""
        End Try


        MsgBox("Preset has been renamed.", , "Finished Rename")


    End Sub

    Private Sub RadioButtonSelectMultipleViews_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonSelectMultipleViews.CheckedChanged
        If RadioButtonSelectMultipleViews.Checked = True Then
            ' In this mode nothing is counted here; the label only points the user to Apply.
            LabelNumElementsSelected.Text = "Click Apply to select views"
        End If
    End Sub

    Private Sub CheckedListBoxTags_MouseClick(sender As Object, e As MouseEventArgs) Handles CheckedListBoxTags.MouseClick
    End Sub
    ''' <summary>
    ''' Keeps "only untagged" and "delete existing tags" exclusive: checking one disables the other.
    ''' If the other is already checked, this box is turned back off, with DoneInitializing lowered
    ''' so the revert does not re-enter this handler.
    ''' </summary>
    Private Sub CheckBoxOnlyUntagged_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxOnlyUntagged.CheckedChanged
        If Not DoneInitializing Then Exit Sub
        CheckBoxDeleteExistingTags.Enabled = Not CheckBoxOnlyUntagged.Checked
        If Me.CheckBoxDeleteExistingTags.Checked Then
            DoneInitializing = False
            CheckBoxOnlyUntagged.Checked = False
            DoneInitializing = True
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the handler above, with the two boxes swapped.
    ''' </summary>
    Private Sub CheckBoxDeleteExistingTags_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxDeleteExistingTags.CheckedChanged
        If Not DoneInitializing Then Exit Sub
        CheckBoxOnlyUntagged.Enabled = Not CheckBoxDeleteExistingTags.Checked
        If CheckBoxOnlyUntagged.Checked Then
            DoneInitializing = False
            CheckBoxDeleteExistingTags.Checked = False
            DoneInitializing = True
        End If
    End Sub

    ''' <summary>
    ''' When focus leaves the tag type box, the not-loaded label is shown if the typed name does not
    ''' exactly match one of the listed types.
    ''' </summary>
    Private Sub ComboBoxTagType_Leave(sender As Object, e As EventArgs) Handles ComboBoxTagType.Leave
        If ComboBoxTagType.Items.Contains(ComboBoxTagType.Text) Then
            LabelThisTagNotLoaded.Visible = False
        Else : LabelThisTagNotLoaded.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Changes to orientation, leader end, rotation limits and offset base all go through
    ''' StartedCustomEdit.
    ''' </summary>
    Private Sub ComboBoxOrientation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxOrientation.SelectedIndexChanged
        StartedCustomEdit()
    End Sub

    ''' <summary>
    ''' Switching the leader end raises CheckedChanged on both radio buttons, so StartedCustomEdit
    ''' runs twice per switch.
    ''' </summary>
    Private Sub RadioButtonAttachedEnd_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonAttachedEnd.CheckedChanged
        StartedCustomEdit()
    End Sub

    Private Sub RadioButtonFreeEnd_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonFreeEnd.CheckedChanged
        StartedCustomEdit()
    End Sub

    Private Sub CheckBox180degreeLimit_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox180degreeLimit.CheckedChanged
        StartedCustomEdit()
    End Sub

    Private Sub CheckBoxSameSideLimit_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxSameSideLimit.CheckedChanged
        StartedCustomEdit()

    End Sub

    Private Sub ComboBoxOffsetFrom_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxOffsetFrom.SelectedIndexChanged
        StartedCustomEdit()
    End Sub

#End Region 'More UI

End Class
