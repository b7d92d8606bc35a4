Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI

''' <summary>
''' Customize Toolbar button: lets the user name the toolbar and choose the tools it shows. The
''' ribbon reads these settings when Revit starts.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class ConfigureToolbar : Implements IExternalCommand
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim SettingsForm As New ConfigureToolbarForm
        SettingsForm.ShowDialog()
        Return Result.Succeeded
    End Function
End Class
