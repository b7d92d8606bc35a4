Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Windows.Forms

''' <summary>
''' Opens the project's shared files folder in Windows Explorer. The folder comes from
''' GeneralTools.GetOrSetCentralSharedFilesFolderPath, the same source the keynote commands use for
''' their keynote files, and Explorer is started without waiting.
''' </summary>
<Transaction(TransactionMode.Manual)> _
<Regeneration(RegenerationOption.Manual)> _
<Journaling(JournalingMode.UsingCommandData)> _
Public Class OpenProjectFolder
    Implements IExternalCommand

    Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Long) As Long

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim uiapp As UIApplication = revit.Application
        Dim doc As Document = uiapp.ActiveUIDocument.Document

        Dim sProjectFolder As String

        'Note:  This function should have the same compatibility with BIM 360 as GetSharedFilesFolderPath
        'No need for BIM 360 specific ompatiblibility if updates to GetSharedFilesFolderPath work with BIM 360.
        Dim oGeneraltools As New GeneralTools
        sProjectFolder = oGeneraltools.GetOrSetCentralSharedFilesFolderPath(doc)

        ' Open the project folder in Explorer with a shell command:  
        Shell("C:\WINDOWS\explorer.exe " & ControlChars.Quote & sProjectFolder & ControlChars.Quote, vbNormalFocus)

        ' Succeeded is returned as soon as Explorer has been started, without checking that the
        ' folder opened.
        Return Result.Succeeded

    End Function

End Class
