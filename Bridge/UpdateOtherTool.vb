Imports Autodesk
Imports Autodesk.Revit
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Reflection
Imports System.Windows
Imports System.IO
Imports System.Runtime.InteropServices

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual), Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual), Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.UsingCommandData)>
Public Class Updateparametermodifier
	Implements Autodesk.Revit.UI.IExternalCommand

	' Using local class type structure caused compile issues, so define string ClassName as fully qualified external class.
	Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

		Dim mac2 As Integer = GetInquiry()
		If (mac2 = 3) Then
			Exit Function
		End If

		Dim ClassName As String = "Revit.GARRILOR.parametermodifier"

		Dim UpdaterPath As String = GetType(Updateparametermodifier).Assembly.Location.Replace("2019Bridge.dll", "2019ParameterXfmr.dll")

		Dim UpdaterPath_Form As String = GetType(Updateparametermodifier).Assembly.Location.Replace("2019Bridge.dll", "2019FormGraph.dll")
		Dim NetworkDLLPath As String
		Dim NetworkDLLPath_Form As String
		Dim cr As New CommonRoutines()
		NetworkDLLPath = cr.GetNetworkPathForDll("2019ParameterXfmr.dll")

		NetworkDLLPath_Form = cr.GetNetworkPathForDll("2019FormGraph.dll")

		GetFileUpdates(UpdaterPath, NetworkDLLPath)
		GetFileUpdates(UpdaterPath_Form, NetworkDLLPath_Form)


		Dim loadedAssembly As Assembly
		loadedAssembly = Assembly.LoadFrom(UpdaterPath)

		Dim x As Object = loadedAssembly.CreateInstance(ClassName)

		'Execute method takes 3 parameters, so we must pass an array of three objects

		Dim xrevit(2) As Object
		xrevit(0) = revit
		xrevit(1) = "RFProjects"
		xrevit(2) = elements

		'Use InvokeMember to get around Revit unload-dependency issues

		'returns integer value that can be cast to Result object
		Return x.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, x, xrevit)

	End Function
End Class

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual), Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual), Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.UsingCommandData)>
Public Class UpdateQuickClash
	Implements Autodesk.Revit.UI.IExternalCommand

	' Using local class type structure caused compile issues, so define string ClassName as fully qualified external class.
	Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

		Dim mac2 As Integer = GetInquiry()
		If (mac2 = 3) Then
			Exit Function
		End If

		Dim ClassName As String = "Revit.GARRILOR.QuickClash"

		Dim UpdaterPath As String = GetType(UpdateQuickClash).Assembly.Location.Replace("2019Bridge.dll", "2019ParameterXfmr.dll")

		Dim UpdaterPath_Form As String = GetType(UpdateQuickClash).Assembly.Location.Replace("2019Bridge.dll", "2019FormGraph.dll")
		Dim NetworkDLLPath As String
		Dim NetworkDLLPath_Form As String
		Dim cr As New CommonRoutines()
		NetworkDLLPath = cr.GetNetworkPathForDll("2019ParameterXfmr.dll")

		NetworkDLLPath_Form = cr.GetNetworkPathForDll("2019FormGraph.dll")

		GetFileUpdates(UpdaterPath, NetworkDLLPath)
		GetFileUpdates(UpdaterPath_Form, NetworkDLLPath_Form)


		Dim loadedAssembly As Assembly
		loadedAssembly = Assembly.LoadFrom(UpdaterPath)

		Dim x As Object = loadedAssembly.CreateInstance(ClassName)

		'Execute method takes 3 parameters, so we must pass an array of three objects

		Dim xrevit(2) As Object
		xrevit(0) = revit
		xrevit(1) = "RFProjects"
		xrevit(2) = elements

		'Use InvokeMember to get around Revit unload-dependency issues

		'returns integer value that can be cast to Result object
		Return x.GetType().InvokeMember("Execute", BindingFlags.InvokeMethod, Nothing, x, xrevit)

	End Function
End Class

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual), Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual), Autodesk.Revit.Attributes.Journaling(Autodesk.Revit.Attributes.JournalingMode.UsingCommandData)>
Public Class UpdateAshraeViewer
	Implements Autodesk.Revit.UI.IExternalCommand

	' Using local class type structure caused compile issues, so define string ClassName as fully qualified external class.
	Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData, ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

		Dim ClassName As String = "ADNPlugin.Revit.RMEAshraeViewer.AshraeGraphicsCommand"

		Dim UpdaterPath As String = GetType(UpdateAshraeViewer).Assembly.Location.Replace("2019Bridge.dll", "ADNPlugin-RMEAshraeViewer.dll")

		Dim NetworkDLLPath As String
		Dim cr As New CommonRoutines()
		NetworkDLLPath = cr.GetNetworkPathForDll("ADNPlugin-RMEAshraeViewer.dll")

		If Not File.Exists(UpdaterPath) Then
			FileCopy(NetworkDLLPath, UpdaterPath)
		End If


		If File.Exists(UpdaterPath) = True Then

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
			message = xrevit(1)
			Return ret

		Else

		End If

	End Function
End Class

Module FileRoutines

#Region "Constants"

	Const VersionYear As Integer = 2019
	Const Yearnum As Integer = 19

#End Region

#Region "Subroutines and Functions"

	Public Function GetValueFromUpdateIni(ByVal ParameterName As String, ByVal INIPathToRead As String) As String
		Dim TempString As String = "" ' Declare a temporary string Variable
		Dim TempList As List(Of String)
		Dim TempArray As System.Array
		Dim LineString As String
		Dim i As Integer

		If Dir(INIPathToRead) = "" Then
		Else
			TempList = New List(Of String)
			' Open the INI file for input
			TempArray = System.IO.File.ReadAllLines(INIPathToRead)
			TempList.AddRange(TempArray)
			System.Array.Clear(TempArray, 0, TempArray.Length)
			For i = 0 To TempList.Count - 1 ' Loop to count the number of lines in the .INI file and search each line for a match
				LineString = TempList(i) ' Read the line in and save it in a variable
				If InStr(LineString, "[" + ParameterName + "]=") Then ' See if the string "[ParameterName]=" exists in this line
					TempString = Mid(LineString, Len(ParameterName) + 4) ' If yes, store the contents of this parameter in the Variable
					Exit For
				End If
			Next
		End If
		Return TempString ' Return the value stored in the Parameter
	End Function

	Public Function FileInUse(ByVal sFile As String) As Boolean
		FileInUse = False
		If System.IO.File.Exists(sFile) Then
			Try
				Dim fileNum As Short = FreeFile()
				FileOpen(fileNum, sFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
				FileClose(fileNum)
			Catch
				Return True ' If we got here the file is in use 
			End Try
		End If
	End Function

	Public Function GetInquiry() As Integer

		Dim licenseStatus As Integer = Mac2.status(Yearnum, False)

		If licenseStatus = 3 Then
			Dim liform As New LicenseInfoForm
			liform.ShowDialog()
		End If
		Return licenseStatus
	End Function

	Public Sub GetFileUpdates(ByVal UpdaterPath As String, ByVal NetworkDLLPath As String)
		Return
	End Sub

#End Region

End Module
