Imports Autodesk.Revit.DB
Imports RevitHost

''' <summary>
''' Opens the Element Tagger as the bridge hands it on (command ElementTag, message "RFProjects") on
''' a copy of the tagging model, and reads back the tags it made.
''' </summary>
Public Module Tagger

    Public ReadOnly Property Settings As String
        Get
            Return Documents & "/RFTools Files/RFSettings.ini"
        End Get
    End Property

    ''' <summary>A fresh profile whose RFSettings.ini names the given preset file (none: no ini).</summary>
    Public Sub Profile(ByVal presetFile As String, Optional ByVal previousFile As String = "")
        If Directory.Exists(Documents & "/RFTools Files") Then Directory.Delete(Documents & "/RFTools Files", True)
        If presetFile Is Nothing Then Exit Sub
        Directory.CreateDirectory(Documents & "/RFTools Files")
        Dim lines As New List(Of String) From {"[ElementTaggerTemplatePath]=" & presetFile}
        If previousFile <> "" Then lines.Add("[ElementTaggerTemplatePreviousPath]=" & previousFile)
        File.WriteAllLines(Settings, lines)
    End Sub

    ''' <summary>Runs the tagger on the model while the ui steps answer its windows; the model's document.</summary>
    Public Function RunTagger(ByVal model As String, ByVal ui As Ui) As Document
        Dim h As Host = Open(model)
        Dim msg As String = "RFProjects"
        h.Run(Bin & "2019AddIns.dll", "Revit.GARRILOR.ElementTag", msg)
        Assert.Equal(0, ui.Pending)
        Return h.UIApp.ActiveUIDocument.Document
    End Function

    ''' <summary>Each tag as "element/view/type: x,y,z", sorted; linked elements as "link:element".</summary>
    Public Function Tags(ByVal doc As Document) As List(Of String)
        Dim all As New List(Of String)
        For Each t As IndependentTag In New FilteredElementCollector(doc).OfClass(GetType(IndependentTag))
            Dim tagged As String = t.TaggedLocalElementId.ToString
            If tagged = "-1" Then tagged = "link:" & t.TaggedElementId.LinkedElementId.ToString
            Dim p As XYZ = t.TagHeadPosition
            all.Add(tagged & "/" & t.OwnerViewId.ToString & "/" & doc.GetElement(t.GetTypeId).Name & ": " & Math.Round(p.X, 4) & "," & Math.Round(p.Y, 4) & "," & Math.Round(p.Z, 4))
        Next
        all.Sort(StringComparer.Ordinal)
        Return all
    End Function

    Public Function Ctl(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return Ui.Find(Of T)(f, name)
    End Function

    ''' <summary>Selects just these presets in the list, as a user's clicks would.</summary>
    Public Sub SelectPresets(ByVal f As Form, ParamArray names() As String)
        Dim list As ListBox = Ctl(Of ListBox)(f, "ListBoxPresets")
        list.ClearSelected()
        For Each n In names
            list.SetSelected(list.Items.IndexOf(n), True)
        Next
    End Sub

    ''' <summary>Calls one of the form's own private methods.</summary>
    Public Function Invoke(ByVal f As Form, ByVal method As String, ParamArray args() As Object) As Object
        Return f.GetType().GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).Invoke(f, args)
    End Function

End Module
