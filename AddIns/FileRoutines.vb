''' <summary>
''' Reads the local network-paths ini that the ribbon keeps (the reader and writer of RFSettings.ini
''' are in IniFiles.vb).
''' </summary>
Partial Module FileRoutines

    ''' <summary>A value of C:\Revit\Common\RFTools.ini, the local copy of the network paths; "" when none.</summary>
    Public Function GetValueFromIni(ByVal ParameterName As String) As String
        Return ReadValueFromIni(ParameterName, "C:\Revit\Common\RFTools.ini")
    End Function

End Module
