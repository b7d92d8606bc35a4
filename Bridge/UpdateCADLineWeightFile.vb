' Forwards the CADLineWeightFile command to a class in 2019Addins.dll beside this bridge assembly.
' After a license check it derives that path, calls GetFileUpdates, loads the assembly and invokes
' the class's Execute by reflection with Revit's three arguments.
Imports Autodesk
Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Reflection
Imports System.Windows

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual), Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual), Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.UsingCommandData)>
Public Class UpdateCADLineWeightFile
	Implements Autodesk.Revit.UI.IExternalCommand

	Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

		Dim mac2 As Integer = GetInquiry()
		' Status 3 has already shown the license dialog inside GetInquiry, and Exit Function
		' returns the default Result value, 0.
		If (mac2 = 3) Then
			Exit Function
		End If

		Dim ClassName As String = "Revit.GARRILOR.CADLineWeightFile"

		' Only the file name changes, so Tools\2019Bridge.dll leads to Tools\2019Addins.dll in the
		' same folder.
		Dim UpdaterPath As String = GetType(UpdateCADLineWeightFile).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")

		Dim NetworkDLLPath As String
		Dim cr As New CommonRoutines()
		NetworkDLLPath = cr.GetNetworkPathForDll("2019Addins.dll")

		GetFileUpdates(UpdaterPath, NetworkDLLPath)

		Dim loadedAssembly As Assembly
		loadedAssembly = Assembly.LoadFrom(UpdaterPath)

		Dim x As Object = loadedAssembly.CreateInstance(ClassName)

		'Execute method takes 3 parameters, so we must pass an array of three objects

		Dim xrevit(2) As Object
		xrevit(0) = revit
		xrevit(1) = message
		xrevit(2) = elements

		'Use InvokeMember to get around Revit unload-dependency issues

		'returns integer value that can be cast to Result object
		Dim ret = x.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, x, xrevit)
		' InvokeMember writes the ByRef message back into the array slot, so this copy returns it
		' to Revit.
		message = xrevit(1)
		Return ret

	End Function
End Class
