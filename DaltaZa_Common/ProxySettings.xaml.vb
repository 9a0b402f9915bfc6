''' <summary>
''' The proxy that this run's downloads use: OK sets it (an empty address goes back to the system
''' default), Cancel leaves it as it was.
''' </summary>
Public Class ProxySettings

    Private Sub OKButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OKButton.Click
        If ProxyAddressTextBox.Text.Trim() = "" Then
            WebFileDownloader.Proxy = Nothing
        Else
            Dim Proxy As New WebProxy(ProxyAddressTextBox.Text.Trim(), True)
            If UserNameTextBox.Text <> "" Then Proxy.Credentials = New NetworkCredential(UserNameTextBox.Text, ProxyPasswordBox.Password)
            WebFileDownloader.Proxy = Proxy
        End If
        DialogResult = True
    End Sub

End Class
