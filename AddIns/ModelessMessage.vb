''' <summary>
''' A notice shown without blocking: the message under the given title, at the given opacity, that
''' closes itself after the given number of seconds.
''' </summary>
Public Class ModelessMessage

    Public Sub New(ByVal MessageText As String, ByVal TitleText As String, ByVal FormOpacity As Double, ByVal SecondsShown As Integer)
        InitializeComponent()
        MessageLabel.Text = MessageText
        Me.Text = TitleText
        Me.Opacity = FormOpacity
        CloseTimer.Interval = SecondsShown * 1000
        CloseTimer.Start()
    End Sub

    Private Sub CloseTimer_Tick(sender As Object, e As EventArgs) Handles CloseTimer.Tick
        CloseTimer.Stop()
        Me.Close()
    End Sub

End Class
