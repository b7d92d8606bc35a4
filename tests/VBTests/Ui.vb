''' <summary>
''' Answers the program's windows the way a user would. A WinForms timer on the test's own thread
''' looks at the open forms; the first step still waiting acts on the form it is meant for, once no
''' dialog opened after it is still running or still returning, and returns True, and the next step
''' waits for its form. Each action is posted to the form, so a
''' click that opens another modal window leaves the timer free to answer that one too. A step
''' that waits a minute for its form gives up: from then on every open form is closed, and the
''' test fails naming that step.
''' </summary>
Public Class Ui
    Implements IDisposable

    Private ReadOnly Steps As New Queue(Of Func(Of Form, Boolean))
    Private WithEvents Clock As New Timer With {.Interval = 40}
    ''' <summary>Title and texts of every form a step acted on, in order.</summary>
    Public ReadOnly Seen As New List(Of String)
    Private Done As Integer
    Private LastStep As Date = Date.Now
    Private GaveUp As String = ""

    Public Sub New()
        Clock.Start()
    End Sub

    Public Sub Add(ByVal StepToAdd As Func(Of Form, Boolean))
        Steps.Enqueue(StepToAdd)
    End Sub

    Public ReadOnly Property Pending As Integer
        Get
            Return Steps.Count
        End Get
    End Property

    Private Sub Clock_Tick(sender As Object, e As EventArgs) Handles Clock.Tick
        Dim all As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList()
        Dim open As List(Of Form) = all.Where(Function(f) f.Visible).ToList()
        ' A tick can come inside the message loop of a modal window that has just closed, before
        ' the code that showed it goes on; no step acts then.
        Dim loops As Integer = New StackTrace().GetFrames().Count(Function(s) s.GetMethod().Name = "RunLoop" AndAlso s.GetMethod().DeclaringType Is GetType(Application))
        If GaveUp = "" AndAlso loops > all.Where(Function(f) f.Modal).Count() Then open.Clear()
        For Each f As Form In open
            If GaveUp <> "" Then
                f.BeginInvoke(New Action(AddressOf f.Close))
                Continue For
            End If
            ' A window no step waits for is noted and closed, so a test never hangs on it.
            If Steps.Count = 0 Then
                Seen.Add("Unexpected: " & Texts(f))
                f.BeginInvoke(New Action(AddressOf f.Close))
                Exit Sub
            End If
            If Not all.Skip(all.IndexOf(f) + 1).Any(Function(g) g.Modal) AndAlso Steps.Peek()(f) Then
                Steps.Dequeue()
                Done += 1
                LastStep = Date.Now
                Exit Sub
            End If
        Next
        If GaveUp = "" AndAlso Steps.Count > 0 AndAlso Date.Now - LastStep > TimeSpan.FromMinutes(1) Then
            GaveUp = "Gave up after a minute waiting on step " & (Done + 1) & "; open: " & String.Join(" | ", open.Select(Function(f) f.Text))
            Seen.Add(GaveUp)
        End If
    End Sub

    ''' <summary>Every text shown on the form and its controls, one per line.</summary>
    Public Shared Function Texts(ByVal f As Control) As String
        Dim all As New List(Of String) From {f.Text}
        ' Mono's message box draws its message itself.
        Dim message As Reflection.FieldInfo = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If message IsNot Nothing Then all.Add(CStr(message.GetValue(f)))
        For Each c As Control In f.Controls
            all.Add(Texts(c))
        Next
        Return String.Join(vbLf, all.Where(Function(s) s <> ""))
    End Function

    Public Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal name As String) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso (c.Name = name OrElse c.Text = name) Then Return CType(c, T)
            Dim inner As T = Find(Of T)(c, name)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>A step: on the form titled so, note its texts, do the action, then press the button.</summary>
    Public Function Press(ByVal title As String, ByVal button As String, Optional ByVal action As Action(Of Form) = Nothing) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   If f.Text <> title Then Return False
                   Seen.Add(Texts(f))
                   f.BeginInvoke(New Action(Sub()
                                                If action IsNot Nothing Then action(f)
                                                If button <> "" Then Find(Of Button)(f, button).PerformClick()
                                            End Sub))
                   Return True
               End Function
    End Function

    ''' <summary>A step: on the message box saying this, note its texts and press the button.</summary>
    Public Function Answer(ByVal message As String, ByVal button As String) As Func(Of Form, Boolean)
        Return Function(f As Form)
                   If f.GetType().Name <> "MessageBoxForm" OrElse Not Texts(f).Contains(message) Then Return False
                   Return Press(f.Text, button)(f)
               End Function
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
        If GaveUp <> "" Then Throw New TimeoutException(GaveUp)
    End Sub

End Class
