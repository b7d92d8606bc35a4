' Runs the model export command on a host with text models, then checks the form, the written
' files and the settings file. RunExport hands the command to the host and then requires every
' queued Ui step to have been used, so each test lists its windows and message boxes in the order
' they appear: Press steps act on forms, and Answer steps act on message boxes. Files lists what
' an export wrote, and recent folders are read back from the settings file as ExportPathLastUsed
' keys.
Imports Autodesk.Revit.DB
Imports RevitHost

Public Class ExportTests

    ''' <summary>
    ''' The host model and its two links; most tests copy all three so that the links resolve.
    ''' </summary>
    Private Shared ReadOnly Models As String() = {"export/Host.rvt", "export/Arch.rvt", "export/Structure.rvt"}

    ''' <summary>Runs ModelExport as the bridge hands it on, on the host of the dir, while the ui steps answer.</summary>
    Private Shared Function RunExport(h As Host, ui As Ui) As Document
        Dim msg As String = "RFProjects"
        h.Run(Bin & "2019AddIns.dll", "Revit.GARRILOR.ModelExport", msg)
        ' A nonzero count means a window the test expected never opened.
        Assert.Equal(0, ui.Pending)
        Return h.UIApp.ActiveUIDocument.Document
    End Function

    Private Shared Function Items(f As Form, name As String) As String
        ' CheckedListBox is a ListBox, so both the link list and the view list go through the
        ' second branch.
        Dim c As Control = Ui.Find(Of Control)(f, name)
        Dim list As IEnumerable(Of Object) = If(TypeOf c Is ComboBox, CType(c, ComboBox).Items.Cast(Of Object), CType(c, ListBox).Items.Cast(Of Object))
        Return String.Join("|", list)
    End Function

    Private Shared Function Checked(f As Form, name As String) As String
        ' Only the checked entries, joined in list order.
        Return String.Join("|", Ui.Find(Of CheckedListBox)(f, name).CheckedItems.Cast(Of Object))
    End Function

    Private Shared Function Files(folder As String) As String
        ' Paths are made relative to the folder and sorted ordinally, so the joined string does
        ' not depend on the order in which the directory is enumerated.
        Return String.Join("|", Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Select(Function(p) p.Substring(folder.Length)).OrderBy(Function(p) p, StringComparer.Ordinal))
    End Function

    <Fact>
    Public Sub OpenListsTheRecentFoldersTheLoadedLinksAndThe3DViews()
        ' With no profile, the only recent folder is the Documents root.
        Dim dir As String = Fresh(Models)
        Profile(Nothing)
        Dim seen As New List(Of String)
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f)
                                                      seen.Add(Items(f, "SaveLocationComboBox") & " > " & Ui.Find(Of ComboBox)(f, "SaveLocationComboBox").Text)
                                                      ' All loaded links start checked.
                                                      seen.Add(Items(f, "LinksCheckedListBox") & " checked " & Checked(f, "LinksCheckedListBox"))
                                                      seen.Add(Items(f, "ViewNamesCheckedListBox"))
                                                      f.Close()
                                                  End Sub))
            RunExport(Open(dir & "export/Host.rvt"), ui)
        End Using
        Assert.Equal({Documents & "\ > " & Documents & "\", "Arch_Central.rvt|Structure.rvt checked Arch_Central.rvt|Structure.rvt", "{3D}|Coordination"}, seen)
        ' Opening the form alone records the default folder as the first recent folder.
        Assert.Equal("[ExportPathLastUsed1]=" & Documents & "\", File.ReadAllLines(Settings).Single())
    End Sub

    <Fact>
    Public Sub ExportWritesTheModelAndItsLinksAsRvtAndNwcAndTheModelRemembersTheFolder()
        Dim dir As String = Fresh(Models)
        Dim out As String = Fresh()
        Profile(Nothing)
        Dim h As Host = Open(dir & "export/Host.rvt")
        Using ui As New Ui()
            ' The ... button opens the folder dialog; choosing [CURRENT FOLDER] inside out picks
            ' out itself.
            ui.Add(ui.Press("RVT/NWC Export", "..."))
            ui.Add(ui.Press("Choose location to save all files.", "", Sub(f) FileDialogs.Choose(f, out & "[CURRENT FOLDER]")))
            ui.Add(ui.Press("RVT/NWC Export", "Export", Sub(f)
                                                            Ui.Find(Of CheckBox)(f, "ExportNWCCheckBox").Checked = True
                                                            ' Removing CAD links applies to the exported copy,
                                                            ' and the links subfolder puts the link files under
                                                            ' Linked Files.
                                                            Ui.Find(Of CheckBox)(f, "RemoveCADLinksCheckBox").Checked = True
                                                            Ui.Find(Of CheckBox)(f, "CreateLinksSubfolderCheckBox").Checked = True
                                                        End Sub))
            ui.Add(ui.Answer("Process Completed.", "OK"))
            ' After the completion message the form is shown again, and this step closes it.
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f) f.Close()))
            RunExport(h, ui)
        End Using
        ' Each of the three models is written as both RVT and NWC.
        Assert.Equal("Host.nwc|Host.rvt|Linked Files/Arch_Central.nwc|Linked Files/Arch_Central.rvt|Linked Files/Structure.nwc|Linked Files/Structure.rvt", Files(out))
        ' The copy of the model lost its CAD import; the model itself kept it.
        Assert.DoesNotContain("ImportInstance", File.ReadAllText(out & "Host.rvt"))
        Assert.Contains("ImportInstance", File.ReadAllText(dir & "export/Host.rvt"))
        ' The NWC header shows whole-model scope with shared coordinates.
        Assert.StartsWith("# NWC export of Host scope=Model coordinates=Shared", File.ReadAllText(out & "Host.nwc"))
        Assert.Contains("Basic Wall", File.ReadAllText(out & "Host.nwc"))
        Assert.Contains("Exterior Wall", File.ReadAllText(out & "Linked Files/Arch_Central.nwc"))
        ' The detached copy of the workshared link became a central model of its own.
        Assert.Contains("@central=" & out & "Linked Files/Arch_Central.rvt", File.ReadAllText(out & "Linked Files/Arch_Central.rvt"))

        ' Back in the model, the form offers the folder it was exported to.
        h.Open(dir & "export/Host.rvt")
        ' Second run on the reopened model: the folder it was exported to leads the recent list.
        Dim shown As String = ""
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f)
                                                      shown = Items(f, "SaveLocationComboBox") & " > " & Ui.Find(Of ComboBox)(f, "SaveLocationComboBox").Text
                                                      f.Close()
                                                  End Sub))
            RunExport(h, ui)
        End Using
        ' out ends in a slash, which is trimmed and replaced by a backslash, and it comes before
        ' the Documents root.
        Assert.Equal(out.TrimEnd("/"c) & "\|" & Documents & "\ > " & out.TrimEnd("/"c) & "\", shown)
    End Sub

    <Fact>
    Public Sub PerViewNwcFilesAreNamedAfterTheModelAndViewAndMissingViewsAreReported()
        Dim dir As String = Fresh(Models)
        Dim out As String = Fresh()
        Profile(Nothing)
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "Export", Sub(f)
                                                            Ui.Find(Of ComboBox)(f, "SaveLocationComboBox").Text = out
                                                            ' NWC only, one file per checked view, with both
                                                            ' views of the host checked.
                                                            Ui.Find(Of CheckBox)(f, "ExportRVTCheckBox").Checked = False
                                                            Ui.Find(Of CheckBox)(f, "ExportNWCCheckBox").Checked = True
                                                            Ui.Find(Of RadioButton)(f, "SelectedViewsRadioButton").Checked = True
                                                            Ui.Find(Of Button)(f, "ButtonViewCheckAll").PerformClick()
                                                        End Sub))
            ' The completion message carries warnings, because each link lacks one of the two
            ' views.
            ui.Add(ui.Answer("Process Completed with Warnings", "OK"))
            ' The timer that presses buttons of pop-up dialogs finds none here, and carries on.
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f)
                                                      ' timer1_Tick is called directly by reflection with
                                                      ' no dialog open; the step passes as long as it
                                                      ' returns.
                                                      Invoke(f, "timer1_Tick", Nothing, EventArgs.Empty)
                                                      f.Close()
                                                  End Sub))
            Dim h As Host = Open(dir & "export/Host.rvt")
            Dim model As Document = h.UIApp.ActiveUIDocument.Document
            RunExport(h, ui)
            ' Seen(1) is the warnings text, which names each missing view and its link.
            Assert.Contains("View: Coordination not found in model: Structure.rvt", ui.Seen(1))
            Assert.Contains("View: {3D} not found in model: Arch_Central.rvt", ui.Seen(1))
            ' The model itself was exported without a copy, and stays open beside the link copies.
            Assert.Contains(model, h.UIApp.Application.Documents.Cast(Of Document))
        End Using
        ' Per-view files are named model-view.nwc. The link copies are still written as .rvt files
        ' although RVT export is off, and the host gets no .rvt.
        Assert.Equal("Arch_Central-Coordination.nwc|Arch_Central.rvt|Host-Coordination.nwc|Host-{3D}.nwc|Structure-{3D}.nwc|Structure.rvt", Files(out))
        Assert.Contains("scope=View view=12", File.ReadAllText(out & "Host-Coordination.nwc"))
        Assert.DoesNotContain("0,10,0/10,10,0", File.ReadAllText(out & "Host-Coordination.nwc"))
    End Sub

    <Fact>
    Public Sub LinksWhoseCentralsShareANameAreToldApartAndExportedToTheirOwnFolders()
        ' Two links both named Site.rvt, from folders a and b.
        Dim dir As String = Fresh("export/Campus.rvt", "export/a/Site.rvt", "export/b/Site.rvt")
        Dim out As String = Fresh()
        Profile(Nothing)
        Dim names As String = ""
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "Export", Sub(f)
                                                            ' The list tells the two links apart by adding each
                                                            ' link's GUID to its name.
                                                            names = Items(f, "LinksCheckedListBox")
                                                            Ui.Find(Of ComboBox)(f, "SaveLocationComboBox").Text = out
                                                            ' The host is left out, so only the two links are
                                                            ' written.
                                                            Ui.Find(Of CheckBox)(f, "CurrentModelCheckBox").Checked = False
                                                        End Sub))
            ui.Add(ui.Answer("Process Completed.", "OK"))
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f) f.Close()))
            RunExport(Open(dir & "export/Campus.rvt"), ui)
        End Using
        Assert.Equal("Site.rvt_11111111-2222-3333-4444-aaaaaaaaaaaa|Site.rvt_11111111-2222-3333-4444-bbbbbbbbbbbb", names)
        ' Each link gets its own Link_ folder, named from the last group of its GUID.
        Assert.Equal("Link_aaaaaaaaaaaa/Site.rvt|Link_bbbbbbbbbbbb/Site.rvt", Files(out))
        Assert.Contains("North Lot", File.ReadAllText(out & "Link_aaaaaaaaaaaa/Site.rvt"))
    End Sub

    <Fact>
    Public Sub RemovingCadLinksFromAnNwcOnlyExportWorksOnACopyAndLeavesTheModelAlone()
        Dim dir As String = Fresh(Models)
        Dim out As String = Fresh()
        Profile(Nothing)
        Dim h As Host = Open(dir & "export/Host.rvt")
        Dim model As Document = h.UIApp.ActiveUIDocument.Document
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "Export", Sub(f)
                                                            Ui.Find(Of ComboBox)(f, "SaveLocationComboBox").Text = out
                                                            Ui.Find(Of CheckBox)(f, "ExportRVTCheckBox").Checked = False
                                                            Ui.Find(Of CheckBox)(f, "ExportNWCCheckBox").Checked = True
                                                            Ui.Find(Of CheckBox)(f, "RemoveCADLinksCheckBox").Checked = True
                                                            ' Check none unchecks every link, so only the host
                                                            ' is exported.
                                                            Ui.Find(Of Button)(f, "ButtonCheckNone").PerformClick()
                                                        End Sub))
            ui.Add(ui.Answer("Process Completed.", "OK"))
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f) f.Close()))
            RunExport(h, ui)
        End Using
        ' The NWC was made from a copy without the CAD import, while the open model keeps its
        ' ImportInstance.
        Assert.DoesNotContain("ImportInstance", File.ReadAllText(out & "Host.nwc"))
        Assert.NotEmpty(New FilteredElementCollector(model).OfClass(GetType(ImportInstance)).ToElements())
    End Sub

    <Fact>
    Public Sub AnExportThatFailsStillStopsAnsweringRevitsDialogs()
        Dim dir As String = Fresh(Models)
        Profile(Nothing)
        Dim h As Host = Open(dir & "export/Host.rvt")
        Using ui As New Ui()
            ' The model's own folder: copying the model onto itself fails.
            ui.Add(ui.Press("RVT/NWC Export", "Export", Sub(f) Ui.Find(Of ComboBox)(f, "SaveLocationComboBox").Text = dir & "export/"))
            ' The copy fails, and the command reports Error saving.
            ui.Add(ui.Answer("Error saving.", "OK"))
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f) f.Close()))
            RunExport(h, ui)
            ' A model whose links are missing: Revit's dialog is shown, not answered by the export.
            ui.Add(ui.Answer("Revit could not find or read 2 references", "OK"))
            ' Fresh copies only the host, so its two links are missing. The missing-references
            ' dialog must reach the queued Answer step, which the Pending check proves.
            h.Open(Fresh("export/Host.rvt") & "export/Host.rvt")
            Assert.Equal(0, ui.Pending)
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsTheExportAtItsNextCheckpoint()
        Dim dir As String = Fresh(Models)
        Dim out As String = Fresh()
        Profile(Nothing)
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f)
                                                      Ui.Find(Of ComboBox)(f, "SaveLocationComboBox").Text = out
                                                      ' Queued now, the Cancel click is handled at the export's first checkpoint.
                                                      f.BeginInvoke(New Action(AddressOf Ui.Find(Of Button)(f, "CancelButton").PerformClick))
                                                      Ui.Find(Of Button)(f, "ExportButton").PerformClick()
                                                  End Sub))
            ui.Add(ui.Answer("User Cancelled.", "OK"))
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f) f.Close()))
            RunExport(Open(dir & "export/Host.rvt"), ui)
        End Using
        ' Only the host's .rvt was written before the cancel checkpoint stopped the export.
        Assert.Equal("Host.rvt", Files(out))
    End Sub

    <Fact>
    Public Sub PickingTheOtherRecentFolderMakesItTheNewest()
        Dim dir As String = Fresh(Models)
        Profile(Nothing)
        Directory.CreateDirectory(Documents & "/RFTools Files")
        ' Settings are written before the run, giving two recent folders, first and second.
        File.WriteAllLines(Settings, {"[ExportPathLastUsed1]=/first\", "[ExportPathLastUsed2]=/second\"})
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f)
                                                      ' Index 1 picks the second folder, which the export
                                                      ' moves to the top of the recent list.
                                                      Ui.Find(Of ComboBox)(f, "SaveLocationComboBox").SelectedIndex = 1
                                                      f.Close()
                                                  End Sub))
            RunExport(Open(dir & "export/Host.rvt"), ui)
        End Using
        ' After the run, second is stored as ExportPathLastUsed1.
        Assert.Equal({"[ExportPathLastUsed1]=/second\", "[ExportPathLastUsed2]=/first\"}, File.ReadAllLines(Settings))
    End Sub

    <Fact>
    Public Sub CheckAllNoneAndTheNwcOptionsFollowTheirBoxes()
        Dim dir As String = Fresh(Models)
        Profile(Nothing)
        Dim seen As New List(Of String)
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f)
                                                      Ui.Find(Of CheckBox)(f, "ExportNWCCheckBox").Checked = True
                                                      Ui.Find(Of RadioButton)(f, "SelectedViewsRadioButton").Checked = True
                                                      Ui.Find(Of CheckBox)(f, "CreateLinksSubfolderCheckBox").Checked = True
                                                      ' With NWC on, selected views chosen and the
                                                      ' subfolder box checked, the scope, coordinates,
                                                      ' view list and subfolder name are all enabled.
                                                      seen.Add(Ui.Find(Of GroupBox)(f, "ScopeGroupBox").Enabled & " " & Ui.Find(Of RadioButton)(f, "RadioButtonInternalCoordinates").Enabled & " " &
                                                               Ui.Find(Of CheckedListBox)(f, "ViewNamesCheckedListBox").Enabled & " " & Ui.Find(Of TextBox)(f, "LinkSubfolderTextBox").Enabled)
                                                      ' Check none clears the links, and view check all
                                                      ' checks both views.
                                                      Ui.Find(Of Button)(f, "ButtonCheckNone").PerformClick()
                                                      Ui.Find(Of Button)(f, "ButtonViewCheckAll").PerformClick()
                                                      seen.Add(Checked(f, "LinksCheckedListBox") & "/" & Checked(f, "ViewNamesCheckedListBox"))
                                                      ' The reverse pair swaps them: all links checked, no
                                                      ' views.
                                                      Ui.Find(Of Button)(f, "ButtonCheckAll").PerformClick()
                                                      Ui.Find(Of Button)(f, "ButtonViewCheckNone").PerformClick()
                                                      seen.Add(Checked(f, "LinksCheckedListBox") & "/" & Checked(f, "ViewNamesCheckedListBox"))
                                                      ' Turning NWC off disables the scope group.
                                                      Ui.Find(Of CheckBox)(f, "ExportNWCCheckBox").Checked = False
                                                      seen.Add(Ui.Find(Of GroupBox)(f, "ScopeGroupBox").Enabled.ToString)
                                                      f.Close()
                                                  End Sub))
            RunExport(Open(dir & "export/Host.rvt"), ui)
        End Using
        Assert.Equal({"True True True True", "/{3D}|Coordination", "Arch_Central.rvt|Structure.rvt/", "False"}, seen)
    End Sub

    <Fact>
    Public Sub TheNwcUtilityLinkOpensItsAddress()
        Dim dir As String = Fresh(Models)
        Browser.Expect("https://www.autodesk.com/products/navisworks/3d-viewers")
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f)
                                                      Dim link As LinkLabel = Ui.Find(Of LinkLabel)(f, "LinkLabelGetNWC")
                                                      ' OnLinkClicked is protected, so it is invoked by
                                                      ' reflection with the label's first link to raise
                                                      ' the click.
                                                      link.GetType().GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(link, {New LinkLabelLinkClickedEventArgs(link.Links(0))})
                                                      f.Close()
                                                  End Sub))
            RunExport(Open(dir & "export/Host.rvt"), ui)
        End Using
        Assert.Equal("https://www.autodesk.com/products/navisworks/3d-viewers", Browser.LastOpened())
    End Sub

    <Fact>
    Public Sub AFolderStoredUnderTheUserProfileIsOfferedExpandedWithItsBackslash()
        Dim dir As String = Fresh(Models)
        Profile(Nothing)
        ' Appends a project information row that stores LastExportPath with %UserProfile%.
        File.AppendAllText(dir & "export/Host.rvt", "60" & vbTab & "ProjectInfo" & vbTab & "Project Information" & vbTab & "-" & vbTab & "-" & vbTab & "-" & vbTab & "-" & vbTab &
                           "@es:DF008ACB-DA99-41DC-9415-E53F280AA1FD:LastExportPath=%UserProfile%\Exports" & vbTab & "-" & vbLf)
        Dim shown As String = ""
        Using ui As New Ui()
            ui.Add(ui.Press("RVT/NWC Export", "", Sub(f)
                                                      shown = Ui.Find(Of ComboBox)(f, "SaveLocationComboBox").Text
                                                      f.Close()
                                                  End Sub))
            RunExport(Open(dir & "export/Host.rvt"), ui)
        End Using
        ' The stored path is expanded against the user profile folder and given a trailing
        ' backslash.
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\Exports\", shown)
    End Sub

End Class
