Imports System.IO
Imports System.Text
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.Devices


''' <summary>
''' Prepares the active project's keynote file and hands it to the keynote database updater. A base
''' name comes from the central model path, or from the local path when there is none. The keynote
''' file is built inside the project's shared files folder and, when missing, created from the
''' shared default or the built-in resource. That path is then written to a local ini, the local
''' updater is synced with the network copy by write time, and the updater is started without
''' waiting.
''' </summary>
<Transaction(TransactionMode.Manual)> _
<Regeneration(RegenerationOption.Manual)> _
<Journaling(JournalingMode.UsingCommandData)> _
Public Class RefreshKeynoteDB
    Implements IExternalCommand

    Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Long) As Long

    Public Function Execute(ByVal revit As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements Autodesk.Revit.UI.IExternalCommand.Execute

        Dim uiapp As UIApplication = revit.Application
        Dim doc As Document = uiapp.ActiveUIDocument.Document

        ' Revit runs a posted command only after this external command returns, so that command
        ' starts after the file work below has finished.
        uiapp.PostCommand(RevitCommandId.LookupPostableCommandId(CType(3450, PostableCommand)))

        Dim sCentralModelFullfilepath As String = Nothing

        ' A workshared model takes its keynote name from the central model, so users of the same
        ' central file share one keynote file.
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
        ' Leaves iSlashPlace at the 1-based position of the last separator of either kind, or 0
        ' when there is none.
        For i = 1 To Len(sWhichPath)
            If Mid(sWhichPath, i, 1) = "\" Or Mid(sWhichPath, i, 1) = "/" Then
                iSlashPlace = i
            End If
        Next

        Dim sFileName As String = ""
        If iSlashPlace > 0 Then
            sFileName = Mid(sWhichPath, iSlashPlace + 1, Len(sWhichPath))
            ' Drops the last four characters as the extension: for \\srv\Jobs\Tower.rvt the last
            ' slash is at 11, Mid gives Tower.rvt and Left gives Tower. With no separator the name
            ' stays empty and the file becomes Revit_Keynotes_.txt.
            sFileName = Left(sFileName, Len(sFileName) - 4)
        End If

        Dim oGeneraltools As New GeneralTools
        Dim strCentralSharedFilesFolderPath As String = oGeneraltools.GetOrSetCentralSharedFilesFolderPath(doc)
        Dim sKeynotesFile As String = strCentralSharedFilesFolderPath & "Revit_Keynotes_" & sFileName & ".txt"

        'if the keynotes file does not exist, copy the defaults in, if they are there, create it from the resx if not
        Try
            ' An existing keynote file is never overwritten; the shared default is preferred and
            ' the embedded resource, written as UTF-16, is the fallback. A failure is only
            ' reported, and the command carries on with the same path.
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

        'write the ini to common
        Dim sIniContents As String = sKeynotesFile
        Dim sIniFile As String = ("C:\Revit\Common\KeynotePath.ini")

        ' FileMode.Create truncates any earlier contents, so the ini holds just this one path
        ' line, in UTF-16; this write is outside any Try.
        Dim FS As New FileStream(sIniFile, FileMode.Create, FileAccess.Write)
        Dim SW As New StreamWriter(FS, System.Text.Encoding.Unicode)
        SW.WriteLine(sIniContents)
        SW.Close()

        'run executable to start updateing keynoting database
        Dim sKeynotingExeFile As String = "C:\Revit\Common\UpdateKeynoteDB.exe"

        'get the latest version of the UpdateKeynoteDB.exe if it exists
        Dim sLocal As String = "C:\Revit\Common\UpdateKeynoteDB.exe"
        Dim sNetwork As String = FileRoutines.GetValueFromIni("CommonAddinsNetworkPath") & "UpdateKeynoteDB.exe"
        Dim sResult As String = ""

        If Dir(sLocal) <> "" Then

            'we don't want to get broken links to the updater every time we update keynotes.exe
            sResult = "A1"
            ' The sResult markers record the last step reached, so the error message shows whether
            ' the network timestamp read or a copy failed.
            Dim dtLocal As DateTime = File.GetLastWriteTime(sLocal)
            sResult = "A2"
            Try
                Dim dtNetwork As DateTime = File.GetLastWriteTime(sNetwork)
                sResult = "A3"
                ' Any difference in write time, older or newer, copies the network executable over
                ' the local one; equal times leave it alone.
                Select Case DateTime.Compare(dtLocal, dtNetwork)
                    Case -1
                        sResult = "A4"
                        FileCopy(sNetwork, sLocal)
                    Case 1
                        'We can never publish the UpdateKeynoteDB.exe, because Revit doesn't let us delete it since it is not given network security.  Let it update automatically.
                        sResult = "A5"
                        FileCopy(sNetwork, sLocal)

                    Case 0

                End Select
            Catch ex As Exception
                MsgBox("Error Code: " & sResult & ".  Invalid network path:" & sNetwork)
            End Try

        Else
            ' With no local copy, the network one is copied in when present; this copy is not
            ' inside a Try.
            If (Dir(sNetwork) <> "") Then
                FileCopy(sNetwork, sLocal)
            End If
        End If

        ' ********************************************************************************************
        ' Run updater executable.
        ' Wait is False, so Shell returns at once and the command does not wait for the updater.
        Shell(sKeynotingExeFile, AppWinStyle.MaximizedFocus, False)

        Return Result.Succeeded

    End Function

End Class
