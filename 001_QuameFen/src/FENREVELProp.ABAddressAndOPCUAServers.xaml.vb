' Opens browse dialogs for an AB address or an OPC UA item and writes the chosen values back into
' the matching property controls on the enclosing form. Each dialog method first finds the nearest
' PropertyForm ancestor with FindParent. It then reads and writes entries in that form's
' m_controls, keyed by a prefix plus a suffix. GetABAddress takes that prefix from m_Prop.PropName
' and loads the shared frmBrowseABAddress dialog with the form's state. After OK it copies the
' results back, using SetSelectedItem to rebuild enum arrays with one flagged entry, and returns
' True only when a value differs from what it read before the dialog. The file also adjusts a
' column width on layout and declares the delegate signatures for the control's events.
Imports FENREVEL_DriverLibrary
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' FENREVEL UI Property Control
''' </summary>
''' <remarks></remarks>
Partial Public Class FENREVELProp
    Inherits Control


#Region "      Declarations"


#End Region

    '
    ' Properties
    '
#Region "      Properties"

#End Region
    '
    'Methods
    '
#Region "      Methods"

    ''' <summary>
    ''' Returns True only when the dialog was confirmed and the address, AB Logix data type or data
    ''' type differs from before; a cancel, a missing form, a failed check or an exception gives
    ''' False.
    ''' </summary>
    Private Function GetABAddress() As Boolean

        ' Without a PropertyForm ancestor there is no m_controls collection to read or write, so
        ' the method stops here.
        Dim FormPropForm As PropertyForm = FindParent(Of PropertyForm)(Me)

        If FormPropForm Is Nothing Then
            Return False
        End If

        'Read/Write Value_ABAddress in FENREVEL
        Dim ValueText As String = "Value_"

        ' Maps the property name to a key prefix; for example "HiHi_ABAddress" gives "HiHi_", so
        ' later lookups use "HiHi_DriverInterface", "HiHi_ABAddress" and so on. A name not listed
        ' keeps the default "Value_".
        Select Case m_Prop.PropName
            Case "Value_ABAddress"
                ValueText = "Value_"
            Case "HiHi_ABAddress"
                ValueText = "HiHi_"
            Case "Hi_ABAddress"
                ValueText = "Hi_"
            Case "Lo_ABAddress"
                ValueText = "Lo_"
            Case "LoLo_ABAddress"
                ValueText = "LoLo_"
            Case "Dig_ABAddress"
                ValueText = "Dig_"
            Case "ROC_ABAddress"
                ValueText = "ROC_"
        End Select

        ' i records the step reached before each statement that may fail; the catch block shows
        ' its last value so the failing step can be found.
        Dim i As Integer = 0
        Dim ABLogixDataTypes_Before() As String
        Dim DataType_Before() As String

        i = 1

        Try

            ' A negative SelectedIndex means no driver interface is chosen, and the dialog needs
            ' one for CheckIfNewServer below.
            If FormPropForm.m_controls(ValueText & "DriverInterface").SelectedIndex() < 0 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Select Driver Interface", "Driver Interface Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If

            i = 2

            Dim DriverInterfaceSelected As String = FormPropForm.m_controls(ValueText & "DriverInterface").SelectedItem.ToString()

            i = 3

            If DriverInterfaceSelected = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("Select Driver Interface", "Driver Interface Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If

            i = 4

            ' Snapshot of the address taken before the dialog, compared after OK to decide whether
            ' anything changed.
            Dim ABAddress_Before As String = FormPropForm.m_controls(ValueText & "ABAddress").Prop.PropValue

            Dim ABLogixDatatypesempty As Boolean = False

            ' A String PropValue here means the type list is not held as an array, so there is no
            ' array to compare later; the flag makes a confirmed dialog return True instead.
            If TypeOf FormPropForm.m_controls(ValueText & "ABLogixDataType").Prop.PropValue Is String Then
                ABLogixDatatypesempty = True
            Else
                ABLogixDataTypes_Before = FormPropForm.m_controls(ValueText & "ABLogixDataType").Prop.PropValue
            End If

            If TypeOf FormPropForm.m_controls(ValueText & "DataType").Prop.PropValue Is String Then
                ABLogixDatatypesempty = True
            Else
                DataType_Before = FormPropForm.m_controls(ValueText & "DataType").Prop.PropValue
            End If

            i = 5

            ' frmBrowseABAddress is used as a single shared instance, so its connection, version
            ' and the fields set below are reassigned on every call before it is shown.
            frmBrowseABAddress.OPCWCF = FormPropForm.m_OPCWCF
            frmBrowseABAddress.m_NodeWelreZoVersion = FormPropForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA

            i = 6

            ' Passes the network node, remote host name and driver interface so the dialog can
            ' decide whether it now points at a different server.
            frmBrowseABAddress.CheckIfNewServer(FormPropForm.m_SelectedNetworkNode, FormPropForm.m_RemoteSCADAHostNameSelected, DriverInterfaceSelected)

            i = 7

            frmBrowseABAddress.TextBoxABAddress.Text = FormPropForm.m_controls(ValueText & "ABAddress").GetTextBoxText

            i = 8

            ' Only the Value_ prefix has a general DataType choice, so the data type combo and its
            ' checkbox are shown for it and hidden for the other prefixes.
            If ValueText = "Value_" Then

                i = 9

                frmBrowseABAddress.ComboBox_Value_DataType.SelectedIndex = FormPropForm.m_controls(ValueText & "DataType").SelectedIndex

                i = 10

                frmBrowseABAddress.ComboBox_Value_DataType.Visibility = Windows.Visibility.Visible

                i = 11

                frmBrowseABAddress.CheckBoxSetDataType.Visibility = Windows.Visibility.Visible

                i = 12

            Else

                i = 13
                frmBrowseABAddress.ComboBox_Value_DataType.Visibility = Windows.Visibility.Hidden

                i = 14
                frmBrowseABAddress.CheckBoxSetDataType.Visibility = Windows.Visibility.Hidden

            End If

            i = 15

            frmBrowseABAddress.ComboBoxABDataType.SelectedIndex = FormPropForm.m_controls(ValueText & "ABLogixDataType").SelectedIndex

            i = 16

            ' Done and OKSelected are cleared before showing so that flags left from an earlier
            ' run are not read as this run's result.
            frmBrowseABAddress.Done = False
            frmBrowseABAddress.OKSelected = False

            ' When OKToShow is not True the dialog is skipped and the method falls through to
            ' return False.
            If frmBrowseABAddress.OKToShow = True Then

                i = 17

                frmBrowseABAddress.ShowDialog()

                i = 18

                ' Polls every 100 ms until the dialog sets Done, and only then reads OKSelected
                ' and the dialog's fields.
                Do
                    'Wait for form to close
                    System.Threading.Thread.Sleep(100)
                Loop Until frmBrowseABAddress.Done = True

                i = 19
                If frmBrowseABAddress.OKSelected = True Then

                    i = 20
                    ' A blank address is rejected before anything is written, so the stored values
                    ' stay as they were.
                    If frmBrowseABAddress.TextBoxABAddress.Text = "" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Address was blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If

                    i = 21
                    ' Each write to PropValue is followed by Refresh so the control shows the new
                    ' value.
                    FormPropForm.m_controls(ValueText & "ABAddress").Prop.PropValue = frmBrowseABAddress.TextBoxABAddress.Text

                    i = 22
                    FormPropForm.m_controls(ValueText & "ABAddress").Refresh()

                    i = 23
                    If ValueText = "Value_" Then
                        i = 24
                        If frmBrowseABAddress.CheckBoxSetDataType.IsChecked = True Then
                            i = 25
                            ' SetSelectedItem turns the combo text into the enum array with that
                            ' entry's flag set; if the text matches no entry, the stored array
                            ' comes back unchanged.
                            FormPropForm.m_controls("Value_DataType").Prop.PropValue = SetSelectedItem(FormPropForm.Enum_DataTypes, frmBrowseABAddress.ComboBox_Value_DataType.Text)
                            i = 26
                            FormPropForm.m_controls("Value_DataType").Refresh()
                        End If
                    End If

                    i = 27
                    FormPropForm.m_controls(ValueText & "ABLogixDataType").Prop.PropValue = SetSelectedItem(FormPropForm.Enum_ABLogixDataTypes, frmBrowseABAddress.ComboBoxABDataType.Text)
                    i = 28
                    FormPropForm.m_controls(ValueText & "ABLogixDataType").Refresh()

                    i = 29
                    ' The changes are checked in order: address, then the empty-type flag, then
                    ' the AB Logix type array, then the data type array. The first difference
                    ' found returns True.
                    If ABAddress_Before <> FormPropForm.m_controls(ValueText & "ABAddress").Prop.PropValue Then
                        i = 30
                        Return True
                    End If

                    If ABLogixDatatypesempty = True Then
                        i = 31
                        Return True
                    End If

                    ' SequenceEqual compares element by element, so moving the "1" flag to a
                    ' different entry counts as a change even when the names are the same.
                    If Not ABLogixDataTypes_Before.SequenceEqual(FormPropForm.m_controls(ValueText & "ABLogixDataType").Prop.PropValue) Then
                        i = 31
                        Return True
                    End If

                    If Not DataType_Before.SequenceEqual(FormPropForm.m_controls(ValueText & "DataType").Prop.PropValue) Then
                        i = 32
                        Return True
                    End If

                End If

            End If

        Catch ex As Exception
            ' On any exception the step counter and message are shown and False is returned;
            ' values already written before the failure stay written.
            Xceed.Wpf.Toolkit.MessageBox.Show("This is a new feature, please report the Error Step to support@vendor.example" & vbNewLine & "Error Step: " & i.ToString & vbNewLine & ex.Message, "Error Browing Address", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Reads EnumArray as triples: a leading element copied as is, an item name, then a selection
    ''' flag. A name is compared after "_x_" becomes a space and "_y_" a hyphen. For example
    ''' {"a","Big_x_Int","0","b","Real","1"} with "Big Int" gives
    ''' {"a","Big_x_Int","1","b","Real","0"}. If no name matches, the original array is returned, so
    ''' the earlier selection is kept.
    ''' </summary>
    Public Function SetSelectedItem(EnumArray() As String, SelectedItem As String) As String()

        Dim bFound As Boolean = False
        ' New array the same size as the input, filled one triple at a time; the integer flags 1
        ' and 0 are stored as the strings "1" and "0".
        Dim TempEnum(EnumArray.Count - 1) As String

        For i As Integer = 0 To EnumArray.Count - 1 Step 3
            If EnumArray(i + 1).Replace("_x_", " ").Replace("_y_", "-") = SelectedItem Then
                TempEnum(i + 2) = 1
                bFound = True
            Else
                TempEnum(i + 2) = 0
            End If
            TempEnum(i + 1) = EnumArray(i + 1)
            TempEnum(i) = EnumArray(i)
        Next

        If bFound = True Then
            Return TempEnum
        End If

        Return EnumArray

    End Function


    ''' <summary>
    ''' Only for a control placed in a horizontal stack: one offset more than 5 px from its parent's
    ''' origin is not the first item, so its first column may shrink to 10; otherwise the column
    ''' keeps a minimum of 200.
    ''' </summary>
    Private Sub FENREVELProp_LayoutUpdated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LayoutUpdated
        If m_AddedToHorizonalStack Then
            If Me.TranslatePoint(New Point(0, 0), TryCast(VisualTreeHelper.GetParent(Me), UIElement)).X > 5 Then
                Col1.MinWidth = 10
            Else
                Col1.MinWidth = 200
            End If
        End If
    End Sub


    ''' <summary>
    ''' Walks up the visual tree one parent at a time and returns the nearest ancestor of type T, or
    ''' Nothing when it reaches the root. It starts at the parent, so the child itself is never
    ''' returned.
    ''' </summary>
    Public Shared Function FindParent(Of T As DependencyObject)(child As DependencyObject) As T

        Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)

        If parentObject Is Nothing Then
            Return Nothing
        End If

        Dim parent As T = TryCast(parentObject, T)
        If parent IsNot Nothing Then
            Return parent
        Else
            Return FindParent(Of T)(parentObject)
        End If

    End Function

    ''' <summary>
    ''' Opens the OPC UA server browser with the current text and the form's connection details; on
    ''' OK it copies the chosen item into tbPropValue and returns True.
    ''' </summary>
    Private Function FindOPCUAServers() As Boolean

        Dim FormPropForm As PropertyForm = FindParent(Of PropertyForm)(Me)

        If FormPropForm Is Nothing Then
            Return False
        End If

        Dim dlg As New FormBrowseOPCUAServers(FormPropForm.m_OPCWCF, FormPropForm.m_SelectedNetworkNode, FormPropForm.m_RemoteSCADAHostNameSelected)

        dlg.m_LastSelectedWelreZoVersion = FormPropForm.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA
        dlg.TextBoxOPCItem.Text = tbPropValue.Text

        Dim result As Boolean? = dlg.ShowDialog()

        ' Only a True dialog result copies the item back; otherwise tbPropValue keeps its text and
        ' False is returned.
        If result.Value = True Then

            tbPropValue.Text = dlg.TextBoxOPCItem.Text
            Return True

        End If

        Return False

    End Function

