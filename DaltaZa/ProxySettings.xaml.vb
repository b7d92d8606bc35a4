Imports System.Net

''' <summary>
''' Chooses the proxy the downloads of this run use: the system's, or an address and port typed
''' here, with an optional user name and password. OK applies the choice; Cancel leaves it.
''' </summary>
Class ProxySettings

    Private Sub OKButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OKButton.Click
        If SystemProxyRadio.IsChecked Then
            WebFileDownloader.Proxy = WebRequest.DefaultWebProxy
        Else
            Dim PortNumber As Integer
            If AddressTextBox.Text = "" Or Not Integer.TryParse(PortTextBox.Text, PortNumber) Then
                MsgBox("Please enter the proxy's address and port.", MsgBoxStyle.OkOnly, "Proxy Settings")
                Exit Sub
            End If
            Dim ChosenProxy As New WebProxy(AddressTextBox.Text, PortNumber)
            If UserTextBox.Text <> "" Then ChosenProxy.Credentials = New NetworkCredential(UserTextBox.Text, PasswordBox.Password)
            WebFileDownloader.Proxy = ChosenProxy
        End If
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

End Class
