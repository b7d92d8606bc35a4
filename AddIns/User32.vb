Imports System.Text

''' <summary>
''' The Win32 window functions ExportForm uses to press the buttons of dialogs that pop up while
''' models are saved and exported.
''' </summary>
Public Class User32

    Public Delegate Function EnumWindowsCallback(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean

    Public Const BM_SETSTATE As Integer = &HF3
    Public Const WM_LBUTTONDOWN As Integer = &H201
    Public Const WM_LBUTTONUP As Integer = &H202

    Public Declare Function EnumWindows Lib "user32" (ByVal lpEnumFunc As EnumWindowsCallback, ByVal lParam As Integer) As Integer
    Public Declare Function EnumChildWindows Lib "user32" (ByVal hWndParent As Integer, ByVal lpEnumFunc As EnumWindowsCallback, ByVal lParam As Integer) As Integer
    Public Declare Auto Function GetWindowText Lib "user32" (ByVal hwnd As Integer, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    Public Declare Auto Function SendMessage Lib "user32" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

End Class