#End Region

    ''' <summary>
    ''' Delegate signatures for the control's events; besides sender and routed event args, some
    ''' also carry an IP address, port, selected value or service type.
    ''' </summary>
    Public Delegate Sub AddClientIPandPortEventHandler(ByVal Sender As Object, e As RoutedEventArgs, ByVal IPAddress As String, ByVal Port As Integer)
    Public Delegate Sub AddUDPReceivePortEventHandler(ByVal Sender As Object, e As RoutedEventArgs, ByVal Port As Integer)
    Public Delegate Sub CSVExportDBTagsEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub CSVExportOPCServerFailOverEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub CSVExportRecipeTagsEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub CSVExportSecTagsEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub CSVImportDBTagsEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub CSVImportOPCServerFailOverEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub CSVImportRecipeTagsEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub CSVImportSecTagsEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub CheckedEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub DeleteClientIPandPortEventHandler(ByVal Sender As Object, e As RoutedEventArgs, ByVal IPAddress As String, ByVal Port As Integer)
    Public Delegate Sub DeleteUDPReceivePortEventHandler(ByVal Sender As Object, e As RoutedEventArgs, ByVal Port As Integer)
    Public Delegate Sub HelpEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub LicActivateDemoEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub LicCodeCopyEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub LicElectronicActEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub LicKeySaveEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub LicManualActEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub LicMoveLicEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub LicUpdateLicEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub PropValueChangedEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub ResetModbusStatsEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub SecDisableAllEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub SecEnableAllEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub SelectionChangedEventHandler(ByVal Sender As Object, e As RoutedEventArgs, ByVal SelectedValue As String)
    Public Delegate Sub TAG_OPCItemSelectedEventHandler(Sender As Object, PropItems As List(Of Object))
    Public Delegate Sub TagNameChangedEventEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub TagTabEnabledEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub TemplateLoadedEventHandler()
    Public Delegate Sub TestEmailEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub TestSMSEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub TestVoiceEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub UnCheckedEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub UpdateVersionEventHandler(Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub ValueClickEventHandler(ByVal Sender As Object, e As RoutedEventArgs)
    Public Delegate Sub VerifyFromNumberEventHandler(ByVal Sender As Object, e As RoutedEventArgs, ByVal ServiceType As Integer)
    Public Delegate Sub WriteValueEventHandler(ByVal Sender As Object, e As RoutedEventArgs)


End Class
