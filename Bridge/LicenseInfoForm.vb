''' <summary>
''' Shows the product and its licence status as Mac2.status gives it, with a button to close.
''' </summary>
Public Class LicenseInfoForm

    Private Sub LicenseInfoForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 19 is the licence year of this release, as in GetInquiry.
        Dim licenseStatus As Integer = Mac2.status(19, False)
        If licenseStatus = 3 Then
            StatusLabel.Text = "License status: Not licensed"
        Else
            StatusLabel.Text = "License status: " & licenseStatus
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

End Class
