' Error dialog whose title and label name the engine service taken from ModuleNetworkConnect; its
' button only closes it.
Imports System.ServiceModel
Imports Xceed.Wpf.Toolkit
Partial Class FormServiceConnectError
  Public Sub New()

    Me.InitializeComponent()
    ' This runs after InitializeComponent because that call creates labelVerifyEngine.
    Me.Title = "Cannot Access " + ModuleNetworkConnect.OEM_Engine_Service
    Me.labelVerifyEngine.Content = "Verify that the " + ModuleNetworkConnect.OEM_Engine_Service + " is started."

  End Sub

  Private Sub Button_Click(sender As Object, e As System.Windows.RoutedEventArgs)
    Close()
  End Sub

End Class
