''' <summary>
''' The "[Key]=Value" settings reader and writer the VB parts share (this file is also compiled into
''' 2019Bridge.dll and 2019DaltaZa.exe), the same as ReadValueFromIni and WriteorCreateValueAndIni in
''' the C# parts.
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

    ''' <summary>
    ''' Sets the line "[ParameterName]=ValueToWrite": the first line holding that key is replaced, else
    ''' the line is appended, and a missing file is created with it. The file is written in UTF-16.
    ''' </summary>
    Public Sub WriteorCreateValueAndIni(ByVal IniFilePath As String, ByVal ParameterName As String, ByVal ValueToWrite As String)
        Dim Lines As New List(Of String)
        If System.IO.File.Exists(IniFilePath) Then Lines.AddRange(System.IO.File.ReadAllLines(IniFilePath))
        Dim Found As Integer = Lines.FindIndex(Function(LineString) LineString.Contains("[" & ParameterName & "]="))
        If Found = -1 Then
            Lines.Add("[" & ParameterName & "]=" & ValueToWrite)
        Else
            Lines(Found) = "[" & ParameterName & "]=" & ValueToWrite
        End If
        System.IO.File.WriteAllLines(IniFilePath, Lines, System.Text.Encoding.Unicode)
    End Sub

End Module
