''' <summary>
''' Finds the network master copy of a tool library: the folder named by [2019AddinsNetworkPath] in
''' the local copy of RFTools.ini that GARRILORRibbon.CheckRibbonUpdates keeps, plus the file name.
''' </summary>
Public Class CommonRoutines

    Public Function GetNetworkPathForDll(ByVal DllName As String) As String
        Dim NetworkFolder As String = GetValueFromUpdateIni("2019AddinsNetworkPath", "C:\Revit\Common\RFTools.ini")
        If NetworkFolder = "" Then Return ""
        Return NetworkFolder & DllName
    End Function

End Class
