Imports Autodesk.Revit.DB
Imports RevitHost

''' <summary>The places the tests use: the built parts in out/, the data, and a fresh model copy.</summary>
Public Module Run

    ''' <summary>
    ''' The tests work in the folder tests/run names (RF_RUN), a new one if none, not where the test
    ''' runner puts them: the C:\ and web-address paths of the tools resolve against it.
    ''' </summary>
    Sub New()
        Dim work As String = Environment.GetEnvironmentVariable("RF_RUN")
        If String.IsNullOrEmpty(work) Then work = Path.Combine(Path.GetTempPath(), "rf-run-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        Environment.CurrentDirectory = work
    End Sub

    Public ReadOnly Property Bin As String
        Get
            Return Path.GetDirectoryName(GetType(Run).Assembly.Location) & "/"
        End Get
    End Property

    Public ReadOnly Property Data As String
        Get
            Return Path.GetFullPath(Bin & "../tests/data") & "/"
        End Get
    End Property

    ''' <summary>The test user's Documents folder (HOME), as the parts see it.</summary>
    Public ReadOnly Property Documents As String
        Get
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End Get
    End Property

    ''' <summary>Copies the named models of tests/data into a new folder and returns it.</summary>
    Public Function Fresh(ParamArray models() As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "rf-" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(dir)
        For Each m In models
            Directory.CreateDirectory(Path.GetDirectoryName(dir & m))
            File.Copy(Data & m, dir & m)
        Next
        Return dir
    End Function

    ''' <summary>
    ''' Runs RevitHost.exe in the working folder (prepared by stubs/run-folder.sh) and returns all it and
    ''' the programs it starts printed.
    ''' </summary>
    Public Function RunHost(ParamArray args() As String) As String
        If Not Directory.Exists("network") Then Process.Start("bash", """" & Bin & "../stubs/run-folder.sh"" .").WaitForExit()
        Dim info As New ProcessStartInfo("mono", """" & Bin & "RevitHost.exe"" " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>A host as Revit starts it, with the model open and active.</summary>
    Public Function Open(ByVal model As String) As Host
        Dim h As New Host With {.Out = New StringWriter()}
        h.Open(model)
        Return h
    End Function

End Module
