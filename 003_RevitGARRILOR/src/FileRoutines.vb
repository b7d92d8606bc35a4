''' <summary>
''' Reads the "[Key]=Value" settings files: RFSettings.ini and the local network-paths ini that the
''' ribbon keeps.
''' </summary>
Partial Module FileRoutines

    ''' <summary>
    ''' The text after "[ParameterName]=" on the first line holding it; "" when the file or the key is
    ''' missing.
    ''' </summary>
    Public Function ReadValueFromIni(ByVal ParameterName As String, ByVal IniPath As String) As String
        If Dir(IniPath) = "" Then Return ""
        For Each LineString As String In System.IO.File.ReadAllLines(IniPath)
            If LineString.Contains("[" & ParameterName & "]=") Then Return Mid(LineString, Len(ParameterName) + 4)
        Next
        Return ""
    End Function

    ''' <summary>A value of C:\Revit\Common\RFTools.ini, the local copy of the network paths.</summary>
    Public Function GetValueFromIni(ByVal ParameterName As String) As String
        Return ReadValueFromIni(ParameterName, "C:\Revit\Common\RFTools.ini")
    End Function

End Module
