''' <summary>
''' Dialog that reports acceptance to its caller on OK, and opens a security guide web page from its
''' ViewSecurity button.
''' </summary>
Public Class FormMaintenanceExpiration

  Private Sub btnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
    ' A True DialogResult is what the caller's ShowDialog returns as acceptance.
    DialogResult = True
    Me.Close()
  End Sub

  Private Sub btnViewSecurity_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ViewSecurity.Click
    Process.Start("https://vendor.example/getting-started/getting-started-security/")
  End Sub
End Class
