' Runs Bridge commands against a fresh copy of a model, with each window answered in turn by a
' script queued on Ui, and checks both what the user saw and what reached disk. The licence tests
' expect the License Information window to be the only one seen, and nothing that the later tools
' would write. The toolbar tests drive ConfigureToolbarForm through its named controls. They then
' read RFSettings.ini back with the ribbon's own reader. Parallel runs are turned off because the
' tests share the Documents folder and its settings file.
Imports Autodesk.Revit.UI

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class BridgeTests

    <Fact>
    Public Sub LicenceStopsTheCommandBeforeTheAddIns()
        Dim dir As String = Fresh("Tower.rvt")
        Profile(Nothing)
        Using ui As New Ui()
            ' The scripted answer presses Close on the licence window; Seen records the text of
            ' every window that opened.
            ui.Add(ui.Press("License Information", "Close"))
            Dim msg As String = ""
            Dim result As Result = Open(dir & "Tower.rvt").Run(Bin & "2019Bridge.dll", "Revit.GARRILOR.UpdateElementTag", msg)
            Assert.Equal(Result.Succeeded, result)
            ' Single fails if any other window opened, so the Element Tagger form must never have
            ' appeared.
            Assert.Contains("License status: Not licensed", ui.Seen.Single())
        End Using
        ' The Element Tagger of 2019AddIns.dll would have stored its preset file in RFSettings.ini.
        Assert.False(File.Exists(Settings))
    End Sub

    <Fact>
    Public Sub LicensingShowsTheLicenceInformation()
        Using ui As New Ui()
            ui.Add(ui.Press("License Information", "Close"))
            Dim msg As String = ""
            Assert.Equal(Result.Succeeded, Open(Fresh("Tower.rvt") & "Tower.rvt").Run(Bin & "2019Bridge.dll", "Revit.GARRILOR.UpdateLicenseInfo", msg))
            ' With status 3, LicenseInfoForm writes "Not licensed"; Seen joins the title, the
            ' labels and the button with line feeds.
            Assert.Equal("License Information" & vbLf & "ZenvaRex Tools for Revit 2019" & vbLf & "License status: Not licensed" & vbLf & "Close", ui.Seen.Single())
        End Using
    End Sub

    <Fact>
    Public Sub ProjectFolderStopsAtTheLicence()
        Dim dir As String = Fresh("Tower.rvt")
        Using ui As New Ui()
            ui.Add(ui.Press("License Information", "Close"))
            Dim msg As String = ""
            Assert.Equal(Result.Succeeded, Open(dir & "Tower.rvt").Run(Bin & "2019Bridge.dll", "Revit.GARRILOR.UpdateOpenProjectFolder", msg))
            ' A count of 1 means the licence window was the only one shown.
            Assert.Equal(1, ui.Seen.Count)
        End Using
        ' Open Project Folder would have stored the folder in the model.
        Assert.DoesNotContain("@es:", File.ReadAllText(dir & "Tower.rvt"))
    End Sub

    Private Shared Function ToolBoxes(f As Form) As Dictionary(Of String, Boolean)
        ' Boxes are keyed by their ShowButton_ names, the same keys the form writes to the ini.
        Return Ui.Find(Of FlowLayoutPanel)(f, "ToolsPanel").Controls.Cast(Of CheckBox).ToDictionary(Function(b) b.Name, Function(b) b.Checked)
    End Function

    <Fact>
    Public Sub CustomizeToolbarWritesTheNameAndToolsTheRibbonReads()
        ' With no ini, the form shows its defaults: the name "RF Tools", and every box checked,
        ' since "" is not "false".
        If Directory.Exists(Documents & "/RFTools Files") Then Directory.Delete(Documents & "/RFTools Files", True)
        Dim shown As New List(Of String)
        Using ui As New Ui()
            ' The callback records the form as loaded, then renames the toolbar and clears two
            ' boxes before OK is pressed.
            ui.Add(ui.Press("Customize Toolbar", "OK", Sub(f)
                                                           shown.Add(Ui.Find(Of TextBox)(f, "ToolbarNameTextBox").Text)
                                                           shown.Add(ToolBoxes(f).Count & " " & ToolBoxes(f).Values.All(Function(v) v))
                                                           Ui.Find(Of TextBox)(f, "ToolbarNameTextBox").Text = "Office Tools"
                                                           Ui.Find(Of CheckBox)(f, "ShowButton_ElementTag").Checked = False
                                                           Ui.Find(Of CheckBox)(f, "ShowButton_Licensing").Checked = False
                                                       End Sub))
            ui.Add(ui.Answer("next time Revit starts", "OK"))
            Dim msg As String = ""
            Open(Fresh("Tower.rvt") & "Tower.rvt").Run(Bin & "2019Bridge.dll", "Revit.GARRILOR.ConfigureToolbar", msg)
            ' Seen(1) is the second window, the confirmation that OK shows after writing.
            Assert.Contains("next time Revit starts", ui.Seen(1))
        End Using
        ' ToolKeys has 18 rows, so the form holds 18 boxes.
        Assert.Equal({"RF Tools", "18 True"}, shown)
        Dim ini As String = Documents & "\RFTools Files\RFSettings.ini"
        Assert.Equal("Office Tools", Revit.GARRILOR.GARRILORRibbon.ReadValueFromIni("ToolBarName", ini))
        ' CStr of a Boolean gives "False" or "True" with a capital first letter.
        Assert.Equal("False", Revit.GARRILOR.GARRILORRibbon.ReadValueFromIni("ShowButton_ElementTag", ini))
        Assert.Equal("False", Revit.GARRILOR.GARRILORRibbon.ReadValueFromIni("ShowButton_Licensing", ini))
        ' OK writes every box, so unchanged ones such as DraftXL get a line too.
        Assert.Equal("True", Revit.GARRILOR.GARRILORRibbon.ReadValueFromIni("ShowButton_DraftXL", ini))
    End Sub

    <Fact>
    Public Sub CustomizeToolbarShowsTheSettingsOfTheIniAndCancelWritesNothing()
        Directory.CreateDirectory(Documents & "/RFTools Files")
        Dim ini As String = Documents & "/RFTools Files/RFSettings.ini"
        ' The lowercase "false" still clears the box, because the form lowercases the value before
        ' comparing.
        File.WriteAllLines(ini, {"[ToolBarName]=Ours", "[ShowButton_DraftXL]=false"})
        Dim boxes As Dictionary(Of String, Boolean) = Nothing
        Dim name As String = ""
        Using ui As New Ui()
            ui.Add(ui.Press("Customize Toolbar", "Cancel", Sub(f)
                                                               name = Ui.Find(Of TextBox)(f, "ToolbarNameTextBox").Text
                                                               boxes = ToolBoxes(f)
                                                               ' This change is made before Cancel, so it must not
                                                               ' reach the file.
                                                               Ui.Find(Of CheckBox)(f, "ShowButton_FreeMove").Checked = False
                                                           End Sub))
            Dim msg As String = ""
            Open(Fresh("Tower.rvt") & "Tower.rvt").Run(Bin & "2019Bridge.dll", "Revit.GARRILOR.ConfigureToolbar", msg)
        End Using
        Assert.Equal("Ours", name)
        Assert.False(boxes("ShowButton_DraftXL"))
        ' 18 tools less DraftXL leaves 17 checked.
        Assert.Equal(17, boxes.Values.Where(Function(v) v).Count())
        ' Cancel writes nothing, so the file keeps exactly its two original lines.
        Assert.Equal({"[ToolBarName]=Ours", "[ShowButton_DraftXL]=false"}, File.ReadAllLines(ini))
    End Sub

End Class
