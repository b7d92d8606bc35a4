Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' Element Tagger, started through the bridge. The form is shown modally, so its tags are made
''' while this command still runs, and the bridge's message is handed on to it.
''' </summary>
<Transaction(TransactionMode.Manual)> _
<Regeneration(RegenerationOption.Manual)> _
<Journaling(JournalingMode.UsingCommandData)> _
Public Class ElementTag
    Implements IExternalCommand

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim TaggerForm As New ElementTagger(revit, message)
        TaggerForm.ShowDialog()
        Return Result.Succeeded
    End Function

End Class
