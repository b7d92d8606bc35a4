Partial Public Class ElementTagger
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Load reads MyDoc and MyUIDoc, and GetListofCategoriesAndSubcategories reads MyApp, so these
    ''' must be set before the form is shown.
    ''' </summary>
    Dim MyApp As Autodesk.Revit.UI.UIApplication
    Dim MyUIDoc As Autodesk.Revit.UI.UIDocument
    Dim MyDoc As Autodesk.Revit.DB.Document
    ''' <summary>
    ''' The command data the form was opened with, the user's Documents folder, its RFTools Files
    ''' folder (with a trailing backslash) and the preset file in use; HasCancelled is set by Cancel
    ''' and polled while tags are applied.
    ''' </summary>
    Dim revit As Autodesk.Revit.UI.ExternalCommandData
    Dim MyDocsPath As String
    Dim RFToolsFilesPath As String
    Dim MyTemplatesFilePath As String
    Dim HasCancelled As Boolean
    ''' <summary>
    ''' StartedCustomEdit returns early until Load sets this to True at its very end, so control
    ''' events fired while Load fills the lists don't mark the dialog as customised.
    ''' </summary>
    Dim DoneInitializing As Boolean
    ''' <summary>
    ''' Holds each distinct preset name once, in file order, while AllTagCreationProperties holds
    ''' one entry per TagPreset line, so several entries can share one name. Both lists are cleared,
    ''' not created, when the file is read, so they must already exist before Load.
    ''' </summary>
    Dim ListOfPresetNames As New List(Of String)
    Dim AllTagCreationProperties As New List(Of TagCreationProperty)
    ''' <summary>
    ''' Filled in Load with every element in the link category of the host document, and scanned
    ''' later by GetLinkTransform, so that lookup only finds links after Load has run.
    ''' </summary>
    Dim ListOfLinkedModelElements As IList(Of Autodesk.Revit.DB.Element)

    Private Sub ElementTagger_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DoneInitializing = False
        ComboBoxCategory.Items.Clear()
        ' Only tag categories are offered, and any name containing "room" or "space" in any letter
        ' case is left out, so a category named "Room Tags" would never appear. A category whose
        ' properties throw is skipped by the empty Catch.
        For Each CatItem As Autodesk.Revit.DB.Category In MyDoc.Settings.Categories
            Try
                If CatItem.IsTagCategory Then
                    Dim StringToAdd = CatItem.Name
                    If Not (StringToAdd.ToLower.Contains("room") Or StringToAdd.ToLower.Contains("space")) Then
                        ComboBoxCategory.Items.Add(StringToAdd)
                    End If
                End If
            Catch ex As Exception
                Dim junk = "junk"
            End Try
        Next
        ' The first category is picked only when at least one qualified, so an empty list leaves
        ' the text blank.
        If Me.ComboBoxCategory.Items.Count > 0 Then
            ComboBoxCategory.Text = ComboBoxCategory.Items(0)
        End If

        Dim LinkCollector As New Autodesk.Revit.DB.FilteredElementCollector(MyDoc)
        ListOfLinkedModelElements = LinkCollector.OfCategory(Autodesk.Revit.DB.BuiltInCategory.OST_RvtLinks).ToElements

        ' Presets must be read before SetListBoxesFromPresets, which builds the list box from
        ' ListOfPresetNames. Selecting "<None>" first means RefreshTagListFromSelectedPreset shows
        ' only the current-settings row, checked.
        ReadElementTaggerPresetsFromTextFile(CurrentTemplateFileBox.Text)
        SetListBoxesFromPresets("<None>")
        RefreshTagListFromSelectedPreset()
        ' Counts whatever elements are selected in the model when the dialog opens. The label is
        ' not updated again in the shown code.
        Dim TmpListOfIDs As List(Of Autodesk.Revit.DB.ElementId) = MyUIDoc.Selection.GetElementIds
        Me.LabelNumElementsSelected.Text = TmpListOfIDs.Count & " Elements in Selection"
        ' Set last so that handlers triggered by the list changes above don't mark the dialog as
        ' customised.
        Me.DoneInitializing = True
    End Sub

    Private Sub ReadElementTaggerPresetsFromTextFile(MyFileName As String)
        ' Both lists are cleared before the existence check, so a missing file leaves no presets
        ' instead of the ones from a previously read file.
        Me.ListOfPresetNames.Clear()
        Me.AllTagCreationProperties.Clear()
        Dim AllLines As Array
        Dim AllLinesList As New List(Of String)

        If Not System.IO.File.Exists(MyFileName) Then
            Exit Sub
        End If

        AllLines = System.IO.File.ReadAllLines(MyFileName)

        AllLinesList.AddRange(AllLines)

        Try
            For LineIndex As Integer = 0 To AllLinesList.Count - 1
                Try
                    ' Blank or whitespace-only lines are skipped before splitting, so they never
                    ' raise the per-line read error.
                    If AllLinesList(LineIndex).Trim = "" Then Continue For
                    ' Fields are split on tab and read purely by position, so the index order here
                    ' must match the order WriteTextFileFromPresets writes them in.
                    Dim WordArray() As String = AllLinesList(LineIndex).Split(ControlChars.Tab)
                    ' Only lines whose first field is exactly "TagPreset" become entries; every
                    ' other line is ignored without a message.
                    If WordArray(0) = "TagPreset" Then
                        Dim ReadInProperty As New TagCreationProperty
                        ReadInProperty.PresetName = WordArray(1)
                        ' A name is listed once even when many lines carry it, which lets one
                        ' preset hold several tag rows.
                        If Not Me.ListOfPresetNames.Contains(ReadInProperty.PresetName) Then
                            Me.ListOfPresetNames.Add(ReadInProperty.PresetName)
                        End If

                        ReadInProperty.TagPresetDescription = WordArray(2)
                        ReadInProperty.Category = WordArray(3)
                        ReadInProperty.FamilyType = WordArray(4)
                        ReadInProperty.Orientation = WordArray(5)
                        ' Boolean fields go through CBool, which accepts "True"/"False" as written
                        ' by CStr, and also numbers. Any other text, or a missing field, falls
                        ' back to False instead of dropping the line.
                        Try
                            ReadInProperty.HasLeader = CBool(WordArray(6))
                        Catch ex As Exception
                            ReadInProperty.HasLeader = False
                        End Try
                        ' Unguarded indexes throw when the field is missing, which the per-line
                        ' Catch reports before skipping the whole line. Because fields 30 and 31
                        ' are guarded but 29 is not, a line needs at least 30 fields.
                        ReadInProperty.LeaderType = WordArray(7)
                        ReadInProperty.OffsetFrom = WordArray(8)
                        ReadInProperty.OffsetUnits = WordArray(9)
                        ReadInProperty.OffsetX = WordArray(10)
                        ReadInProperty.OffsetXOperand = WordArray(11)
                        ReadInProperty.OffsetXParameter = WordArray(12)
                        ReadInProperty.XFactor = WordArray(13)
                        ReadInProperty.OffsetY = WordArray(14)
                        ReadInProperty.OffsetYOperand = WordArray(15)
                        ReadInProperty.OffsetYParameter = WordArray(16)
                        ReadInProperty.Yfactor = WordArray(17)
                        Try
                            ReadInProperty.RelativeToRotation = CBool(WordArray(18))
                        Catch ex As Exception
                            ReadInProperty.RelativeToRotation = False
                        End Try
                        Try
                            ReadInProperty.OnlyTagIf = CBool(WordArray(19))
                        Catch ex As Exception
                            ReadInProperty.OnlyTagIf = False
                        End Try
                        ReadInProperty.Param1 = WordArray(20)
                        ReadInProperty.Param1Operator = WordArray(21)
                        ReadInProperty.CompareValue1 = WordArray(22)
                        ReadInProperty.Param2 = WordArray(23)
                        ReadInProperty.Param2Operator = WordArray(24)
                        ReadInProperty.CompareValue2 = WordArray(25)
                        Try
                            ReadInProperty.Rotation180DegreeLimit = CBool(WordArray(26))
                        Catch ex As Exception
                            ReadInProperty.Rotation180DegreeLimit = False
                        End Try
                        Try
                            ReadInProperty.ParametersAreDistanceType = CBool(WordArray(27))
                        Catch ex As Exception
                            ReadInProperty.ParametersAreDistanceType = False
                        End Try
                        Try
                            ReadInProperty.UseScaleFactor = CBool(WordArray(28))
                        Catch ex As Exception
                            ReadInProperty.UseScaleFactor = False
                        End Try
                        ReadInProperty.BaseScaleFactor = WordArray(29)
                        Try
                            ReadInProperty.RotationSameSideLimit = CBool(WordArray(30))
                        Catch ex As Exception
                            ReadInProperty.RotationSameSideLimit = False
                        End Try
                        Try
                            ReadInProperty.UseORforParams = CBool(WordArray(31))
                        Catch ex As Exception
                            ReadInProperty.UseORforParams = False
                        End Try
                        Try
                            ' Fields 32 to 37 are all or nothing. A line with 35 fields sets
                            ' Param3, Param3Operator and CompareValue3, then throws at index 35,
                            ' and this Catch blanks all six.
                            ReadInProperty.Param3 = WordArray(32)
                            ReadInProperty.Param3Operator = WordArray(33)
                            ReadInProperty.CompareValue3 = WordArray(34)
                            ReadInProperty.Param4 = WordArray(35)
                            ReadInProperty.Param4Operator = WordArray(36)
                            ReadInProperty.CompareValue4 = WordArray(37)
                        Catch ex As Exception
                            ReadInProperty.Param3 = ""
                            ReadInProperty.Param3Operator = ""
                            ReadInProperty.CompareValue3 = ""
                            ReadInProperty.Param4 = ""
                            ReadInProperty.Param4Operator = ""
                            ReadInProperty.CompareValue4 = ""
                        End Try
                        AllTagCreationProperties.Add(ReadInProperty)
                    End If
                Catch ex As Exception
                    ' LineIndex is zero-based, so one is added to report the line number a user
                    ' sees in an editor.
                    Autodesk.Revit.UI.TaskDialog.Show("Read Error", "Error reading line " & LineIndex + 1 & " of file: " & MyFileName & " .  This line will be skipped." & vbCrLf & vbCrLf & "Contents of entry with error: " & AllLinesList(LineIndex) & vbCrLf & vbCrLf & ex.Message)
                End Try
            Next

        Catch ex As Exception
            MsgBox(ex.Message, , "Read Error")
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole file named in CurrentTemplateFileBox from AllTagCreationProperties, so
    ''' any line not held in that list, including non-TagPreset lines, is lost. Presets exist only
    ''' in memory until this runs.
    ''' </summary>
    Sub WriteTextFileFromPresets()
        Dim FileName As String = CurrentTemplateFileBox.Text
        Dim TextOutArray() As String
        Dim TextOutList As New List(Of String)

        For Each ExistingTagProperty As TagCreationProperty In Me.AllTagCreationProperties
            Dim Entry As String = ""
            ' Field order mirrors the indices read in ReadElementTaggerPresetsFromTextFile.
            ' Booleans are written with CStr as "True"/"False" so CBool reads them back. The five
            ' trailing tabs add empty fields 38 to 42, which the reader never looks at.
            Entry = "TagPreset" & ControlChars.Tab & ExistingTagProperty.PresetName &
                    ControlChars.Tab & ExistingTagProperty.TagPresetDescription &
                    ControlChars.Tab & ExistingTagProperty.Category &
                    ControlChars.Tab & ExistingTagProperty.FamilyType &
                    ControlChars.Tab & ExistingTagProperty.Orientation &
                    ControlChars.Tab & CStr(ExistingTagProperty.HasLeader) &
                    ControlChars.Tab & ExistingTagProperty.LeaderType &
                    ControlChars.Tab & ExistingTagProperty.OffsetFrom &
                    ControlChars.Tab & ExistingTagProperty.OffsetUnits &
                    ControlChars.Tab & ExistingTagProperty.OffsetX &
                    ControlChars.Tab & ExistingTagProperty.OffsetXOperand &
                    ControlChars.Tab & ExistingTagProperty.OffsetXParameter &
                    ControlChars.Tab & ExistingTagProperty.XFactor &
                    ControlChars.Tab & ExistingTagProperty.OffsetY &
                    ControlChars.Tab & ExistingTagProperty.OffsetYOperand &
                    ControlChars.Tab & ExistingTagProperty.OffsetYParameter &
                    ControlChars.Tab & ExistingTagProperty.Yfactor &
                    ControlChars.Tab & CStr(ExistingTagProperty.RelativeToRotation) &
                    ControlChars.Tab & CStr(ExistingTagProperty.OnlyTagIf) &
                    ControlChars.Tab & ExistingTagProperty.Param1 &
                    ControlChars.Tab & ExistingTagProperty.Param1Operator &
                    ControlChars.Tab & ExistingTagProperty.CompareValue1 &
                    ControlChars.Tab & ExistingTagProperty.Param2 &
                    ControlChars.Tab & ExistingTagProperty.Param2Operator &
                    ControlChars.Tab & ExistingTagProperty.CompareValue2 &
                    ControlChars.Tab & CStr(ExistingTagProperty.Rotation180DegreeLimit) &
                    ControlChars.Tab & CStr(ExistingTagProperty.ParametersAreDistanceType) &
                    ControlChars.Tab & CStr(ExistingTagProperty.UseScaleFactor) &
                    ControlChars.Tab & ExistingTagProperty.BaseScaleFactor &
                    ControlChars.Tab & CStr(ExistingTagProperty.RotationSameSideLimit) &
                    ControlChars.Tab & CStr(ExistingTagProperty.UseORforParams) &
                    ControlChars.Tab & ExistingTagProperty.Param3 &
                    ControlChars.Tab & ExistingTagProperty.Param3Operator &
                    ControlChars.Tab & ExistingTagProperty.CompareValue3 &
                    ControlChars.Tab & ExistingTagProperty.Param4 &
                    ControlChars.Tab & ExistingTagProperty.Param4Operator &
                    ControlChars.Tab & ExistingTagProperty.CompareValue4 &
                    ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab
            TextOutList.Add(Entry)
        Next

        TextOutArray = TextOutList.ToArray

        Try
            ' The file is written as UTF-16 with a byte order mark, which File.ReadAllLines
            ' detects when reading it back. Any exception is caught here and shown in a dialog, so
            ' callers carry on regardless.
            System.IO.File.WriteAllLines(FileName, TextOutArray, System.Text.Encoding.Unicode)
        Catch ex As Exception
            Autodesk.Revit.UI.TaskDialog.Show("Unable to Write Templates File", "Unable to Write Templates File.  Folder may be read-only.")
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the preset list from ListOfPresetNames and always appends "&lt;None&gt;" last. If
    ''' the requested name is absent, index 0 is selected instead, which is the first preset or
    ''' "&lt;None&gt;" when there are none. Items.Contains compares the Object argument by value, so
    ''' a string name matches.
    ''' </summary>
    Private Sub SetListBoxesFromPresets(PresetNameToselect As Object)
        Me.ListBoxPresets.Items.Clear()
        For Each PresetName As String In Me.ListOfPresetNames
            Me.ListBoxPresets.Items.Add(PresetName)
        Next
        Me.ListBoxPresets.Items.Add("<None>")
        If Me.ListBoxPresets.Items.Contains(PresetNameToselect) Then
            Me.ListBoxPresets.SetSelected(Me.ListBoxPresets.Items.IndexOf(PresetNameToselect), True)
        Else
            Me.ListBoxPresets.SetSelected(0, True)
        End If

    End Sub

    Private Sub RefreshTagListFromSelectedPreset()
        ' "<None>" is always present, so more than one item means at least one real preset exists.
        If Me.ListBoxPresets.Items.Count > 1 Then
            Me.NoPresetsLabel.Visible = False
        Else
            Me.NoPresetsLabel.Visible = True
        End If

        Me.CheckedListBoxTags.Items.Clear()
        ' Row 0 always stands for the dialog's current settings. Each following row is one preset
        ' entry, shown by its description, whose PresetName is among the selected presets.
        Me.CheckedListBoxTags.Items.Add("<Current Selected Settings>")
        Dim TagNameIsInvalid As Boolean = False
        For Each ExistingTagProperty As TagCreationProperty In Me.AllTagCreationProperties
            If Me.ListBoxPresets.SelectedItems.Contains(ExistingTagProperty.PresetName) Then
                ' When GetTagIDFromLoadedTags returns Nothing for any listed entry, the warning
                ' label is shown, but the row is still added.
                Dim TagID As Autodesk.Revit.DB.ElementId = GetTagIDFromLoadedTags(ExistingTagProperty)
                If TagID Is Nothing Then
                    TagNameIsInvalid = True
                Else
                End If
                CheckedListBoxTags.Items.Add(ExistingTagProperty.TagPresetDescription)
            End If
        Next
        LabelTagWarning.Visible = TagNameIsInvalid
        ' Every preset row starts checked. For example, selecting a preset with two entries gives
        ' rows 1 and 2 checked.
        For I As Integer = 1 To CheckedListBoxTags.Items.Count - 1
            CheckedListBoxTags.SetItemChecked(I, True)
        Next

        ' Row 0 is checked only when the sole selection is "<None>". Any selection that includes a
        ' real preset leaves the current settings unchecked.
        If Me.ListBoxPresets.SelectedItems.Count = 1 And Me.ListBoxPresets.SelectedItems.Contains("<None>") Then
            CheckedListBoxTags.SetItemChecked(0, True)
        Else
            CheckedListBoxTags.SetItemChecked(0, False)
        End If
        ' Highlights the first preset row when there is one.
        If Me.CheckedListBoxTags.Items.Count > 1 Then
            Me.CheckedListBoxTags.SetSelected(1, True)
        End If
    End Sub

    Private Sub CheckBoxLeader_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxLeader.CheckedChanged
        ' The leader end choices only make sense with a leader, so they are enabled exactly when
        ' the box is checked.
        Me.RadioButtonAttachedEnd.Enabled = Me.CheckBoxLeader.Checked
        Me.RadioButtonFreeEnd.Enabled = Me.CheckBoxLeader.Checked
        Call StartedCustomEdit()
    End Sub

    ''' <summary>
    ''' Collects unique category names across every document open in the application, plus
    ''' "Category: Subcategory" entries. For example, a category "Doors" with a subcategory "Frame"
    ''' yields "Doors" and "Doors: Frame". Names seen in several documents are kept once.
    ''' </summary>
    Private Function GetListofCategoriesAndSubcategories() As List(Of String)
        Dim ListOfUniqueSubcategoryNames As New List(Of String)

        For Each OpenDocument As Autodesk.Revit.DB.Document In MyApp.Application.Documents
            For Each CatItem As Autodesk.Revit.DB.Category In OpenDocument.Settings.Categories
                Try
                    Dim StringToAdd = CatItem.Name
                    ' Any category whose name contains ".dwg" in any case is skipped along with
                    ' all its subcategories.
                    If StringToAdd.ToLower.Contains(".dwg") Then Continue For
                    If Not ListOfUniqueSubcategoryNames.Contains(StringToAdd) Then ListOfUniqueSubcategoryNames.Add(StringToAdd)
                    For Each SubCat As Autodesk.Revit.DB.Category In CatItem.SubCategories
                        Try
                            If Not ListOfUniqueSubcategoryNames.Contains(StringToAdd & ": " & SubCat.Name) Then ListOfUniqueSubcategoryNames.Add(StringToAdd & ": " & SubCat.Name)
                        Catch ex As Exception
                            Dim junk = "junk"
                        End Try
                    Next
                Catch ex As Exception
                    Dim junk = "junk"
                End Try
            Next
        Next
        Return ListOfUniqueSubcategoryNames
    End Function

    Private Sub StartedCustomEdit()
        ' Does nothing until Load has finished, so programmatic changes during setup don't count
        ' as user edits.
        If Not Me.DoneInitializing Then Exit Sub
        If Me.CheckedListBoxTags.Items.Count > 0 Then
            ' Checks the "<Current Selected Settings>" row, which RefreshTagListFromSelectedPreset
            ' always places at index 0.
            Me.CheckedListBoxTags.SetItemChecked(Me.CheckedListBoxTags.Items.IndexOf("<Current Selected Settings>"), True)
            ' The base scale is filled in only on the first edit, while the custom label is still
            ' hidden. Later edits keep whatever the user typed. The Project Browser has no drawing
            ' scale, so 96 is used there instead of the active view's scale.
            If Not Me.LabelCustomActive.Visible Then
                If MyUIDoc.ActiveView.ViewType = Autodesk.Revit.DB.ViewType.ProjectBrowser Then
                    Me.TextBoxBaseScale.Text = 96
                Else
                    Me.TextBoxBaseScale.Text = MyUIDoc.ActiveView.Scale
                End If
            End If
            Me.LabelCustomActive.Visible = True
        End If
    End Sub

    Private Sub ComboBoxCategory_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxCategory.SelectedIndexChanged
        ' Tag types are rebuilt before the custom flag is set. FilterFamilyTypeList selecting
        ' index 0 can also raise the tag-type change event, so StartedCustomEdit may run twice,
        ' which only repeats the same settings.
        FilterFamilyTypeList()
        StartedCustomEdit()
    End Sub

    ''' <summary>
    ''' Lists every element type in the selected category as "[Family]Type"; a family "Door Tag"
    ''' with type "Standard" shows as "[Door Tag]Standard". The first entry is selected, or the text
    ''' is cleared when none exist.
    ''' </summary>
    Private Sub FilterFamilyTypeList()
        Me.ComboBoxTagType.Items.Clear()
        Dim MySelectedCategory As Autodesk.Revit.DB.Category = GetCategoryFromString(Me.ComboBoxCategory.Text)
        Dim TempElementIDCollection As ICollection(Of Autodesk.Revit.DB.Element) = New List(Of Autodesk.Revit.DB.Element)
        Dim ArrayOfTypeNames() As String
        Dim iCount As Integer = 0

        Try

            Dim FilteredFamilyList As New Autodesk.Revit.DB.FilteredElementCollector(MyDoc)
            Dim rcatefilter As New Autodesk.Revit.DB.ElementCategoryFilter(MySelectedCategory.Id)
            Dim rclasfilter As New Autodesk.Revit.DB.ElementClassFilter(GetType(Autodesk.Revit.DB.ElementType))
            Dim rfilter As New Autodesk.Revit.DB.LogicalAndFilter(rcatefilter, rclasfilter)

            TempElementIDCollection = FilteredFamilyList.WherePasses(rfilter).ToElements
        Catch ex As Exception
            MsgBox("Unable to filter selected category.")
        End Try

        For Each FamilySymbolOrTypeObject As Autodesk.Revit.DB.Element In TempElementIDCollection
            ' FamilySymbol is tried first so its owning Family's name is used. Other element types
            ' fall back to their FamilyName property.
            Dim ThisSymbol As Autodesk.Revit.DB.FamilySymbol = TryCast(FamilySymbolOrTypeObject, Autodesk.Revit.DB.FamilySymbol)
            If ThisSymbol IsNot Nothing Then
                ' The array grows by one slot per match, so it stays Nothing when no type matches,
                ' which the check below relies on.
                ReDim Preserve ArrayOfTypeNames(iCount)
                ArrayOfTypeNames(iCount) = "[" & ThisSymbol.Family.Name & "]" & ThisSymbol.Name
                iCount += 1
            Else
                Dim ThisType As Autodesk.Revit.DB.ElementType = TryCast(FamilySymbolOrTypeObject, Autodesk.Revit.DB.ElementType)
                If ThisType IsNot Nothing Then
                    ReDim Preserve ArrayOfTypeNames(iCount)
                    ArrayOfTypeNames(iCount) = "[" & ThisType.FamilyName & "]" & ThisType.Name
                    iCount += 1
                Else
                End If
            End If
        Next

        If ArrayOfTypeNames Is Nothing Then
            ComboBoxTagType.Text = ""
        Else
            Me.ComboBoxTagType.Items.AddRange(ArrayOfTypeNames)
            ComboBoxTagType.SelectedIndex = 0
        End If

    End Sub

    Private Sub ComboBoxCategory_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboBoxCategory.KeyDown
        ' Closes the dropdown as soon as a key is pressed in the category box.
        Me.ComboBoxCategory.DroppedDown = False
    End Sub

    Private Sub ComboBoxTagType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxTagType.SelectedIndexChanged
        StartedCustomEdit()
    End Sub

    Private Sub ComboBoxTagType_KeyDown(sender As Object, e As KeyEventArgs) Handles ComboBoxTagType.KeyDown
        ' Closes the dropdown as soon as a key is pressed in the tag type box.
        Me.ComboBoxTagType.DroppedDown = False
    End Sub


    ''' <summary>
    ''' Finds the first link instance whose type name appears anywhere in the given document's
    ''' PathName and returns its total transform. The Identity transform is returned when no
    ''' instance matches, or when Load has not yet filled the list.
    ''' </summary>
    Private Function GetLinkTransform(MyLink As Autodesk.Revit.DB.Document) As Autodesk.Revit.DB.Transform
        Dim TempTransform As Autodesk.Revit.DB.Transform = Autodesk.Revit.DB.Transform.Identity
        For Each LinkedElement In ListOfLinkedModelElements
            ' The link category holds both link types and link instances, so TryCast keeps only
            ' instances. The substring match means the first instance, in collector order, whose
            ' type name occurs in the path wins.
            Dim LinkedInstance As Autodesk.Revit.DB.Instance = TryCast(LinkedElement, Autodesk.Revit.DB.Instance)
            If LinkedInstance IsNot Nothing Then
                Dim LinkedInstanceType As Autodesk.Revit.DB.Element = MyDoc.GetElement(LinkedInstance.GetTypeId)
                Dim MyName As String = LinkedInstanceType.Name
                If MyLink.PathName.Contains(MyName) Then
                    TempTransform = LinkedInstance.GetTotalTransform
                    Exit For
                End If
            End If
        Next
        Return TempTransform
    End Function

End Class
