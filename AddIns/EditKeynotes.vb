Imports System.IO
Imports System.Text
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Collections.Generic
Imports Microsoft.VisualBasic.Devices

''' <summary>
''' Opens the keynote editor on the active project's keynote file. The path is derived and the file
''' created exactly as in RefreshKeynoteDB. Then the LastUsed entry in the editor's ini, under the
''' user's roaming application data, is set to that file, and the editor executable is started.
''' Everything runs inside one Try, so any error is shown in a message box and the command still
''' reports success.
''' </summary>
<Transaction(TransactionMode.Manual)> _
<Regeneration(RegenerationOption.Manual)> _
<Journaling(JournalingMode.UsingCommandData)> _
Public Class EditKeynotes
    Implements IExternalCommand

    Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Long) As Long

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Try
            Dim uiapp As UIApplication = revit.Application
            Dim doc As Document = uiapp.ActiveUIDocument.Document

            Dim sCentralModelFullfilepath As String = Nothing

            If doc.IsWorkshared = True Then
                If doc.GetWorksharingCentralModelPath IsNot Nothing Then
                    sCentralModelFullfilepath = ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath)
                End If
            End If

            Dim sPathname As String = doc.PathName
            Dim sWhichPath As String
            If sCentralModelFullfilepath <> Nothing Then
                sWhichPath = sCentralModelFullfilepath
            Else
                sWhichPath = sPathname
            End If

            Dim i As Integer
            Dim iSlashPlace As Integer
            For i = 1 To Len(sWhichPath)
                If Mid(sWhichPath, i, 1) = "\" Or Mid(sWhichPath, i, 1) = "/" Then
                    iSlashPlace = i
                End If
            Next

            Dim sFileName As String = ""

            If iSlashPlace > 0 Then
                sFileName = Mid(sWhichPath, iSlashPlace + 1, Len(sWhichPath))
                ' Strips a four-character extension; Tower.rvt gives Tower, so the file is
                ' Revit_Keynotes_Tower.txt.
                sFileName = Left(sFileName, Len(sFileName) - 4)
            End If

            Dim oGeneraltools As New GeneralTools
            Dim strCentralSharedFilesFolderPath As String = oGeneraltools.GetOrSetCentralSharedFilesFolderPath(doc)
            Dim sKeynotesFile As String = strCentralSharedFilesFolderPath & "Revit_Keynotes_" & sFileName & ".txt"

            'if the keynotes file does not exist, copy the defaults in, if they are there, create it from the resx if not
            Try
                ' An existing file is left as it is, so edits made in the editor are never
                ' replaced by the defaults.
                If File.Exists(sKeynotesFile) = False Then
                    Dim sDefaultKeynotesFile = "G:\~Common\Standards\RevitCommittee\Tools\Keynoting\Default_Revit_Keynotes.txt"
                    If File.Exists(sDefaultKeynotesFile) = True Then
                        File.Copy(sDefaultKeynotesFile, sKeynotesFile, True)
                    Else
                        File.WriteAllText(sKeynotesFile, My.Resources.Default_Revit_Keynotes, Encoding.Unicode)
                    End If
                End If
            Catch ex As Exception
                MsgBox("Unable to create default keynotes file.  Error: " & ex.Message, , "File Create Error")
            End Try

            'Process Keynote Manager ini file if found so manager opens up with last keynote file used open
            Dim sAppDataFolder As String
            sAppDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

            Dim sIniFile As String = (sAppDataFolder & "\Keynote Manager\Keynote Manager.ini")

            ' Dir returns an empty string when the ini is absent; the editor is then launched
            ' anyway, after the first-run message.
            If Dir(sIniFile) <> "" Then

                Dim strings As New List(Of String)


                ' The lines are copied into a list so one entry can be replaced in place.
                Dim ini As Array = File.ReadAllLines(sIniFile)
                strings.AddRange(ini)
                Array.Clear(ini, 0, ini.Length)
                For i2 = 0 To strings.Count - 1
                    ' Only the first line starting with LastUsed is replaced; for example
                    ' LastUsed=old.txt becomes LastUsed= followed by the new path. If no such line
                    ' exists, the file is written back unchanged.
                    If Left(strings.Item(i2), 8) = "LastUsed" Then
                        strings.Item(i2) = "LastUsed=" & sKeynotesFile
                        Exit For
                    End If
                Next

                ' The ini is rewritten in UTF-16 whatever encoding it had before.
                File.WriteAllLines(sIniFile, strings, Encoding.Unicode)

            Else
                MsgBox("Keynote Manager is running for the first time on this computer.  When the Keynote manager is done installing, close it and re-run from Revit." & vbCrLf & vbCrLf & "Leave the box that says 'I'm and Elvilix employee' unchecked and agree to the terms to finish the install.  Contact Chris Sample if this message appears more than one time.")
            End If

            'run Keynote Manager executable
            Dim sKeynoteManagerExeFile As String = "C:\Revit\Common\Keynote Manager.exe"
            ' Shell starts the editor and returns without waiting for it to close.
            Shell(sKeynoteManagerExeFile, AppWinStyle.NormalFocus, False)

        Catch ex As Exception
            MsgBox("Error: " & ex.Message)

        End Try

        ' Errors caught above are only shown, so the result is always Succeeded.
        Return Result.Succeeded

    End Function


End Class
