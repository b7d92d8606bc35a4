''' <summary>
''' Lets the user pick one or more views from ViewTemplateListBox. OK hands the picked names back in
''' FinalListOfSelectedValues; Cancel, or closing the window, leaves StatusCancel True.
''' </summary>
Public Class ViewTemplateSelectorForm

    Public StatusCancel As Boolean = True
    Public FinalListOfSelectedValues As New List(Of String)

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        FinalListOfSelectedValues.Clear()
        For Each SelectedName As Object In ViewTemplateListBox.SelectedItems
            FinalListOfSelectedValues.Add(SelectedName.ToString)
        Next
        StatusCancel = False
        Me.Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        StatusCancel = True
        Me.Close()
    End Sub

End Class
