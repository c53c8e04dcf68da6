Imports MahApps.Metro.Controls

''' <summary>
''' Lists the end points that the engine found on an OPC UA server. The caller fills the list with
''' ShowEndPoints and reads ListBoxOPCUAServers.SelectedItem when ShowDialog returns True.
''' </summary>
Partial Public Class FormBrowseOPCUAEndPoint
    Inherits MetroWindow

    Public Sub New()
        InitializeComponent()
    End Sub

    Friend Sub ShowEndPoints(EndPoints As String())
        ListBoxOPCUAServers.Items.Clear()
        If EndPoints Is Nothing Then Exit Sub
        For Each EndPoint As String In EndPoints
            ListBoxOPCUAServers.Items.Add(EndPoint)
        Next
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonOK.Click
        ' Setting DialogResult is only valid when the window was opened with ShowDialog.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

End Class
