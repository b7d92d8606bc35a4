Imports System.IO
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports System.Windows.Forms

' This is a test to see if I could call a function in another addin dll from this addin.  It worked, but was difficult to implemnent.
' The DrawingProduction_2019.dll was created from the 2019AddinsProject by adding FamilyLibraryManagement to that solution and creating
' a dll with only the DrawingProductionTools code in it.

' In the project references of the DrawingProductionTools project, when it was added as a reference, it had to be added to the copied project and
' found using the browse command.  The project/solution version would not reference since there was only one project in that solution.

' Add the dll to the references of the 2019AddinsProject.  Make sure it is found in that projects dll not in a an enclosing 2019Addins.dll

' Follow the code in this file to implement this functionality.

' All other instances was within a larger dll and would not reference properly.
Public Class CallOutsideDLL
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Exposes a single method, DoSomething, that shows a fixed message box. Deriving from
    ''' MarshalByRefObject lets an instance created in another application domain be used through a
    ''' proxy, with calls running in the domain that created it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Blocks until the message box is closed; it takes no input and returns nothing.
    ''' </summary>
    Public Sub DoSomething()
        MsgBox("doing something here55")
    End Sub
End Class
