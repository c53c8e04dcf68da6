''' <summary>
''' Interaction logic for FormOneClickSelect.xaml
''' </summary>
Public Partial Class FormOneClickSelect
  Public Sub New()
    Me.InitializeComponent()
  End Sub

  ''' <summary>
  ''' Holds the chosen import source; it stays Nothing until a button handler runs, and Cancel sets
  ''' it to an empty string.
  ''' </summary>
  Private m_ImportType As String

  Private Sub ButtonAB_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonAB.Click
    m_ImportType = "AB"
    ' In WPF, setting DialogResult closes a modal window and makes ShowDialog return True, so
    ' callers read ImportType after that.
    DialogResult = True
  End Sub

  Private Sub ButtonOPC_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonOPC.Click
    m_ImportType = "OPC"
    DialogResult = True
  End Sub

  Private Sub ButtonCancel_Clcik(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonCancel.Click
    ' Close without DialogResult makes ShowDialog return False, and the empty ImportType marks the
    ' cancel.
    m_ImportType = ""
    Me.Close()
  End Sub

  Private Sub ButtonOPCUA_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonOPCUA.Click
    m_ImportType = "OPCUA"
    DialogResult = True
  End Sub

  ''' <summary>
  ''' After the dialog closes this holds AB, OPC, OPCUA, ABBrowse, an empty string, or Nothing.
  ''' </summary>
  Public ReadOnly Property ImportType As String
    Get
      Return m_ImportType
    End Get
  End Property

  Private Sub ButtonABBrowse_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ButtonABBrowse.Click
    m_ImportType = "ABBrowse"
    DialogResult = True
  End Sub
End Class
