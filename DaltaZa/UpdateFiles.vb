''' <summary>
''' The update ini files the updater reads and writes: the installed versions (Updates2019.ini in
''' the RFTools Files\Updates folder, which the ribbon and the install manager use too) and the
''' downloaded web versions. The rules are those of IniFiles.vb.
''' </summary>
Module UpdateFiles

    Public Function GetValueFromUpdateIni(ByVal ParameterName As String, ByVal IniPath As String) As String
        Return ReadValueFromIni(ParameterName, IniPath)
    End Function

    Public Sub WriteValueToIni(ByVal IniPath As String, ByVal ParameterName As String, ByVal ValueToWrite As String)
        WriteorCreateValueAndIni(IniPath, ParameterName, ValueToWrite)
    End Sub

    ''' <summary>
    ''' Compares two versions part by part as numbers, so 2.0.0.9 is older than 2.0.0.12; text that
    ''' is not a version is compared as text. Less than 0: Version1 is older than Version2.
    ''' </summary>
    Public Function CompareVersions(ByVal Version1 As String, ByVal Version2 As String) As Integer
        Dim V1, V2 As Version
        If Version.TryParse(Version1, V1) AndAlso Version.TryParse(Version2, V2) Then Return V1.CompareTo(V2)
        Return String.CompareOrdinal(Version1, Version2)
    End Function

    ''' <summary>
    ''' Creates Updates2019.ini with the five libraries at version 1.0.0, the version the updater
    ''' takes for libraries it has no record of.
    ''' </summary>
    Public Sub CreateNewUpdateIni()
        Dim UpdatesFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\RFTools Files\Updates\"
        My.Computer.FileSystem.CreateDirectory(UpdatesFolder)
        For Each Library As String In {"ParameterXfmr", "AddIns", "Bridge", "FormGraph", "Ribbon"}
            WriteorCreateValueAndIni(UpdatesFolder & "Updates2019.ini", "2019" & Library, "1.0.0")
        Next
    End Sub

End Module
