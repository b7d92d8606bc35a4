Imports Autodesk.Revit.UI

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class BridgeTests

    <Fact>
    Public Sub LicenceStopsTheCommandBeforeTheAddIns()
        Dim dir As String = Fresh("Tower.rvt")
        Using ui As New Ui()
            ui.Add(ui.Press("License Information", "Close"))
            Dim msg As String = ""
            Dim result As Result = Open(dir & "Tower.rvt").Run(Bin & "2019Bridge.dll", "Revit.GARRILOR.UpdateElementTag", msg)
            Assert.Equal(Result.Succeeded, result)
            Assert.Contains("License status: Not licensed", ui.Seen.Single())
        End Using
        Assert.DoesNotContain(AppDomain.CurrentDomain.GetAssemblies(), Function(a) a.GetName().Name = "2019AddIns")
    End Sub

End Class
