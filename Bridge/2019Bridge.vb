' Revit external commands that each launch a class from a sibling add-in assembly. Each Execute
' asks GetInquiry for a mode, derives the add-in DLL path from the bridge assembly's own location,
' gets a network path for the same file name and passes both to GetFileUpdates. Only then does it
' load the DLL by path, create the named class and call its Execute through reflection, returning
' that call's result. The classes share no state, since every call builds its own CommonRoutines
' and argument array. Most commands stop when the mode is 3, UpdatePLinker turns that mode into an
' argument, and UpdateLicenseInfo only shows a form.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI

''' <summary>
''' TransactionMode.Manual means Revit opens no transaction around this command, so the reflected
''' Execute must start its own before it changes the model.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateModelExport : Implements IExternalCommand
    ''' <summary>
    ''' Gets its result by delegating entirely to the add-in's ModelExport class; the bridge itself
    ''' does no model work and only chooses whether to load and what arguments to pass.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        ' Only the value 3 is tested here; any other value, including zero, lets the command go on
        ' to load the add-in.
        Dim Inquiry As Integer = GetInquiry()

        ' On mode 3 the function ends without a Return, so VB hands back the default value of the
        ' Result enum, leaves message untouched and never loads the add-in assembly.
        If Inquiry = 3 Then
            Exit Function
        End If

        ' Must be the full, namespace-qualified type name inside the add-in DLL;
        ' Assembly.CreateInstance matches it case-sensitively by default and returns Nothing on a
        ' miss, which then makes the GetType call below throw a NullReferenceException.
        Dim VBclassName As String = "Revit.GARRILOR.ModelExport"
        ' Swaps only the file name in the bridge's own path, e.g. C:\Addins\2019Bridge.dll becomes
        ' C:\Addins\2019AddIns.dll, so both DLLs must sit in one folder. Replace is an ordinal,
        ' case-sensitive match; if the bridge file is named otherwise, the path is unchanged and
        ' the bridge itself gets loaded, so the class lookup fails.
        Dim dllLocation As String = GetType(UpdateModelExport).Assembly.Location.Replace("2019Bridge.dll", "2019AddIns.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        ' A new CommonRoutines is created on every run; the network path is looked up by bare file
        ' name, independent of the local path computed above.
        dllLoc = comR.GetNetworkPathForDll("2019AddIns.dll")
        ' Runs before LoadFrom on purpose: once the assembly is loaded into Revit's domain it
        ' cannot be unloaded and its file is held open, so anything done to the local DLL must
        ' happen first. On later runs in the same session the already loaded copy stays in use.
        GetFileUpdates(dllLocation, dllLoc)

        ' LoadFrom by path; calling it again with the same path in one session returns the
        ' assembly already loaded rather than reading the file anew.
        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        ' Needs a public parameterless constructor on the target class; a fresh instance is made
        ' on every command run, so the target keeps no per-instance state between runs.
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        ' VB array bounds are upper indices, so aArgs(2) holds three slots (0 to 2), matching the
        ' command data, message and element set that Revit's Execute signature takes.
        Dim aArgs(2) As Object
        aArgs(0) = revit
        ' The message slot carries a fixed string instead of the caller's message, and nothing is
        ' copied back afterwards, so Revit's message stays as it was passed in.
        aArgs(1) = "RFProjects"
        aArgs(2) = elements
        ' The default binder picks a method named Execute whose parameters fit the three
        ' arguments; an exception thrown inside the target reaches here wrapped in a
        ' TargetInvocationException.
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)

        ' ret is a late-bound Object converted to Result on return, which relies on Option Strict
        ' being off and on the target returning a Result-compatible value.
        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateElementTag : Implements IExternalCommand
    ''' <summary>
    ''' Same flow as UpdateModelExport, aimed at the ElementTag class and again passing the fixed
    ''' string in the message slot.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.ElementTag"
        Dim dllLocation As String = GetType(UpdateElementTag).Assembly.Location.Replace("2019Bridge.dll", "2019AddIns.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019AddIns.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = "RFProjects"
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateFamilyParamScheduler2
    ''' <summary>
    ''' Not an IExternalCommand, so Revit cannot run it as a command; its caller must supply a
    ''' UIApplication. The mode-3 exit still returns the default Result.
    ''' </summary>
    Public Function Execute(ByVal revitApp As Autodesk.Revit.UI.UIApplication) As _
        Autodesk.Revit.UI.Result
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.FamilyParamScheduler2"
        Dim dllLocation As String = GetType(UpdateFamilyParamScheduler2).Assembly.Location.Replace("2019Bridge.dll", "2019AddIns.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019AddIns.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        ' A one-slot array, so the target class's Execute must take exactly one parameter, here
        ' the UIApplication.
        Dim aArgs(0) As Object
        aArgs(0) = revitApp
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateFreeMove : Implements IExternalCommand
    ''' <summary>
    ''' Unlike the commands above, this one forwards Revit's own message to the target and returns
    ''' whatever the target writes into it.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.FreeMove"
        Dim dllLocation As String = GetType(UpdateFreeMove).Assembly.Location.Replace("2019Bridge.dll", "2019AddIns.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019AddIns.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        ' Passed in the array rather than directly, so any ByRef change the target makes lands in
        ' aArgs(1) instead of in message.
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        ' Reflection copies ByRef results back into the argument array, so a text the target sets,
        ' say "Nothing selected", is found in aArgs(1) only after the call; without this line
        ' Revit would never see it.
        message = aArgs(1)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateCircuitTagForSchedule : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow as UpdateFreeMove, aimed at CircuitTagForSchedule.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.CircuitTagForSchedule"
        Dim dllLocation As String = GetType(UpdateCircuitTagForSchedule).Assembly.Location.Replace("2019Bridge.dll", "2019AddIns.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019AddIns.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateRaytraceMoveToClosestWall : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow as UpdateFreeMove, aimed at RaytraceMoveToClosestWall.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.RaytraceMoveToClosestWall"
        Dim dllLocation As String = GetType(UpdateRaytraceMoveToClosestWall).Assembly.Location.Replace("2019Bridge.dll", "2019AddIns.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019AddIns.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateRaytraceElementCreatorSub : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow, aimed at RaytraceElementCreatorSub; the write-back below is
    ''' what returns its message to Revit.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.RaytraceElementCreatorSub"
        Dim dllLocation As String = GetType(UpdateRaytraceElementCreatorSub).Assembly.Location.Replace("2019Bridge.dll", "2019AddIns.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019AddIns.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class


<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateOpenSelectedLink : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow, aimed at OpenSelectedLink.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.OpenSelectedLink"
        ' The replacement name differs only in letter case from the other classes; Windows file
        ' paths ignore case, so it resolves to the same add-in file.
        Dim dllLocation As String = GetType(UpdateOpenSelectedLink).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019Addins.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class


<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateReloadCADLink : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow, aimed at ReloadCADLink.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.ReloadCADLink"
        Dim dllLocation As String = GetType(UpdateReloadCADLink).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019Addins.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateOtherTool2 : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow, aimed at OtherTool2.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.OtherTool2"
        Dim dllLocation As String = GetType(UpdateOtherTool2).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019Addins.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateSetRevitIniValues : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow, aimed at SetRevitIniValues.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.SetRevitIniValues"
        Dim dllLocation As String = GetType(UpdateSetRevitIniValues).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019Addins.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class


<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateCreateViewsAndSheets : Implements IExternalCommand
    ''' <summary>
    ''' Same load-and-invoke flow as UpdateModelExport, but with a different fixed string in the
    ''' message slot.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.CreateViewsAndSheets"
        Dim dllLocation As String = GetType(UpdateCreateViewsAndSheets).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019Addins.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        ' The target receives this literal in place of Revit's message, and nothing is copied back
        ' afterwards.
        aArgs(1) = "DLRUD"
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateDXL : Implements IExternalCommand
    ''' <summary>
    ''' Same flow as UpdateCreateViewsAndSheets, aimed at the DXL class with the same fixed string.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.DXL"
        Dim dllLocation As String = GetType(UpdateDXL).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019Addins.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = "DLRUD"
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdatePLinker : Implements IExternalCommand
    ''' <summary>
    ''' The only command here that never stops early: every mode loads the add-in, and the mode
    ''' decides the string it receives.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        ' Read before the load but used only when the argument array is filled.
        Dim Inquiry As Integer = GetInquiry()


        'Inquiry = 3  Update only, don't do filemanager

        Dim VBclassName As String = "Revit.GARRILOR.PLinker"
        Dim dllLocation As String = GetType(UpdatePLinker).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019Addins.dll")
        ' Runs on every mode, including 3, so this command always reaches GetFileUpdates.
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        ' Mode 3 gives "UpdateOnly"; every other value, including zero, gives "RFProjects". The
        ' message slot is not copied back, so Revit's message stays unchanged.
        If Inquiry = 3 Then
            aArgs(1) = "UpdateOnly"
        Else
            aArgs(1) = "RFProjects"
        End If
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateRaytraceMoveDown : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow, aimed at RaytraceMoveDown.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.RaytraceMoveDown"
        Dim dllLocation As String = GetType(UpdateRaytraceMoveDown).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019Addins.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateRaytraceMoveUp : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow, aimed at RaytraceMoveUp.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.RaytraceMoveUp"
        Dim dllLocation As String = GetType(UpdateRaytraceMoveUp).Assembly.Location.Replace("2019Bridge.dll", "2019Addins.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019Addins.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class

<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateOpenProjectFolder : Implements IExternalCommand
    ''' <summary>
    ''' Same message-forwarding flow, aimed at OpenProjectFolder.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim Inquiry As Integer = GetInquiry()

        If Inquiry = 3 Then
            Exit Function
        End If

        Dim VBclassName As String = "Revit.GARRILOR.OpenProjectFolder"
        Dim dllLocation As String = GetType(UpdateOpenProjectFolder).Assembly.Location.Replace("2019Bridge.dll", "2019AddIns.dll")
        Dim dllLoc As String
        Dim comR As New CommonRoutines
        dllLoc = comR.GetNetworkPathForDll("2019AddIns.dll")
        GetFileUpdates(dllLocation, dllLoc)

        Dim Assembly As System.Reflection.Assembly = Assembly.LoadFrom(dllLocation)
        Dim instance As Object = Assembly.CreateInstance(VBclassName)
        Dim aArgs(2) As Object
        aArgs(0) = revit
        aArgs(1) = message
        aArgs(2) = elements
        Dim ret = instance.GetType.InvokeMember("Execute", System.Reflection.BindingFlags.InvokeMethod, Nothing, instance, aArgs)
        message = aArgs(1)

        Return ret

    End Function
End Class

''' <summary>
''' Licensing/Activation button: shows the licence information. It checks no licence itself.
''' </summary>
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual), Journaling(JournalingMode.NoCommandData)>
Public Class UpdateLicenseInfo : Implements IExternalCommand
    ''' <summary>
    ''' Skips GetInquiry, GetFileUpdates and the add-in load entirely, so it works even when the
    ''' add-in DLL is absent.
    ''' </summary>
    Public Function Execute(ByVal revit As Autodesk.Revit.UI.ExternalCommandData,
        ByRef message As String, ByVal elements As Autodesk.Revit.DB.ElementSet) As _
        Autodesk.Revit.UI.Result Implements Autodesk.Revit.UI.IExternalCommand.Execute
        Dim liform As New LicenseInfoForm
        ' Modal, so Revit waits until the form closes; the dialog's result is ignored and the
        ' command reports Succeeded whichever way the user closes it.
        liform.ShowDialog()
        Return Result.Succeeded
    End Function
End Class
