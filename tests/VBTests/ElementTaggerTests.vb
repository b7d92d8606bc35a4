' Exercises the element tagger command end to end against text models. Each test queues window
' steps on a Ui, then RunTagger opens the model and runs the command, and each step acts on its
' titled window when that window appears. A step built with ui.Press fills controls through Ctl
' and then presses the named button; with an empty button name, the step's own action closes the
' form. After the run, assertions read the tags through Tags, along with the preset file and the
' settings file that Profile prepares. Steps are added in the order the windows open, so a missing
' or extra window breaks the sequence.
Imports Autodesk.Revit.DB
Imports Revit.GARRILOR

Public Class ElementTaggerTests

    ''' <summary>
    ''' Copies both models and the three-row preset file into a new folder and points the profile at
    ''' that preset file, so every test that starts here opens with the Doors and Lights presets
    ''' listed.
    ''' </summary>
    Private Function Model() As String
        Dim dir As String = Fresh("Tagging.rvt", "Structure.rvt", "Presets.txt")
        Profile(dir & "Presets.txt")
        Return dir
    End Function

    ''' <summary>
    ''' Handles the result window shown after each apply: no button is pressed, the window is just
    ''' closed, so control returns to the tagger form.
    ''' </summary>
    Private Shared Function Finish(ui As Ui) As Func(Of Form, Boolean)
        Return ui.Press("Finished Creating Tags", "", Sub(f) f.Close())
    End Function

    ''' <summary>
    ''' Ends a run by closing the tagger form. The optional action runs first against the live form,
    ''' which is how tests read control state after the form has loaded its presets.
    ''' </summary>
    Private Shared Function CloseTagger(ui As Ui, Optional action As Action(Of Form) = Nothing) As Func(Of Form, Boolean)
        Return ui.Press("Element Tagger", "", Sub(f)
                                                  If action IsNot Nothing Then action(f)
                                                  f.Close()
                                              End Sub)
    End Function

    ''' <summary>
    ''' Presses Apply Selected Tags after the scope action has set presets and options. The tagger
    ''' stays open afterwards, so a Finish step and a later tagger step must follow.
    ''' </summary>
    Private Shared Function Apply(ui As Ui, scope As Action(Of Form)) As Func(Of Form, Boolean)
        Return ui.Press("Element Tagger", "Apply Selected Tags", scope)
    End Function

    ''' <summary>
    ''' Chooses both presets with all elements in the current view. Without these radio buttons the
    ''' tagger keeps its default scope, the current selection, as the selection test shows.
    ''' </summary>
    Private Shared Sub AllInView(f As Form)
        SelectPresets(f, "Doors", "Lights")
        Ctl(Of RadioButton)(f, "RadioButtonAllElements").Checked = True
        Ctl(Of RadioButton)(f, "RadioButtonAllInView").Checked = True
    End Sub

    ''' <summary>
    ''' Expected tags in the id/view/type: x,y,z form that Tags returns, for the doors and fixtures
    ''' of view 10 when both presets run. Element 202 has two rows because the Lights preset adds
    ''' the emergency tag only where its condition holds.
    ''' </summary>
    Private Shared ReadOnly HostTags As String() = {"101/10/Standard: 10,0.75,7", "102/10/Standard: 20,5.75,7",
        "201/10/Standard: 6,5,9", "202/10/Emergency: 15,4,9", "202/10/Standard: 16,5,9"}

    <Fact>
    Public Sub OpenOnAFreshProfileWritesTheDefaultPresetsAndListsTagTypes()
        ' Profile(Nothing) leaves no preset path configured and the copied folder has no preset
        ' file, so the command must create both.
        Dim dir As String = Fresh("Tagging.rvt", "Structure.rvt")
        Profile(Nothing)
        Dim seen As New List(Of String)
        Using ui As New Ui()
            ui.Add(CloseTagger(ui, Sub(f)
                                       ' Read right after load: the combo holds the expanded
                                       ' preset path, categories come from the tag families in the
                                       ' model, tag types show as [family]type, and the presets
                                       ' list is headed by <None>.
                                       seen.Add(Ctl(Of ComboBox)(f, "CurrentTemplateFileBox").Text)
                                       seen.Add(String.Join("|", Ctl(Of ComboBox)(f, "ComboBoxCategory").Items.Cast(Of String)))
                                       seen.Add(String.Join("|", Ctl(Of ComboBox)(f, "ComboBoxTagType").Items.Cast(Of String)))
                                       seen.Add(String.Join("|", Ctl(Of ListBox)(f, "ListBoxPresets").Items.Cast(Of String)))
                                   End Sub))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        ' The default file lands in an RFTools Files folder under the Documents root, while the
        ' settings line stores it with %UserProfile% unexpanded.
        Dim presetFile As String = Documents & "\RFTools Files\ElementTaggerTemplates.txt"
        Assert.Equal({presetFile, "Door Tags|Lighting Fixture Tags", "[Door Tag]Standard", "<None>|Doors|Lighting"}, seen)
        ' The default file begins with a Doors preset row; rows are tab-separated, with TagPreset
        ' as the first field.
        Assert.True(File.ReadAllText(presetFile).StartsWith("TagPreset" & vbTab & "Doors"))
        Assert.Equal({"[ElementTaggerTemplatePath]=%UserProfile%\RFTools Files\ElementTaggerTemplates.txt"}, File.ReadAllLines(Settings))
    End Sub

    <Fact>
    Public Sub OpenTakesThePresetFileFromTheIniAndOffersThePreviousOne()
        Dim dir As String = Model()
        ' Mine.txt is a copy of the model's preset file, so its presets match Model's. The ini
        ' stores it with %UserProfile%, which the combo shows expanded to the Documents root.
        Directory.CreateDirectory(Documents & "/presets")
        File.Copy(dir & "Presets.txt", Documents & "/presets/Mine.txt", True)
        Profile("%UserProfile%\presets\Mine.txt", dir & "Old.txt")
        Dim seen As New List(Of String)
        Using ui As New Ui()
            ui.Add(CloseTagger(ui, Sub(f)
                                       seen.AddRange(Ctl(Of ComboBox)(f, "CurrentTemplateFileBox").Items.Cast(Of String))
                                       seen.Add(String.Join("|", Ctl(Of ListBox)(f, "ListBoxPresets").Items.Cast(Of String)))
                                   End Sub))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        ' The first combo item is the current file; the second is the previous one taken from the
        ' ini.
        Assert.Equal({Documents & "\presets\Mine.txt", dir & "Old.txt", "<None>|Doors|Lights"}, seen)
    End Sub

    <Fact>
    Public Sub ChoosingThePreviousFileReadsItAndSwapsTheIniKeys()
        Dim dir As String = Model()
        ' Other.txt keeps only the first preset row, a Doors row, so its list differs from
        ' Presets.txt and shows which file was read.
        File.WriteAllLines(dir & "Other.txt", File.ReadAllLines(dir & "Presets.txt").Take(1))
        Profile(dir & "Presets.txt", dir & "Other.txt")
        Dim presets As String = ""
        Using ui As New Ui()
            ui.Add(CloseTagger(ui, Sub(f)
                                       ' Index 1 is the previous file; choosing it reloads the
                                       ' preset list from Other.txt.
                                       Ctl(Of ComboBox)(f, "CurrentTemplateFileBox").SelectedIndex = 1
                                       presets = String.Join("|", Ctl(Of ListBox)(f, "ListBoxPresets").Items.Cast(Of String))
                                   End Sub))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        Assert.Equal("<None>|Doors", presets)
        ' The keys swap: the chosen file becomes the current path, and the file it replaced
        ' becomes the previous one.
        Assert.Equal({"[ElementTaggerTemplatePath]=" & dir & "Other.txt", "[ElementTaggerTemplatePreviousPath]=" & dir & "Presets.txt"}, File.ReadAllLines(Settings))
    End Sub

    <Fact>
    Public Sub BrowsingToANewFileStartsItFromTheDefaults()
        Dim dir As String = Model()
        Using ui As New Ui()
            ' The ... button opens the Open or Create dialog, which the next step answers by
            ' naming a file that does not exist yet.
            ui.Add(ui.Press("Element Tagger", "..."))
            ui.Add(ui.Press("Open or Create", "", Sub(f) FileDialogs.Choose(f, dir & "New.txt")))
            ui.Add(CloseTagger(ui))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        ' A file that did not exist is filled with the default presets, so it starts with the
        ' Doors row whose description is Door tag at insertion.
        Assert.True(File.ReadAllText(dir & "New.txt").StartsWith("TagPreset" & vbTab & "Doors" & vbTab & "Door tag at insertion"))
        ' As with choosing the previous file, the old current path moves to the previous key.
        Assert.Equal({"[ElementTaggerTemplatePath]=" & dir & "New.txt", "[ElementTaggerTemplatePreviousPath]=" & dir & "Presets.txt"}, File.ReadAllLines(Settings))
    End Sub

    <Fact>
    Public Sub PresetRowsAreCheckedAClickLoadsOneAndAnEditMakesCustomSettings()
        Dim dir As String = Model()
        Dim seen As New List(Of String)
        Using ui As New Ui()
            ui.Add(CloseTagger(ui, Sub(f)
                                       ' The rows list starts with <Current Selected Settings>,
                                       ' followed by the rows of the selected preset.
                                       Dim rows As CheckedListBox = Ctl(Of CheckedListBox)(f, "CheckedListBoxTags")
                                       SelectPresets(f, "Lights")
                                       ' Selecting Lights checks both of its rows, indices 1 and
                                       ' 2, while row 0 stays unchecked.
                                       seen.Add(String.Join("|", rows.Items.Cast(Of String)) & " checked " & String.Join(",", rows.CheckedIndices.Cast(Of Integer)))
                                       ' Selecting a row loads its settings into the controls:
                                       ' here the emergency tag type, Type Mark as the first
                                       ' condition parameter, and a leader.
                                       rows.SelectedIndex = rows.Items.IndexOf("Emergency")
                                       seen.Add(Ctl(Of ComboBox)(f, "ComboBoxTagType").Text & " " & Ctl(Of TextBox)(f, "TextBoxParam1").Text & " " & Ctl(Of CheckBox)(f, "CheckBoxLeader").Checked)
                                       ' Editing an offset switches to custom settings: the custom
                                       ' label shows, row 0 becomes checked, and the base scale
                                       ' box holds 96.
                                       Ctl(Of TextBox)(f, "TextBoxOffsetX").Text = "2"
                                       seen.Add(Ctl(Of Label)(f, "LabelCustomActive").Visible & " " & rows.GetItemChecked(0) & " " & Ctl(Of TextBox)(f, "TextBoxBaseScale").Text)
                                   End Sub))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        Assert.Equal({"<Current Selected Settings>|Emergency|Fixture checked 1,2", "[Lighting Fixture Tag]Emergency Type Mark True", "True True 96"}, seen)
    End Sub

    <Fact>
    Public Sub ApplyAllElementsInTheCurrentViewTagsEachElementAtItsOffset()
        Dim dir As String = Model()
        Using ui As New Ui()
            ' One apply over both presets in view 10; the tag list is read from what RunTagger
            ' returns after the run.
            ui.Add(Apply(ui, AddressOf AllInView))
            ui.Add(Finish(ui))
            ui.Add(CloseTagger(ui))
            ' Door 101: box top centre (10, 0.25, 7) plus 6 inches up in the view; door 102 is turned
            ' a quarter, so its box is taken along the door: top centre (20, 5.25, 7) plus 0.5 ft.
            ' Fixtures: 304.8 mm = 1 ft to the right of the insertion point; the emergency row only
            ' where the type mark begins with EM, 1 ft down. Fixture 201 fails that condition.
            Assert.Equal(HostTags, Tags(RunTagger(dir & "Tagging.rvt", ui)))
        End Using
    End Sub

    <Fact>
    Public Sub ApplyToTheCurrentSelectionTagsOnlyTheSelectedElements()
        Dim dir As String = Model()
        Using ui As New Ui()
            ' No scope radio button is set, so the default current-selection scope applies. Only
            ' 101 and 201 get tags, each its standard one, and 202 gets none.
            ui.Add(Apply(ui, Sub(f) SelectPresets(f, "Doors", "Lights")))
            ui.Add(Finish(ui))
            ui.Add(CloseTagger(ui))
            Assert.Equal({"101/10/Standard: 10,0.75,7", "201/10/Standard: 6,5,9"}, Tags(RunTagger(dir & "Tagging.rvt", ui)))
        End Using
    End Sub

    <Fact>
    Public Sub ApplyToSeveralViewsTagsInEachChosenViewAtItsScale()
        Dim dir As String = Model()
        Using ui As New Ui()
            ' Fixtures only, tagged in views picked from a list rather than in the current view.
            ui.Add(Apply(ui, Sub(f)
                                 SelectPresets(f, "Lights")
                                 Ctl(Of RadioButton)(f, "RadioButtonAllElements").Checked = True
                                 Ctl(Of RadioButton)(f, "RadioButtonSelectMultipleViews").Checked = True
                             End Sub))
            ui.Add(ui.Press("Select Views", "OK", Sub(f)
                                                      Dim views As ListBox = Ctl(Of ListBox)(f, "ViewTemplateListBox")
                                                      ' Level 1 and Level 2 are views 10 and 11 in the tag
                                                      ' strings; both are picked before OK.
                                                      views.SetSelected(views.Items.IndexOf("Level 1"), True)
                                                      views.SetSelected(views.Items.IndexOf("Level 2"), True)
                                                  End Sub))
            ' Worked for fixture 201 at (5,5,9): the 1 ft offset to the right gives x 6 in view
            ' 10, but only 0.5 ft, x 5.5, in view 11. Fixture 202 at (15,5,9) has its emergency
            ' tag 1 ft down, at y 4, which becomes y 4.5 in view 11.
            ui.Add(Finish(ui))
            ui.Add(CloseTagger(ui))
            ' Level 2 is drawn at half the base scale, so its offsets are half as long.
            Assert.Equal({"201/10/Standard: 6,5,9", "201/11/Standard: 5.5,5,9", "202/10/Emergency: 15,4,9", "202/10/Standard: 16,5,9",
                          "202/11/Emergency: 15,4.5,9", "202/11/Standard: 15.5,5,9"}, Tags(RunTagger(dir & "Tagging.rvt", ui)))
        End Using
    End Sub

    <Fact>
    Public Sub ApplyToAllElementsWithLinksTagsTheLinkedFixtureWhereTheLinkPlacesIt()
        Dim dir As String = Model()
        Using ui As New Ui()
            ' Worked: the linked fixture at (2,2,9) moves by the link's placement to (102,2,9), so
            ' its standard tag lands at x 103 and its emergency tag at y 1. Linked tags carry a
            ' link: prefix, and the expected list is sorted ordinally so it compares item by item.
            ui.Add(Apply(ui, Sub(f)
                                 AllInView(f)
                                 Ctl(Of CheckBox)(f, "CheckBoxIncludeLinks").Checked = True
                             End Sub))
            ui.Add(Finish(ui))
            ui.Add(CloseTagger(ui))
            ' The linked fixture sits at (2,2,9) in the link, which is placed at (100,0,0).
            Assert.Equal(HostTags.Concat({"link:1201/10/Emergency: 102,1,9", "link:1201/10/Standard: 103,2,9"}).OrderBy(Function(s) s, StringComparer.Ordinal),
                         Tags(RunTagger(dir & "Tagging.rvt", ui)))
        End Using
    End Sub

    Private Shared Function DoorTagIds(f As Form) As String
        ' Reads the form's private MyDoc field by reflection to reach the document the tagger is
        ' editing.
        Dim doc As Document = CType(f.GetType().GetField("MyDoc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), Document)
        ' Comma-joined ids of all door tags in the document. Comparing two snapshots shows whether
        ' the door tags were kept or made again.
        Return String.Join(",", New FilteredElementCollector(doc).OfClass(GetType(IndependentTag)).Where(Function(t) t.Category.Name = "Door Tags").Select(Function(t) t.Id.IntegerValue))
    End Function

    <Fact>
    Public Sub AMultiCategoryTagTypeTagsElementsOfAnyCategory()
        Dim dir As String = Model()
        ' Appends a tag type row to the text model: id 53, a FamilySymbol in Multi-Category Tags
        ' named Multi, whose family is Multi-Category Tag.
        File.AppendAllText(dir & "Tagging.rvt", "53" & vbTab & "FamilySymbol" & vbTab & "Multi-Category Tags" & vbTab & "Multi" & vbTab & "-" & vbTab & "-" & vbTab & "-" & vbTab & "@family=Multi-Category Tag" & vbTab & "-" & vbLf)
        Using ui As New Ui()
            ui.Add(Apply(ui, Sub(f)
                                 ' With <None> the current settings drive the run. Picking the
                                 ' multi-category category lets one tag type tag both a door and a
                                 ' fixture of the default current selection.
                                 SelectPresets(f, "<None>")
                                 Ctl(Of ComboBox)(f, "ComboBoxCategory").SelectedItem = "Multi-Category Tags"
                             End Sub))
            ui.Add(Finish(ui))
            ui.Add(CloseTagger(ui))
            ' Only the part before the colon, id/view/type, is compared.
            Assert.Equal({"101/10/Multi", "201/10/Multi"}, Tags(RunTagger(dir & "Tagging.rvt", ui)).Select(Function(t) t.Split(":"c)(0)))
        End Using
    End Sub

    <Fact>
    Public Sub OnlyUntaggedSkipsTaggedElementsAndDeleteExistingReplacesTheirTags()
        Dim dir As String = Model()
        Dim ids As New List(Of String)
        Using ui As New Ui()
            ' First run: every element in view 10 gets its preset tags, as HostTags lists.
            ui.Add(Apply(ui, AddressOf AllInView))
            ui.Add(Finish(ui))
            ui.Add(Apply(ui, Sub(f)
                                 ' Snapshot of the door tag ids after the first run, taken before
                                 ' the second run changes anything.
                                 ids.Add(DoorTagIds(f))
                                 ' Second run, with the Doors preset only and only untagged
                                 ' elements. Nothing here changes the all-in-view scope set in the
                                 ' first run.
                                 Ctl(Of CheckBox)(f, "CheckBoxOnlyUntagged").Checked = True
                                 SelectPresets(f, "Doors")
                             End Sub))
            ' The door tags of the first run are in the view too, and a tag can't be tagged.
            ui.Add(ui.Press("Tag Creation Errors", "OK"))
            ui.Add(Finish(ui))
            ui.Add(Apply(ui, Sub(f)
                                 ' Snapshot after the second run. It equals the first, so skipping
                                 ' tagged doors made no new door tags.
                                 ids.Add(DoorTagIds(f))
                                 Ctl(Of CheckBox)(f, "CheckBoxOnlyUntagged").Checked = False
                                 ' Third run: existing tags are deleted before tagging, still with
                                 ' the Doors preset selected in the second run.
                                 Ctl(Of CheckBox)(f, "CheckBoxDeleteExistingTags").Checked = True
                             End Sub))
            ui.Add(ui.Press("Tag Creation Errors", "OK"))
            ui.Add(Finish(ui))
            ' Final snapshot, which must differ from the second because the door tags were deleted
            ' and made again with new ids.
            ui.Add(CloseTagger(ui, Sub(f) ids.Add(DoorTagIds(f))))
            ' Every element still has one tag of each kind: the reruns added none, but the one that
            ' deleted existing tags replaced the door tags.
            Assert.Equal(HostTags, Tags(RunTagger(dir & "Tagging.rvt", ui)))
        End Using
        Assert.Equal(ids(0), ids(1))
        Assert.NotEqual(ids(1), ids(2))
    End Sub

    <Theory>
    <InlineData(False, "")>
    <InlineData(True, "101|102")>
    Public Sub ConditionsOnTheCurrentSettingsCombineWithAndOrOr(useOr As Boolean, tagged As String)
        ' Both conditions test Mark, one against 101 and one against 102.
        Dim dir As String = Model()
        Using ui As New Ui()
            ui.Add(Apply(ui, Sub(f)
                                 SelectPresets(f, "<None>")
                                 Ctl(Of RadioButton)(f, "RadioButtonAllElements").Checked = True
                                 Ctl(Of RadioButton)(f, "RadioButtonAllInView").Checked = True
                                 Ctl(Of CheckBox)(f, "CheckBoxOnlyTagIf").Checked = True
                                 Ctl(Of TextBox)(f, "TextBoxParam1").Text = "Mark"
                                 Ctl(Of TextBox)(f, "TextBoxValueToCheck1").Text = "101"
                                 Ctl(Of TextBox)(f, "TextBoxParam2").Text = "Mark"
                                 Ctl(Of TextBox)(f, "TextBoxValueToCheck2").Text = "102"
                                 ' AND would need one element whose Mark is both 101 and 102, so
                                 ' nothing is tagged; OR tags doors 101 and 102 only.
                                 Ctl(Of RadioButton)(f, If(useOr, "RadioButtonOR", "RadioButtonAND")).Checked = True
                             End Sub))
            ui.Add(Finish(ui))
            ui.Add(CloseTagger(ui))
            ' Only the element id before the first slash of each tag is compared.
            Assert.Equal(tagged, String.Join("|", Tags(RunTagger(dir & "Tagging.rvt", ui)).Select(Function(t) t.Split("/"c)(0))))
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsTheRunAndKeepsTheTagsMadeSoFar()
        Dim dir As String = Model()
        Dim lines As New List(Of String)(File.ReadAllLines(dir & "Tagging.rvt"))
        ' Twenty more fixtures in view 10, along y 20 at x 0 to 19, so the run has enough elements
        ' for the cancel to land before it ends.
        For i As Integer = 0 To 19
            lines.Add((500 + i) & vbTab & "FamilyInstance" & vbTab & "Lighting Fixtures" & vbTab & "2x4 Troffer" & vbTab & "61" & vbTab & i & ",20,9" & vbTab & "10" & vbTab & "-" & vbTab & "-")
        Next
        File.WriteAllLines(dir & "Tagging.rvt", lines)
        Using ui As New Ui()
            ui.Add(ui.Press("Element Tagger", "", Sub(f)
                                                      AllInView(f)
                                                      ' Queued now, the Cancel click is handled at the run's first checkpoint.
                                                      f.BeginInvoke(New Action(AddressOf Ctl(Of Button)(f, "CancelButton").PerformClick))
                                                      Ctl(Of Button)(f, "ButtonApplyTags").PerformClick()
                                                  End Sub))
            ' The cancelled run reports User Cancelled and then still shows the result window that
            ' Finish closes.
            ui.Add(ui.Press("User Cancelled", "OK"))
            ui.Add(Finish(ui))
            ui.Add(CloseTagger(ui))
            Dim made As Integer = Tags(RunTagger(dir & "Tagging.rvt", ui)).Count
            ' Some tags exist, and far fewer than the twenty added fixtures alone would get, so
            ' the run stopped early and kept what it had made.
            Assert.InRange(made, 1, 8)
        End Using
    End Sub

    <Fact>
    Public Sub SavingToAPresetAsksBeforeOverwritingAndRewritesTheFile()
        Dim dir As String = Model()
        Using ui As New Ui()
            ' First save: the Y offset is set to 9 before pressing save, so the saved row must
            ' carry it.
            ui.Add(ui.Press("Element Tagger", "Save/Add Settings to a Preset", Sub(f) Ctl(Of TextBox)(f, "TextBoxOffsetY").Text = "9"))
            ui.Add(ui.Press("Set Preset and Tag Names", "OK", Sub(f)
                                                                  ' Naming the existing Doors preset is what triggers
                                                                  ' the overwrite prompt, which is answered Yes.
                                                                  Ctl(Of ComboBox)(f, "ComboBoxPreset").Text = "Doors"
                                                                  Ctl(Of TextBox)(f, "TextBoxTagDescription").Text = "Door above"
                                                              End Sub))
            ui.Add(ui.Press("Confirm Overwrite", "Yes"))
            ' The second save uses a new preset name, Extra, and no confirm step is queued, so an
            ' unexpected prompt would break the step sequence.
            ui.Add(ui.Press("Element Tagger", "Save/Add Settings to a Preset"))
            ui.Add(ui.Press("Set Preset and Tag Names", "OK", Sub(f)
                                                                  Ctl(Of ComboBox)(f, "ComboBoxPreset").Text = "Extra"
                                                                  Ctl(Of TextBox)(f, "TextBoxTagDescription").Text = "New row"
                                                              End Sub))
            ui.Add(CloseTagger(ui))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        Dim rows = File.ReadAllLines(dir & "Presets.txt").Select(Function(l) l.Split(vbTab(0))).ToList()
        ' Fields 1 and 2 are the preset name and the row description. The rewritten file lists the
        ' Lights rows first, then the overwritten Doors row, then the new Extra row.
        Assert.Equal({"Lights|Fixture", "Lights|Emergency", "Doors|Door above", "Extra|New row"}, rows.Select(Function(r) r(1) & "|" & r(2)))
        ' Field 14 of the Doors row holds the Y offset set before saving.
        Assert.Equal("9", rows(2)(14))
    End Sub

    <Fact>
    Public Sub RenameGivesThePresetRowsTheNewName()
        Dim dir As String = Model()
        Using ui As New Ui()
            ' Rename acts on the preset selected in the list.
            ui.Add(ui.Press("Element Tagger", "Rename", Sub(f) SelectPresets(f, "Doors")))
            ui.Add(ui.Press("Rename Preset", "OK", Sub(f) Ctl(Of ComboBox)(f, "NameComboBox").Text = "Entrances"))
            ui.Add(ui.Press("Finished Rename", "OK"))
            ui.Add(CloseTagger(ui))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        ' The description Door above comes from the copied preset file. Only the name changes, and
        ' the renamed row is written after the Lights rows.
        Assert.Equal({"Lights|Fixture", "Lights|Emergency", "Entrances|Door above"}, File.ReadAllLines(dir & "Presets.txt").Select(Function(l) l.Split(vbTab(0))(1) & "|" & l.Split(vbTab(0))(2)))
    End Sub

    <Fact>
    Public Sub DeletingAPresetOrCheckedRowsRewritesTheFile()
        Dim dir As String = Model()
        Using ui As New Ui()
            ' Unchecking Fixture leaves Emergency as the only checked row of Lights, so Delete
            ' From Preset removes only that row.
            ui.Add(ui.Press("Element Tagger", "Delete From Preset", Sub(f)
                                                                         SelectPresets(f, "Lights")
                                                                         Dim rows As CheckedListBox = Ctl(Of CheckedListBox)(f, "CheckedListBoxTags")
                                                                         rows.SetItemChecked(rows.Items.IndexOf("Fixture"), False)
                                                                     End Sub))
            ui.Add(ui.Press("Confirm Delete CHECKED Tags", "Yes"))
            ui.Add(ui.Press("Finished Delete", "OK"))
            ' Delete removes a whole preset, here Doors with its one row.
            ui.Add(ui.Press("Element Tagger", "Delete", Sub(f) SelectPresets(f, "Doors")))
            ui.Add(ui.Press("Confirm Delete", "Yes"))
            ui.Add(ui.Press("Finished Delete", "OK"))
            ui.Add(CloseTagger(ui))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        ' Only Lights|Fixture remains after both deletions.
        Assert.Equal({"Lights|Fixture"}, File.ReadAllLines(dir & "Presets.txt").Select(Function(l) l.Split(vbTab(0))(1) & "|" & l.Split(vbTab(0))(2)))
    End Sub

    <Fact>
    Public Sub WatchVideoOpensItsAddress()
        Dim dir As String = Model()
        ' Browser.Expect registers the address the command should open; LastOpened returns the one
        ' actually opened.
        Browser.Expect("https://videos.example/element-tagger")
        Using ui As New Ui()
            ui.Add(ui.Press("Element Tagger", "WATCH DEMO VIDEO"))
            ui.Add(CloseTagger(ui))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        Assert.Equal("https://videos.example/element-tagger", Browser.LastOpened())
    End Sub

    <Fact>
    Public Sub PassCheckComparesTextIgnoringCaseAndNumbersByValue()
        Dim dir As String = Model()
        Dim results As New List(Of Boolean)
        ' Each case is an operator, an element value and a value to check. Worked: equals trims
        ' and ignores case, so " Level 1 " matches "level 1". Is greater than compares 10 and 9 as
        ' numbers, which text order would rank the other way, while b and a, which are not
        ' numbers, still compare as text. An unknown operator passes.
        Dim cases(,) As String = {{"equals", " Level 1 ", "level 1"}, {"does not equal", "A", "a"}, {"contains", "Emergency", "GEN"},
            {"does not contain", "Emergency", "x"}, {"begins with", "EM1", "em"}, {"does not begin with", "EM1", "em"},
            {"ends with", "EM1", "M1"}, {"does not end with", "EM1", "1"}, {"is greater than", "10", "9"},
            {"is greater than", "b", "a"}, {"is greater than or equal to", "", "0"}, {"is less than", "9", "10"},
            {"is less than or equal to", "10", "9"}, {"anything else", "x", "X"}}
        Using ui As New Ui()
            ui.Add(CloseTagger(ui, Sub(f)
                                       For i As Integer = 0 To cases.GetUpperBound(0)
                                           ' PassCheck is private, so Invoke calls it by
                                           ' reflection on the open form.
                                           results.Add(CBool(Invoke(f, "PassCheck", cases(i, 0), cases(i, 1), cases(i, 2))))
                                       Next
                                   End Sub))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        ' Worked misses: A counts as equal to a, so does not equal fails. EM1 begins with em and
        ' ends with 1, so both negated checks fail. And 10 is not less than or equal to 9.
        Assert.Equal({True, False, True, True, True, False, True, False, True, True, True, True, False, True}, results)
    End Sub

    Private Shared Function Point(f As Form, elem As Integer, view As Integer, units As String, x As String, y As String, anchor As String,
                                  Optional scale As Boolean = False, Optional param As String = "", Optional operand As String = "Plus", Optional rel As Boolean = False,
                                  Optional limit As Boolean = False, Optional link As Transform = Nothing) As String
        ' Same reflection as DoorTagIds, to reach the tagger's document.
        Dim doc As Document = CType(f.GetType().GetField("MyDoc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), Document)
        ' The pair couples an element with a view; MyDocTransform carries the link placement and
        ' is left Nothing for host elements.
        Dim pair As New ElementTagger.ElementViewPair With {.Elem = doc.GetElement(New ElementId(elem)), .View = CType(doc.GetElement(New ElementId(view)), View), .MyDocTransform = link}
        ' Base scale 96 and X factor 2 are fixed, so each call varies only the units, offsets,
        ' anchor and the options passed.
        Dim tcp As New ElementTagger.TagCreationProperty With {.OffsetUnits = units, .OffsetX = x, .OffsetY = y, .OffsetFrom = anchor, .UseScaleFactor = scale,
            .BaseScaleFactor = "96", .OffsetXParameter = param, .OffsetXOperand = operand, .XFactor = "2", .RelativeToRotation = rel, .Rotation180DegreeLimit = limit}
        ' GetPointForTagInsertion is private and returns the insertion point as an XYZ.
        Dim p As XYZ = CType(Invoke(f, "GetPointForTagInsertion", pair, tcp), XYZ)
        ' Rounding to four places keeps floating-point noise from unit conversions out of the
        ' string comparison.
        Return Math.Round(p.X, 4) & "," & Math.Round(p.Y, 4) & "," & Math.Round(p.Z, 4)
    End Function

    <Fact>
    Public Sub TagPointsFollowUnitsScaleParametersAnchorsAndRotation()
        Dim dir As String = Model()
        ' Adds door 103 at (30,0,0) with hand and facing reversed, a half turn, and a box 3 ft
        ' wide around it.
        File.AppendAllText(dir & "Tagging.rvt", "103" & vbTab & "FamilyInstance" & vbTab & "Doors" & vbTab & "36"" x 84""" & vbTab & "60" & vbTab & "30,0,0" & vbTab & "10" & vbTab & "@hand=-1,0,0;@facing=0,-1,0;@bbox=28.5,-0.25,0,31.5,0.25,7" & vbTab & "-" & vbLf)
        ' A link turned a quarter about (100,0,0).
        Dim link As Transform = Transform.CreateRotationAtPoint(XYZ.BasisZ, Math.PI / 2, New XYZ(100, 0, 0))
        Dim points As New List(Of String)
        Using ui As New Ui()
            ui.Add(CloseTagger(ui, Sub(f)
                                       ' Worked: 201 at (5,5,9) plus 1 ft right and 2 ft up gives
                                       ' (6,7,9). The next call's 6 inches and -12 inches are 0.5
                                       ' ft and -1 ft, giving (5.5,4,9).
                                       points.Add(Point(f, 201, 10, "ft", "1", "2", "Family Insertion"))
                                       points.Add(Point(f, 201, 10, "inches", "6", "-12", "Family Insertion"))
                                       ' 304.8 mm, 0.3048 m and 30.48 cm are each 1 ft, so all
                                       ' three land at (6,5,9).
                                       points.Add(Point(f, 201, 10, "mm", "304.8", "0", "Family Insertion"))
                                       points.Add(Point(f, 201, 10, "m", "0.3048", "0", "Family Insertion"))
                                       points.Add(Point(f, 201, 10, "cm", "30.48", "0", "Family Insertion"))
                                       ' With scale on, 2 ft in view 11, which is drawn at half
                                       ' the base scale, becomes 1 ft, again (6,5,9).
                                       points.Add(Point(f, 201, 11, "ft", "2", "0", "Family Insertion", scale:=True))
                                       points.Add(Point(f, 201, 10, "ft", "1", "0", "Bounding Box: Bottom Left"))
                                       ' The parameter operand multiplies: 1 ft times Mark 101
                                       ' times X factor 2 is 202 ft, so x goes from 10 to 212.
                                       points.Add(Point(f, 101, 10, "ft", "1", "0", "Family Insertion", param:="Mark", operand:="Times"))
                                       ' Door 102 faces along Y, so 1 ft along its rotation moves
                                       ' y from 5 to 6 instead of moving x.
                                       points.Add(Point(f, 102, 10, "ft", "1", "0", "Family Insertion", rel:=True))
                                       points.Add(Point(f, 201, 10, "ft", "1", "0", "Bounding Box: Bottom Left", link:=link))
                                       points.Add(Point(f, 103, 10, "ft", "1", "0", "Family Insertion", rel:=True, limit:=True, link:=link))
                                   End Sub))
            RunTagger(dir & "Tagging.rvt", ui)
        End Using
        ' 201 stands at (5,5,9) with the box (4,3,9)-(6,7,9.5); level 2 is drawn at half the base
        ' scale; door 101 at (10,0,0) has Mark 101, so "Times" gives 1 * 101 * 2; door 102 at (20,5,0)
        ' faces along Y, so an offset relative to its rotation turns with it. In the turned link, 201
        ' stands at (95,-95,9) and its box corner (4,3,9) at (97,-96,9); door 103, at (100,-70,0) there,
        ' is turned past a quarter, so its tag is turned back to the same side about its box.
        Assert.Equal({"6,7,9", "5.5,4,9", "6,5,9", "6,5,9", "6,5,9", "6,5,9", "5,3,9", "212,0,0", "20,6,0", "98,-96,9", "101,-70,0"}, points)
    End Sub

    <Fact>
    Public Sub AShortPresetLineIsReportedAndSkipped()
        Dim dir As String = Model()
        Dim lines As New List(Of String)(File.ReadAllLines(dir & "Presets.txt"))
        ' A copy of the Doors row, cut to 29 fields and renamed Short, is appended as the file's
        ' fourth line.
        lines.Add(String.Join(vbTab, lines(0).Split(vbTab(0)).Take(29)).Replace("Doors", "Short"))
        File.WriteAllLines(dir & "Presets.txt", lines)
        Dim rows As String = ""
        Using ui As New Ui()
            ' The read error appears while the preset file loads, before the tagger form opens, so
            ' its step is queued first.
            ui.Add(ui.Press("Read Error", "OK"))
            ui.Add(CloseTagger(ui, Sub(f)
                                       SelectPresets(f, "Short")
                                       rows = String.Join("|", Ctl(Of CheckedListBox)(f, "CheckedListBoxTags").Items.Cast(Of String))
                                   End Sub))
            RunTagger(dir & "Tagging.rvt", ui)
            ' ui.Seen(0) holds the first message shown, which names the line counting from 1.
            Assert.Contains("Error reading line 4 of file", ui.Seen(0))
        End Using
        ' The short line was skipped, so no rows from it are listed under Short.
        Assert.Equal("<Current Selected Settings>", rows)
    End Sub

End Class
