''' <summary>
''' Asks for a preset name, offering the existing ones. SelectedName is the name given with OK, or
''' "" when the dialog was cancelled or closed.
''' </summary>
Public Class SPTemplateSave

    Public SelectedName As String = ""

    Public Sub New(ByVal ExistingNames As List(Of String))
        InitializeComponent()
        For Each ExistingName As String In ExistingNames
            NameComboBox.Items.Add(ExistingName)
        Next
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        If NameComboBox.Text = "" Then
            MsgBox("Please enter a valid name.", MsgBoxStyle.OkOnly, "Missing Name")
        Else
            SelectedName = NameComboBox.Text
            Me.Close()
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        SelectedName = ""
        Me.Close()
    End Sub

End Class
