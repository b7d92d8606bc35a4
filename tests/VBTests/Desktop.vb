''' <summary>Answers the system's own windows and openers the way a user's desktop would.</summary>
Public Module FileDialogs

    ''' <summary>Types the path into a file dialog's file-name box and presses Open.</summary>
    Public Sub Choose(ByVal dialog As Form, ByVal path As String)
        dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
        dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
    End Sub

End Module

''' <summary>
''' Stands in for the desktop's opener of web addresses. Mono runs an address handed to
''' Process.Start as a program under the working folder, so a small script placed at the address's
''' own path there notes each address opened.
''' </summary>
Public Module Browser

    Public Sub Expect(ByVal address As String)
        Dim script As String = Path.Combine(Environment.CurrentDirectory, address.Replace("://", ":/"))
        Directory.CreateDirectory(Path.GetDirectoryName(script))
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo """ & address & """ >> """ & Environment.CurrentDirectory & "/opened.txt""" & vbLf)
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        File.Delete("opened.txt")
    End Sub

    ''' <summary>The last address opened, waiting a little for the opener to run.</summary>
    Public Function LastOpened() As String
        For i As Integer = 1 To 50
            If File.Exists("opened.txt") Then Return File.ReadAllLines("opened.txt").Last()
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

End Module
