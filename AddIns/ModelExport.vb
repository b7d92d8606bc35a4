Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' RVT/NWC Model Export, started through the bridge. The form is shown modally, so models are
''' opened, saved and exported while this command still runs; the bridge's message is handed on.
''' </summary>
<Transaction(TransactionMode.Manual)> _
<Regeneration(RegenerationOption.Manual)> _
<Journaling(JournalingMode.UsingCommandData)> _
Public Class ModelExport
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim ExportDialog As New ExportForm(revit, message)
        ExportDialog.ShowDialog()
        Return Result.Succeeded
    End Function

End Class
