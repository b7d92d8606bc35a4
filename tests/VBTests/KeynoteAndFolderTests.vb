' Checks the add-in's keynote, folder, parameter and ini routines. Most tests run a command
' through RunHost on a Fresh copy of a model and match the printed output and the files it leaves.
' Others Open the model in process and call GeneralTools directly. FileRoutines is reached only by
' reflection.
Imports Autodesk.Revit.DB
Imports Revit.GARRILOR

Public Class KeynoteAndFolderTests

    ''' <summary>
    ''' Fresh returns folders ending in a slash, so plain concatenation puts the keynote file inside
    ''' the model's folder.
    ''' </summary>
    Private Shared Function Keynotes(dir As String) As String
        Return dir & "Revit_Keynotes_Tower.txt"
    End Function

    <Fact>
    Public Sub EditKeynotesCreatesTheKeynoteFileSetsLastUsedAndStartsKeynoteManager()
        Dim dir As String = Fresh("Tower.rvt")
        Dim output As String = RunHost("--model", dir & "Tower.rvt", "--assembly", Bin & "2019AddIns.dll", "--command", "Revit.GARRILOR.EditKeynotes")
        Dim keynoteFile As String = dir & "\Revit_Keynotes_Tower.txt"
        Assert.Contains("Command Revit.GARRILOR.EditKeynotes: Succeeded", output)
        ' The command prints the folder without its trailing slash and then a backslash, followed
        ' by the keynote text it starts with, so the expected path is built the same way.
        Assert.Contains("Keynote Manager: " & dir.TrimEnd("/"c) & "\Revit_Keynotes_Tower.txt" & vbLf & "  Division 01 | General Requirements", output)
        ' The keynote file is read as UTF-16, and its first entry must be a code and a description
        ' separated by a tab.
        Assert.StartsWith("Division 01" & vbTab, File.ReadAllText(Keynotes(dir), Text.Encoding.Unicode))
        Dim ini As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "/Keynote Manager/Keynote Manager.ini"
        Assert.Equal("LastUsed=" & dir.TrimEnd("/"c) & "\Revit_Keynotes_Tower.txt", File.ReadAllLines(ini).First())
    End Sub

    <Fact>
    Public Sub RefreshKeynoteDbPostsItsCommandWritesKeynotePathAndStartsTheUpdater()
        Dim dir As String = Fresh("Tower.rvt")
        Dim output As String = RunHost("--model", dir & "Tower.rvt", "--assembly", Bin & "2019AddIns.dll", "--command", "Revit.GARRILOR.RefreshKeynoteDB")
        Assert.Contains("Posted command: 3450", output)
        Assert.Contains("Command Revit.GARRILOR.RefreshKeynoteDB: Succeeded", output)
        ' Single fails unless the file holds exactly one line; the C:/ path resolves against the
        ' working folder that Run makes current.
        Assert.Equal(dir.TrimEnd("/"c) & "\Revit_Keynotes_Tower.txt", File.ReadAllLines("C:/Revit/Common/KeynotePath.ini").Single())
        Assert.Contains("UpdateKeynoteDB: loaded 9 keynotes from " & dir.TrimEnd("/"c) & "\Revit_Keynotes_Tower.txt", output)
    End Sub

    <Fact>
    Public Sub OpenProjectFolderOpensTheModelsFolderAndStoresItThenOpensTheStoredOne()
        Dim dir As String = Fresh("Tower.rvt")
        ' The second run relies on the folder this run stores in the model.
        Dim output As String = RunHost("--model", dir & "Tower.rvt", "--assembly", Bin & "2019AddIns.dll", "--command", "Revit.GARRILOR.OpenProjectFolder", "--save")
        Assert.Contains("Explorer: " & dir.TrimEnd("/"c) & "\" & vbLf & "  Tower.rvt", output)
        ' The folder is now stored in the model; moved elsewhere, the model still opens it.
        Dim other As String = Fresh()
        File.Move(dir & "Tower.rvt", other & "Tower.rvt")
        output = RunHost("--model", other & "Tower.rvt", "--assembly", Bin & "2019AddIns.dll", "--command", "Revit.GARRILOR.OpenProjectFolder")
        ' The expected folder is the old one, not other, and nothing is matched after the line
        ' break because that folder is now empty.
        Assert.Contains("Explorer: " & dir.TrimEnd("/"c) & "\" & vbLf, output)
    End Sub

    <Fact>
    Public Sub CallOutsideDllShowsItsMessage()
        Using ui As New Ui()
            ' One step answers the single expected box by pressing OK; any further window is
            ' logged as Unexpected in Seen and makes Single fail.
            ui.Add(ui.Press("2019AddIns", "OK"))
            Dim caller As New CallOutsideDLL()
            caller.DoSomething()
            Assert.Contains("doing something here55", ui.Seen.Single())
        End Using
    End Sub

    <Fact>
    Public Sub TheSharedFolderIsTheStoredOneWithUserProfileElseTheCentralModelsFolder()
        Dim dir As String = Fresh("Tower.rvt")
        Dim lines As List(Of String) = File.ReadAllLines(dir & "Tower.rvt").ToList()
        ' Marks the copy as workshared with a central model in a central subfolder, so the lookup
        ' has a central folder to fall back on.
        lines(0) = lines(0).Replace("@activeview=10", "@activeview=10;@workshared=true;@central=" & dir & "central/Tower.rvt")
        File.WriteAllLines(dir & "Tower.rvt", lines)
        Dim doc As Document = Open(dir & "Tower.rvt").UIApp.ActiveUIDocument.Document
        Dim tools As New GeneralTools
        Assert.Equal(dir & "central\", tools.GetOrSetCentralSharedFilesFolderPath(doc))
        ' Adds a project-information row that carries RFSharedFilesPath; that stored value then
        ' takes precedence over the central folder.
        lines.Add("1" & vbTab & "ProjectInfo" & vbTab & "Project Information" & vbTab & "-" & vbTab & "-" & vbTab & "-" & vbTab & "-" & vbTab &
                  "@es:DF0080CB-DA99-40DC-9415-E53F280AA1FD:RFSharedFilesPath=%UserProfile%\Shared" & vbTab & "-")
        File.WriteAllLines(dir & "Stored.rvt", lines)
        doc = Open(dir & "Stored.rvt").UIApp.ActiveUIDocument.Document
        ' %UserProfile% is expanded and a trailing backslash is added.
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\Shared\", tools.GetOrSetCentralSharedFilesFolderPath(doc))
    End Sub

    <Fact>
    Public Sub ParameterValuesComeFromTheInstanceThenTheTypeThenAProperty()
        Dim dir As String = Fresh("Tagging.rvt", "Structure.rvt")
        ' Project units become millimetres and the door gains a Width of 3, a length held in feet.
        File.WriteAllText(dir & "Tagging.rvt", File.ReadAllText(dir & "Tagging.rvt").Replace("@units=ft", "@units=mm").Replace("Mark=101", "Mark=101;Width:length=3"))
        Dim doc As Document = Open(dir & "Tagging.rvt").UIApp.ActiveUIDocument.Document
        Dim door As Element = doc.GetElement(New ElementId(101))
        Dim tools As New GeneralTools
        ' Mark is found on the instance, Type Mark on its type and Name as a property, while a
        ' name found nowhere yields Nothing.
        Assert.Equal("101", tools.GetParameterOrPropertyValue(door, "Mark", doc, "Either", doc))
        Assert.Equal("D1", tools.GetParameterOrPropertyValue(door, "Type Mark", doc, "Either", doc))
        Assert.Equal("36"" x 84""", tools.GetParameterOrPropertyValue(door, "Name", doc, "Either", doc))
        Assert.Null(tools.GetParameterOrPropertyValue(door, "Fire Rating", doc, "Either", doc))
        ' A length shows in the project's units (mm here), and converts back to feet.
        Assert.Equal("914.4", tools.GetParameterOrPropertyValue(door, "Width", doc, "Either", doc))
        ' 3 ft times 304.8 mm per foot gives 914.4, and converting that text back yields 3.
        Assert.Equal("3", tools.ConvertProjectUnitsToFeet("914.4", doc))
    End Sub

    <Fact>
    Public Sub IniValuesAreReadWrittenAndReplacedByKey()
        ' GetMethod without binding flags finds only public members, and Invoke with Nothing calls
        ' them as shared ones.
        Dim routines As Type = GetType(GeneralTools).Assembly.GetType("Revit.GARRILOR.FileRoutines")
        Dim Read = Function(key As String, path As String) CStr(routines.GetMethod("ReadValueFromIni").Invoke(Nothing, {key, path}))
        Dim Write = Sub(path As String, key As String, value As String) routines.GetMethod("WriteorCreateValueAndIni").Invoke(Nothing, {path, key, value})
        Dim ini As String = Fresh() & "Settings.ini"
        Assert.Equal("", Read("A", ini))
        Write(ini, "A", "1")
        Write(ini, "B", "x=y")
        ' Rewriting A replaces its line in place, and a value that itself holds = is kept whole.
        Write(ini, "A", "2")
        Assert.Equal({"[A]=2", "[B]=x=y"}, File.ReadAllLines(ini))
        Assert.Equal(&HFF, File.ReadAllBytes(ini)(0))
        Assert.Equal("x=y", Read("B", ini))
        Assert.Equal("", Read("C", ini))
        ' This run only makes RunHost prepare the working folder, and the configured network path
        ' points into that folder.
        RunHost("--model", Fresh("Tower.rvt") & "Tower.rvt")
        Assert.Equal(Environment.CurrentDirectory & "/network/", CStr(routines.GetMethod("GetValueFromIni").Invoke(Nothing, {"CommonAddinsNetworkPath"})))
    End Sub

End Class
