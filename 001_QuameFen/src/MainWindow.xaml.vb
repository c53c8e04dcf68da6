Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports System.ServiceModel
Imports MahApps.Metro
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

''' <summary>
''' Main configuration window: menu items either start helper executables or open one PropertyForm
''' page per configuration section in a dynamic tab control. Open tabs live in m_tabItems, which is
''' rebound as the tab control's DataContext after every change, and each page receives the current
''' dark-theme flag and a reference back to this window. Log-in and the user interface launch go
''' through GetWelreZoService, which resolves the node, chooses a transport, stores the proxy in
''' m_OPCWCF, checks version and license, and runs security prompts and credential checks. Closing
''' passes through checkForSaves, which offers to apply or save each page before shutdown.
''' </summary>
Public Class MainWindow
    ''' <summary>
    ''' Backing list for the tab control's DataContext. It is a plain List, which raises no change
    ''' notifications, so every add or remove sets the DataContext to Nothing and back to force the
    ''' binding to re-read it. The open-or-select header lookups scan this list, not
    ''' tabDynamic.Items.
    ''' </summary>
    Private m_tabItems As List(Of TabItem)
    ''' <summary>
    ''' Compared against the selected tab in tabDynamic_SelectionChanged; when they match, a new tab
    ''' with the same header is created and selected in its place.
    ''' </summary>
    Private m_tabAdd As TabItem
    Private TabNumber As Integer = 0
    ''' <summary>
    ''' Counter that names new tabs tab0, tab1, tab2 and so on. It only grows, even when tabs are
    ''' deleted, so tab names stay unique and btnDelete_Click can find a tab by the name carried in
    ''' the button's CommandParameter.
    ''' </summary>
    Private m_TabCreateNumber As Integer = 0
    Public m_DefaultTabHeaderBrush As Brush
    Private m_NetworkNodesList As New ObservableCollection(Of String)
    ''' <summary>
    ''' Service proxy for the connected node, set by GetWelreZoService to either a TCP client or a
    ''' WCF channel. Every later request, including the user interface launch, goes through
    ''' whichever one was assigned last.
    ''' </summary>
    Private m_OPCWCF As IOPCWCF
    ''' <summary>
    ''' When True, a failed credential check in GetWelreZoService does not reopen the log-in dialog
    ''' for another try.
    ''' </summary>
    Friend m_DoNotShowLogIn As Boolean = False
    ''' <summary>
    ''' Builds the XAML-defined controls first and the tab list second; every section handler reads
    ''' that list. A failure is reported in a message box instead of being thrown out of the
    ''' constructor.
    ''' </summary>
    Public Sub New()

        Try
            InitializeComponent()
            m_tabItems = New List(Of TabItem)()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Any exception raised while closing is swallowed, so this menu item never shows an error of
    ''' its own.
    ''' </summary>
    Private Sub exit_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' MainWindow_Closing asks about unsaved changes and shuts the program down.
            Me.Close()

        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Opens the quick start window modeless, the same way MainWindow_ContentRendered does at
    ''' startup, and hands it this window as its parent.
    ''' </summary>
    Private Sub mnuConfigureQuickStart_Click(sender As Object, e As RoutedEventArgs)
        Dim QuickStartForm As New QuickStart
        QuickStartForm.Show()
        QuickStartForm.parentMainWindow = Me
        QuickStartForm.Focus()
    End Sub

    ''' <summary>
    ''' Each helper tool is a separate executable under the application's base directory, started
    ''' with Process.Start. If the file is missing or cannot run, the message box shows the full
    ''' path that was tried plus the exception text, which is the quickest way to see where the tool
    ''' is expected to be.
    ''' </summary>
    Private Sub mnuABAddressValidation_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "AB Validation\AB_Tag_Validation.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "AB Validation\AB_Tag_Validation.exe" & vbCrLf & ex.Message, "Cannot start AB Address Validation program", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the structure editor from its subfolder; a failure is reported with the attempted
    ''' path, as for every launcher here.
    ''' </summary>
    Private Sub mnuABStructureEditor_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "AB Offline\ABStructuredTagEditor.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "AB Offline\ABStructuredTagEditor.exe" & vbCrLf & ex.Message, "Cannot start AB Address Validation program", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the tag reader from the same subfolder as the structure editor, with the same
    ''' path-plus-message error report.
    ''' </summary>
    Private Sub mnuABTagReader_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "AB Offline\Rockwell Tag Reader.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "AB Offline\Rockwell Tag Reader.exe" & vbCrLf & ex.Message, "Cannot start AB Address Validation program", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the tag browser executable; mnuConfigureExcel_Click starts the same file, so both
    ''' menu entries open one tool.
    ''' </summary>
    Private Sub mnuExcelFENREVELTagBrowse_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "\FENREVEL Tag Browser\FENREVELTagBrowser.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "\FENREVEL Tag Browser\FENREVELTagBrowser.exe" & vbCrLf & ex.Message, "Cannot start Excel Tag Browser", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the certificate creation tool straight from the base directory rather than from a
    ''' subfolder.
    ''' </summary>
    Private Sub mnuCreatePFXCert_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "Create PFX Cert.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "Create PFX Cert.exe" & vbCrLf & ex.Message, "Cannot start AB Address Validation program", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the data buffer to CSV converter from the base directory.
    ''' </summary>
    Private Sub mnuDataBufferToCSV_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "DataBufferToCSV.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "DataBufferToCSV.exe" & vbCrLf & ex.Message, "Cannot start AB Address Validation program", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the sample client executable from the base directory.
    ''' </summary>
    Private Sub mnuOPCFoundationSampleClient_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "OpcDaSampleClient.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "OpcDaSampleClient.exe" & vbCrLf & ex.Message, "Cannot start AB Address Validation program", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the server discovery tool from its own subfolder.
    ''' </summary>
    Private Sub mnuOPCUADiscovery_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "OPCUADiscovery\DiscoverOPCUAServers.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "OPCUADiscovery\DiscoverOPCUAServers.exe" & vbCrLf & ex.Message, "Cannot start OPC UA Discovery program", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the report designer; mnuReportDesignerClassic_Click starts a different executable in
    ''' the same ReportDesigner folder.
    ''' </summary>
    Private Sub mnuReportDesigner_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "ReportDesigner\ReportDesigner.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "ReportDesigner\ReportDesigner.exe" & vbCrLf & ex.Message, "Cannot start AB Address Validation program", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Second report designer entry, same folder as the first, different executable.
    ''' </summary>
    Private Sub mnuReportDesignerClassic_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "ReportDesigner\C1ReportDesigner.2.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "ReportDesigner\C1ReportDesigner.2.exe" & vbCrLf & ex.Message, "Cannot start AB Address Validation program", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Opens or focuses the Tags page. Every configuration section follows this shape: scan
    ''' m_tabItems for a tab whose header equals the section title and select it if found, so each
    ''' title has at most one tab; otherwise create a tab through AddTabItem, select it, and fill it
    ''' with a stretching Grid holding a new PropertyForm whose ConfigurationType decides what the
    ''' form edits.
    ''' </summary>
    Friend Sub mnuConfigureTags_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                ' Header is an Object compared with a String through late binding; the Nothing
                ' check comes first, so a tab without a header is skipped rather than compared.
                If t.Header IsNot Nothing AndAlso t.Header = "Tags" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            ' AddTabItem appends the tab to m_tabItems and rebinds, so the tab is already part of
            ' the tab control when it is selected on the next line.
            Dim tab As TabItem = AddTabItem("Tags")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            ' Double.NaN is WPF's Auto size, so the Grid takes its size from the tab's content
            ' area instead of a fixed number.
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            ' The form's system error button opens or selects the shared System Errors tab through
            ' LaunchSystemErrors.
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.Tags
            ' The page takes the window's theme at creation; later theme switches reach it through
            ' UpdatStyle, which walks every open tab.
            pf.DarkTheme = m_DarkTheme
            ' The back reference lets the page call into this window, for example to open other
            ' tabs.
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try


    End Sub
    ''' <summary>
    ''' Same open-or-select pattern for the Drivers section; a second click only reselects the
    ''' existing Drivers tab.
    ''' </summary>
    Friend Sub mnuConfigureDrivers_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Drivers" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Drivers")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.Drivers
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Opens a node's web user interface in the default browser. The user picks a node,
    ''' GetWelreZoService connects without showing a log-in, the engine is asked through protobuf
    ''' command 405 whether it serves HTTPS and on which port, and a URL is built from the node's
    ''' host name and that port.
    ''' </summary>
    Friend Sub mnuConfigureUserInterface_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim w As New dlgNetworkSelect
            w.Owner = Me
            w.WindowStartupLocation = WindowStartupLocation.CenterOwner
            ' Dropdown entries are the saved nodes with duplicates dropped, in first-seen order;
            ' an empty saved list still offers localhost, so the dropdown is never empty.
            Dim nl As New ObservableCollection(Of String)
            For Each Node In Settings_NodeList
                If Not nl.Contains(Node) Then
                    nl.Add(Node)
                End If
            Next
            If nl.Count < 1 Then
                nl.Add("localhost")
            End If
            w.cbNetworkNode.ItemsSource = nl
            ' The box is prefilled with the last node used, or localhost when none has been saved.
            Dim lastNodeSelected = Settings_LastSelectedNodeForAutoSelect
            If lastNodeSelected = "" Then
                lastNodeSelected = "localhost"
            End If
            w.cbNetworkNode.Text = lastNodeSelected
            ' ShowDialog returns a nullable Boolean; .Value is False when the dialog is closed
            ' without confirming, which ends the handler without connecting.
            If w.ShowDialog.Value Then

                ' The final False keeps GetWelreZoService from showing its log-in dialog here; it
                ' still shows its own error forms, and a False result ends with the not-online
                ' message.
                If Not GetWelreZoService(w.cbNetworkNode.Text, True, False, "", "", False) Then
                    MessageBox.Show(w.cbNetworkNode.Text & " is not online.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    ' The browser page is reached only on engines that use protobuf and report
                    ' version 313 or newer; for example, 312 with protobuf enabled still gets the
                    ' update message.
                    If Not m_OPCWCF.UseProtobuf OrElse Not m_OPCWCF.FENREVELVersion >= 313 Then
                        MessageBox.Show("Update " & OEM_Engine_Service & " to latest version using Update Version button under Configure-License", "Version Update Required", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If

                End If
                ' Stored credentials for the chosen node are sent along with the request.
                Dim nu As ClassUserAndPassword = GetNetworkUserAndPassword(w.cbNetworkNode.Text)

                ' The command argument is the integer 1, serialized on its own with protobuf and
                ' then carried as the packet's DataAsBytes.
                Dim CommandInfoPB As Integer = 1
                Dim msCommandInfoPB As New MemoryStream
                ProtoBuf.Serializer.Serialize(Of Integer)(msCommandInfoPB, CommandInfoPB)
                Dim DataBytesPB As Byte() = msCommandInfoPB.ToArray

                Dim msSendDataPB As New MemoryStream
                ' Packet header: plugin version V1_MainFENREVELPlugin and command number 405; the
                ' whole packet is serialized again before it is sent.
                Dim FENREVELPacketPB As New FENREVELPacket
                FENREVELPacketPB.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                FENREVELPacketPB.CommandNumber = 405
                ' https host and port
                FENREVELPacketPB.DataAsBytes = DataBytesPB
                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(msSendDataPB, FENREVELPacketPB)
                Dim SendDataPB As Byte() = msSendDataPB.ToArray

                ' The reply is a protobuf array of FENREVEL_Value: element 0 holds the HTTPS flag
                ' and element 1 the port. A shorter reply throws and lands in the Catch below.
                Dim FENREVELPacketReturnPB As Byte() = m_OPCWCF.SecureFENREVELProtobuf(SendDataPB, nu.User, nu.PasswordEncrypted, False)

                Dim FENREVEL_Value_Arr As FENREVEL_Value() = ProtoBuf.Serializer.Deserialize(Of FENREVEL_Value())(New IO.MemoryStream(FENREVELPacketReturnPB))
                Dim UseHttps As Boolean = FENREVEL_Value_Arr(0).GetValue
                Dim HttpsPort As Integer = FENREVEL_Value_Arr(1).GetValue
                lastNodeSelected = w.cbNetworkNode.Text
                ' A port suffix on the node ("host:58727") is dropped, as the log-in keys drop it; the
                ' page is served on the port the engine reports.
                If lastNodeSelected.Contains(":") Then lastNodeSelected = lastNodeSelected.Remove(lastNodeSelected.IndexOf(":"))
                Dim url As String
                If UseHttps Then
                    url = "https://" & lastNodeSelected & ":" & HttpsPort.ToString & "/app/uiengine"
                Else
                    url = "http://" & lastNodeSelected & ":" & HttpsPort.ToString & "/app/uiengine"
                End If
                ' Process.Start with a URL hands it to the shell, which opens the default browser.
                System.Diagnostics.Process.Start(url)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub


    ''' <summary>
    ''' Data Logging section, same open-or-select pattern.
    ''' </summary>
    Friend Sub mnuConfigureDataLogging_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Data Logging" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Data Logging")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.DataLogging
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Alarm Logging section; the tab title and ConfigurationType are the only differences from the
    ''' other section handlers.
    ''' </summary>
    Friend Sub mnuConfigureAlarmLogging_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Alarm Logging" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Alarm Logging")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.AlarmLogging
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Alarm Notification section, same pattern.
    ''' </summary>
    Friend Sub mnuConfigureAlarmNotification_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Alarm Notification" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Alarm Notification")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.AlarmNotification
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Alarm and Events section. Its tab is titled Alarm and Events, while checkForSaves names it
    ''' Alarms and Events in its prompts.
    ''' </summary>
    Private Sub mnuConfigureAlarmAndEvents_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Alarm and Events" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Alarm and Events")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.AlarmAndEvents
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Reports section, same pattern.
    ''' </summary>
    Friend Sub mnuConfigureReports_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Reports" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Reports")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.Reports
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Recipe section; the tab title is Recipes, plural, and the lookup above must use that exact
    ''' text to find the tab again.
    ''' </summary>
    Friend Sub mnuConfigureRecipe_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Recipes" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Recipes")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.Recipe
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Data Route section, same pattern.
    ''' </summary>
    Friend Sub mnuConfigureDataRoute_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Data Route" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Data Route")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.DataRoute
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the same tag browser as mnuExcelFENREVELTagBrowse_Click, with the same error message.
    ''' </summary>
    Friend Sub mnuConfigureExcel_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim p As System.Diagnostics.Process
            p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "\FENREVEL Tag Browser\FENREVELTagBrowser.exe")
        Catch ex As Exception
            MessageBox.Show(AppDomain.CurrentDomain.BaseDirectory & "\FENREVEL Tag Browser\FENREVELTagBrowser.exe" & vbCrLf & ex.Message, "Cannot start Excel Tag Browser", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Live data cloud section; its tab title is the short form LDC.
    ''' </summary>
    Private Sub mnuConfigureLiveDataCloud_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "LDC" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("LDC")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.LiveDataCloud
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' UDP broadcast section; ConfigType.UDPBraodcast is used with its spelling as declared.
    ''' </summary>
    Private Sub mnuConfigureUDPBroadcast_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "UDP Broadcast" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("UDP Broadcast")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.UDPBraodcast
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' UDP receive section, same pattern.
    ''' </summary>
    Private Sub mnuConfigureUDPReceive_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "UDP Receive" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("UDP Receive")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.UDPReceive
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Security section. GetWelreZoService also calls this with Nothing arguments to send the user
    ''' to Security after a security warning; the sender and event arguments are never read, so that
    ''' works the same as a menu click.
    ''' </summary>
    Friend Sub mnuConfigureSecurity_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Security" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Security")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.Security
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Entry used by GetWelreZoService when an admin user must be created: opens the Users tab
    ''' without a log-in prompt and with the given node preselected.
    ''' </summary>
    Friend Sub LaunchConfigUsers(NetworkNode As String, ByVal RemoteSCADAHost As String)
        configUsers(True, NetworkNode, RemoteSCADAHost)
    End Sub
    ''' <summary>
    ''' Menu entry for the Users tab: log-in prompt kept, no node preselected.
    ''' </summary>
    Friend Sub mnuConfigureUsers_Click(sender As Object, e As RoutedEventArgs)
        configUsers(False, "", "")
    End Sub
    ''' <summary>
    ''' Shared body for both Users entries. If a Users tab already exists it is only selected, so
    ''' the skipLogIn flag and the node passed in are ignored in that case.
    ''' </summary>
    Private Sub configUsers(skipLogIn As Boolean, NetworkNodeName As String, ByVal RemoteSCADAHost As String)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Users" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Users")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            ' Set before the page is added to the Grid and the tab, unlike the node preselection
            ' further down.
            pf.m_DoNotShowLogIn = skipLogIn
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.Users
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g

            ' Only the log-in-skipping path preselects a node; PreSelectNode is set last, after
            ' the node and remote host names it refers to.
            If skipLogIn Then
                pf.m_SelectedNetworkNode = NetworkNodeName
                pf.m_RemoteSCADAHostNameSelected = RemoteSCADAHost
                pf.PreSelectNode = True
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Options section, same pattern.
    ''' </summary>
    Friend Sub mnuConfigureOptions_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Options" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Options")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.Options
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' System Status section, same pattern.
    ''' </summary>
    Private Sub mnuConfigureSystemStatus_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "System Status" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("System Status")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.SystemStatus
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' System Errors from the menu. Unlike the other sections, the page's own system error button
    ''' is not wired to LaunchSystemErrors, and no node is preselected.
    ''' </summary>
    Private Sub mnuConfigureSystemErrors_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "System Errors" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("System Errors")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            pf.ConfigurationType = PropertyForm.ConfigType.SystemErrors
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Handler for the system error buttons on other pages. It shares the System Errors title with
    ''' the menu entry, so whichever creates the tab first wins and later calls only select it. A
    ''' tab created here is preselected with the stored node, remote host and license-host choice.
    ''' </summary>
    Friend Sub LaunchSystemErrors(sender As Object, e As EventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "System Errors" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("System Errors")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            pf.ConfigurationType = PropertyForm.ConfigType.SystemErrors
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
            ' These three values come from state kept outside this class; PreSelectNode is set
            ' after them.
            pf.m_SelectedNetworkNode = LastSelectedNetworkNodeForSystemErrors
            pf.m_RemoteSCADAHostNameSelected = LastRemoteSCADAHostNameSelectedForSystemErrors
            pf.SetAsLicenseHost = LastSelectedAsLicenseHost
            pf.PreSelectNode = True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' License section, same pattern.
    ''' </summary>
    Friend Sub mnuConfigureLicense_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "License" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("License")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.ConfigurationType = PropertyForm.ConfigType.License
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Container host license section. SetAsLicenseHost is set True before ConfigurationType, and
    ''' the tab is titled Container License while checkForSaves calls it Container Host License.
    ''' </summary>
    Private Sub mnuConfigureContainerLicense_Click(sender As Object, e As RoutedEventArgs)
        Try
            For i As Integer = 0 To m_tabItems.Count - 1
                Dim t As TabItem = m_tabItems(i)
                If t.Header IsNot Nothing AndAlso t.Header = "Container License" Then
                    t.IsSelected = True
                    Exit Sub
                End If
            Next

            Dim tab As TabItem = AddTabItem("Container License")
            tabDynamic.SelectedItem = tab
            Dim g As New Grid
            g.VerticalAlignment = VerticalAlignment.Stretch
            g.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            g.Height = Double.NaN
            g.Width = Double.NaN

            Dim pf As New PropertyForm
            AddHandler pf.btnShapeSystemError.Click, AddressOf LaunchSystemErrors
            pf.SetAsLicenseHost = True
            pf.ConfigurationType = PropertyForm.ConfigType.ContainerHostLicense
            pf.DarkTheme = m_DarkTheme
            pf.parentMainWindow = Me
            g.Children.Add(pf)
            tab.Content = g
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a tab with the given header, names it tab plus the running counter (the third tab
    ''' created is tab2), applies the TabHeader data template from the tab control's resources,
    ''' appends it to m_tabItems and rebinds. If anything throws, the error is shown and the
    ''' function falls through and returns Nothing.
    ''' </summary>
    Private Function AddTabItem(TabHeader As Object) As TabItem
        Try
            ' Unbinding first and binding the same list again after the add forces the tab control
            ' to pick up the new item, since a List sends no notifications.
            Me.tabDynamic.DataContext = Nothing
            Dim tab As TabItem = New TabItem()
            tab.Header = TabHeader
            ' The name is what the tab's delete button passes back in its CommandParameter, so it
            ' must be unique.
            tab.Name = (String.Format("tab{0}", m_TabCreateNumber))

            ' FindResource throws when the TabHeader key is missing, which goes to the Catch;
            ' TryCast gives Nothing when the resource exists but is not a DataTemplate.
            tab.HeaderTemplate = TryCast(Me.tabDynamic.FindResource("TabHeader"), DataTemplate)
            m_tabItems.Add(tab)
            'Rebind to tabitems
            Me.tabDynamic.DataContext = m_tabItems
            ' Incremented only after a successful add, so a failed call does not use up a number.
            m_TabCreateNumber += 1
            Return tab
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Function

    ''' <summary>
    ''' Reacts only when the selection becomes the tab held in m_tabAdd; any other selection, or a
    ''' selection that is not a TabItem, is ignored.
    ''' </summary>
    Private Sub tabDynamic_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            Dim tbSelected As TabItem = TryCast(Me.tabDynamic.SelectedItem, TabItem)
            If tbSelected Is Nothing Then
                Return
            End If
            If tbSelected.Equals(m_tabAdd) Then
                ' AddTabItem unbinds and rebinds by itself; this outer pair repeats that around
                ' the call.
                Me.tabDynamic.DataContext = Nothing
                Dim tab As TabItem = Me.AddTabItem(tbSelected.Header)
                Me.tabDynamic.DataContext = m_tabItems
                'Active this tab
                Me.tabDynamic.SelectedItem = tab
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Close button of a tab header. The button's CommandParameter carries the tab's Name; the tab
    ''' is found among the tab control's items, removed from m_tabItems, the selection repaired, and
    ''' each PropertyForm on the removed page is told to close.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' TryCast yields Nothing for a sender that is not a Button, and the member access then
            ' throws into the outer Catch.
            Dim TabName As String = TryCast(sender, Button).CommandParameter.ToString()
            ' get selected item
            Dim TabItem As TabItem
            Try
                ' SingleOrDefault returns Nothing for no match and throws for more than one; that
                ' throw, or an item that is not a TabItem, ends the handler silently through the
                ' inner Catch.
                TabItem = (From x In tabDynamic.Items.Cast(Of TabItem)() Where x.Name.Equals(TabName)).SingleOrDefault()
            Catch ex As Exception
                Exit Sub
            End Try
            If TabItem IsNot Nothing Then
                Dim tbSelected As TabItem = TryCast(Me.tabDynamic.SelectedItem, TabItem)
                Me.tabDynamic.DataContext = Nothing
                m_tabItems.Remove(TabItem)
                Me.tabDynamic.DataContext = m_tabItems
                ' Selection after removal: the previously selected tab stays selected unless it
                ' was the one removed or nothing was selected, in which case the first remaining
                ' tab is chosen. With tabs A, B, C and B selected, closing B selects A and closing
                ' C keeps B. With no tabs left the selection is not touched.
                If m_tabItems.Count > 0 Then
                    If tbSelected Is Nothing OrElse tbSelected.Equals(TabItem) Then
                        tbSelected = m_tabItems(0)
                    End If
                    Me.tabDynamic.SelectedItem = tbSelected
                End If
                ' Pages are notified only after the tab has left the list; Content is expected to
                ' be the Grid built by the section handlers, and any other content skips the
                ' notification.
                Dim PageGrid As Grid = TryCast(TabItem.Content, Grid)
                If PageGrid IsNot Nothing Then
                    For Each Page As PropertyForm In PageGrid.Children.OfType(Of PropertyForm)()
                        Page.CloseIfTabRemoved()
                    Next
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Take any descendant of DependencyObject and
    ''' extract all child objects of a given child type
    ''' </summary>
    Public Shared Iterator Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As IEnumerable(Of T)
        ' Depth-first, pre-order walk of the visual tree: children are visited in index order, and
        ' each matching child is yielded before any match inside it. A Nothing root yields an
        ' empty sequence.
        If depObj IsNot Nothing Then
            Dim i As Integer = 0
            Try
                For i = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                    Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
                    If child IsNot Nothing AndAlso TypeOf child Is T Then
                        Yield DirectCast(child, T)
                    End If
                    ' Recursion creates one nested iterator per tree level, so each item yielded
                    ' deep in the tree passes up through every level above it.
                    For Each childrenOfChild As T In FindVisualChildren(Of T)(child)
                        Yield childrenOfChild
                    Next
                Next
                Exit Function
            Catch ex As Exception
                ' An exception during the walk is shown in a message box and ends the sequence
                ' early instead of reaching the caller.
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If
    End Function


    ''' <summary>
    ''' Delegates to LogIn, which other code can also call directly.
    ''' </summary>
    Private Sub btnLogin_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        LogIn()
    End Sub
    ''' <summary>
    ''' Toggles between logging in and logging off based on the label text. Logging in shows the
    ''' node and credential dialog, then hands the chosen node and the typed user and password to
    ''' SelectNetworkNode, which connects, verifies and remembers the choice. Logging off resets the
    ''' label and calls LogOff.
    ''' </summary>
    Friend Sub LogIn()
        Try
            ' The label text doubles as the state: exactly Log In means logged off; a successful
            ' log-in in GetWelreZoService changes it to Log Off followed by the name.
            If lblLogin.Content = "Log In" Then
                Dim w As New dlgLogin
                w.Owner = Me
                w.WindowStartupLocation = WindowStartupLocation.CenterOwner
                ' Same node list rule as the user interface launch: saved nodes without
                ' duplicates, localhost when the list is empty.
                Dim nl As New ObservableCollection(Of String)
                For Each Node In Settings_NodeList
                    If Not nl.Contains(Node) Then
                        nl.Add(Node)
                    End If
                Next
                If nl.Count < 1 Then
                    nl.Add("localhost")
                End If
                w.cbNetworkNode.ItemsSource = nl
                Dim lastNodeLogedOn = Settings_LastSelectedNodeForAutoSelect
                If lastNodeLogedOn = "" Then
                    lastNodeLogedOn = "localhost"
                End If
                w.cbNetworkNode.Text = lastNodeLogedOn
                Dim LoginSuccess As Boolean = False
                Dim User As String = ""
                Dim Password As String = ""
                ' A confirmed dialog only means the user pressed OK; LoginSuccess then asks
                ' GetWelreZoService to verify the typed credentials rather than prompt again.
                ' Cancel leaves everything unchanged.
                If w.ShowDialog.Value Then
                    LoginSuccess = True
                    User = w.tbUser.Text
                    Password = w.tbPassword.Password
                Else

                    Exit Sub
                End If
                ' The node is read after the dialog closes, so a node typed by hand instead of
                ' picked from the list is used as typed.
                lastNodeLogedOn = w.cbNetworkNode.Text

                SelectNetworkNode(lastNodeLogedOn, LoginSuccess, User, Password)

            Else
                ' The label is reset before LogOff runs, so the button reads Log In even if LogOff
                ' throws; that error is then shown under the LogIn Error caption.
                lblLogin.Content = "Log In"
                LogOff()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "LogIn Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Connects to a node and, only if that succeeds, stores it as both the auto-select node and
    ''' the tag browse node. Settings are saved only when at least one of the two stored values
    ''' changed: with both saved as localhost, choosing localhost again saves nothing, while
    ''' choosing plant1 saves once.
    ''' </summary>
    Private Sub SelectNetworkNode(ByVal networkNodeToCheck As String, ByVal VerifyLogInUser As Boolean, ByVal UserToVerify As String, ByVal PasswordToVerify As String)
        Try
            ' An empty node falls back to localhost, matching the dialogs' default.
            If networkNodeToCheck = "" Then networkNodeToCheck = "localhost"
            ' ShowLogIn is True here, so the log-in loop in GetWelreZoService runs; a False result
            ' means it already showed its own error or warning, so nothing more is shown.
            If Not GetWelreZoService(networkNodeToCheck, True, VerifyLogInUser, UserToVerify, PasswordToVerify, True) Then Exit Sub
            Dim ChangeNetworkNodeSetting As Boolean = False
            If Settings_LastSelectedNodeForAutoSelect <> networkNodeToCheck Then ChangeNetworkNodeSetting = True
            If Settings_LastSelectedBrowseTagNode <> networkNodeToCheck Then ChangeNetworkNodeSetting = True
            Settings_LastSelectedNodeForAutoSelect = networkNodeToCheck
            Settings_LastSelectedBrowseTagNode = networkNodeToCheck

            If ChangeNetworkNodeSetting Then
                SaveSettings()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Select Network Node Error", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try

    End Sub

    ''' <summary>
    ''' Connects to a network node and decides whether the session may proceed. Steps run in order:
    ''' parse host and optional port, require an IPv4 address, pick a transport with
    ''' CheckPreferredNetwork and set m_OPCWCF, read version, runtime and license strings, reject
    ''' old engines, handle security or maintenance messages and verify the user, then show license
    ''' warnings. Returns True only on reaching the end; each failure path shows its own dialog
    ''' first and returns False.
    ''' </summary>
    Private Function GetWelreZoService(ByVal NetworkNode As String, ByVal ForceConnect As Boolean, ByVal VerifyLogInUser As Boolean, ByVal UserToVerify As String, PasswordToVerify As String, ByVal ShowLogIn As Boolean) As Boolean
        Dim ServerName As String
        Dim DefaultBackupPort As Integer
        Dim PrimaryPort As Integer
        Dim version As Integer
        Dim runtime As Boolean
        Dim LicenseString As String
        Dim RemoteVersion As Boolean
        Dim MtcExpirationString As String = ""
        Try
            Dim CheckPreferredNetCode As Integer
            Try
                ' Default ports are 58727 for the primary connection and 58737 for the backup;
                ' only the primary can be overridden from the node text, the backup always stays
                ' 58737.
                DefaultBackupPort = 58737
                PrimaryPort = 58727
                Dim BackupPort As Integer = DefaultBackupPort ' Set Default Value
                ServerName = NetworkNode
                Dim Index As Integer
                'Split an optional port number off the node name
                Index = NetworkNode.LastIndexOf(":")
                ' Worked examples: plant1 keeps both defaults; plant1:59000 gives server plant1
                ' and primary port 59000; plant1:59000:59001 gives server plant1 and port 59000,
                ' since a second colon makes the middle part the port; plant1:abc leaves port
                ' 58727 because the conversion failure is ignored.
                If Index > -1 Then
                    Dim PortStr As String
                    PortStr = NetworkNode.Remove(0, Index + 1)
                    ServerName = NetworkNode.Remove(Index)
                    Index = ServerName.LastIndexOf(":")
                    If Index > -1 Then
                        PortStr = ServerName.Remove(0, Index + 1)
                        ServerName = ServerName.Remove(Index)
                    End If
                    Try
                        PrimaryPort = System.Convert.ToInt32(PortStr)
                    Catch

                    End Try
                End If

                ' GetHostAddresses throws for an unknown host, which lands in the connection Catch
                ' and shows the service connection error form.
                Dim ips = System.Net.Dns.GetHostAddresses(ServerName)
                Dim ipv4Exists As Boolean = False
                For Each ip In ips
                    If ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                        ipv4Exists = True
                        Exit For
                    End If
                Next
                ' Only IPv4 is accepted; a host that resolves to IPv6 addresses alone is refused
                ' here with its own message.
                If Not ipv4Exists Then
                    MessageBox.Show("V4 IP Address Not Found", "Connect to " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If

                ' The final False asks for the normal preference check; the retry path further
                ' down calls it again with True after the first version query fails on plain TCP.
                CheckPreferredNetCode = CheckPreferredNetwork(ServerName, PrimaryPort, BackupPort, False)
                Select Case CheckPreferredNetCode
                    Case ENextConnectionType.NextConnectionType_TryNone ' Window service not running or networking not enabled.
                        Dim FormServiceFail As Window = New FormServiceConnectError
                        FormServiceFail.Owner = Me
                        FormServiceFail.WindowStartupLocation = WindowStartupLocation.CenterOwner
                        FormServiceFail.ShowDialog()
                        Return False
                    Case ENextConnectionType.NextConnectionType_UseTCP

                        ' The TCP client connects to the primary port and becomes m_OPCWCF; a
                        ' second client is also connected to the same port.
                        Dim tcpClient As OASTCP.OASTCPClient = New OASTCP.OASTCPClient
                        tcpClient.Connect(ServerName, PrimaryPort)
                        m_OPCWCF = tcpClient
                        Dim secondClient As OASTCP.OASTCPClient = New OASTCP.OASTCPClient
                        secondClient.Connect(ServerName, PrimaryPort)
                    ' Backup selection connects the same way, but on the backup port 58737.
                    Case ENextConnectionType.NextConnectionType_UseBackup
                        Dim tcpClient As OASTCP.OASTCPClient = New OASTCP.OASTCPClient
                        tcpClient.Connect(ServerName, BackupPort)
                        m_OPCWCF = tcpClient
                        Dim secondClient As OASTCP.OASTCPClient = New OASTCP.OASTCPClient
                        secondClient.Connect(ServerName, BackupPort)
                    Case ENextConnectionType.NextConnectionType_UseWCF ' Net.tcp

                        Dim HttpHostString As String = ServerName & ":58724"
                        Dim baseAddress As String = "net.tcp://" & HttpHostString & "/WelreZoService/OPCWCF/"
                        Dim factoryAddress As New System.ServiceModel.EndpointAddress(New Uri(baseAddress), New System.ServiceModel.Channels.AddressHeader() {})
                        Dim binaryTCP As New System.ServiceModel.NetTcpBinding
                        ' Security mode None plus Int32.MaxValue for the message size and the
                        ' reader quotas keep large replies from hitting WCF's size limits; the
                        ' quotas are assigned through reflection on the ReaderQuotas property.
                        binaryTCP.Security.Mode = SecurityMode.None
                        binaryTCP.MaxReceivedMessageSize = System.Int32.MaxValue
                        Dim quotas As New System.Xml.XmlDictionaryReaderQuotas()
                        quotas.MaxArrayLength = System.Int32.MaxValue
                        quotas.MaxBytesPerRead = System.Int32.MaxValue
                        quotas.MaxDepth = System.Int32.MaxValue
                        binaryTCP.GetType().GetProperty("ReaderQuotas").SetValue(binaryTCP, quotas, Nothing)
                        binaryTCP.Security.Mode = SecurityMode.None

                        Dim Factory = New System.ServiceModel.ChannelFactory(Of IOPCWCF)(binaryTCP, factoryAddress)
                        m_OPCWCF = Factory.CreateChannel
                        ' The one-hour operation timeout (a TimeSpan of 1 hour, 0 minutes, 0
                        ' seconds) is applied only when the factory reports Opened; otherwise it
                        ' is left as it is.
                        If Factory.State = ServiceModel.CommunicationState.Opened Then
                            DirectCast(m_OPCWCF, ServiceModel.IContextChannel).OperationTimeout = New TimeSpan(1, 0, 0)
                        End If
                        Dim secondFactory As System.ServiceModel.ChannelFactory(Of IOPCWCF) = New System.ServiceModel.ChannelFactory(Of IOPCWCF)(binaryTCP, factoryAddress)
                End Select
            Catch

                ' Any failure while resolving or connecting is reported with the same service
                ' connection error form as the TryNone case.
                Dim FormServiceFail As Window = New FormServiceConnectError
                FormServiceFail.Owner = Me
                FormServiceFail.WindowStartupLocation = WindowStartupLocation.CenterOwner
                FormServiceFail.ShowDialog()
                Return False
            End Try

            Try

                ' Version query, first try: protobuf command 319 with packet version 1 and no
                ' data. A reply with Version below 1, or any exception, sets
                ' RequestIPPacketProtobuf and switches to the older object-array request below.
                Dim RequestIPPacketProtobuf As Boolean = False
                Try
                    Dim CommandInfo As New MemoryStream
                    Dim FENREVELPacket As New FENREVELPacket
                    FENREVELPacket.Version = 1
                    FENREVELPacket.CommandNumber = 319 '   Get_Version_And_License

                    ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(CommandInfo, FENREVELPacket)
                    Dim DataBytes As Byte() = CommandInfo.ToArray

                    ' Credentials for the node come from the stored network users and are passed
                    ' beside the packet.
                    Dim nu As ClassUserAndPassword = GetNetworkUserAndPassword(NetworkNode)

                    Dim FENREVELPacketReturn As Byte() = m_OPCWCF.SecureFENREVELProtobuf(DataBytes, nu.User, nu.PasswordEncrypted, False)
                    Dim VersionRuntimeLicense As Version_Runtime_License = ProtoBuf.Serializer.Deserialize(Of Version_Runtime_License)(New System.IO.MemoryStream(FENREVELPacketReturn))

                    If VersionRuntimeLicense.Version < 1 Then
                        RequestIPPacketProtobuf = True
                    Else
                        ' The protobuf reply always carries the maintenance string, so no version
                        ' gate is needed here, unlike the older request.
                        version = VersionRuntimeLicense.Version
                        runtime = VersionRuntimeLicense.Runtime
                        LicenseString = VersionRuntimeLicense.LicenseString
                        MtcExpirationString = VersionRuntimeLicense.MtcExpirationString
                    End If
                Catch ex As Exception
                    RequestIPPacketProtobuf = True
                End Try
                If RequestIPPacketProtobuf Then
                    Try
                        ' *************************************************************
                        ' Get Version and License
                        ' *************************************************************
                        '
                        Dim ObjectToSend As Object() = {1, "GetVersionInRuntimeAndLicenseString", New Object() {6}}
                        ' Older request: an object array holding 1, the method name and an
                        ' argument array with 6, converted to bytes by ClassByteConvert and sent
                        ' through SecureWelreZo. The reply holds version, runtime flag and license
                        ' string, plus the maintenance string only from version 186 on; with
                        ' version 185 element 3 is not read.
                        Dim ObjectReturned As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(ObjectToSend)))
                        version = ObjectReturned(0)
                        runtime = ObjectReturned(1)
                        LicenseString = ObjectReturned(2)
                        If version >= 186 Then
                            MtcExpirationString = ObjectReturned(3)
                        End If

                    Catch ex As Exception
                        ' Http - Switch to Tcp

                        If CheckPreferredNetCode = ENextConnectionType.NextConnectionType_UseTCP Then
                            ' Retry path, taken only when the first choice was plain TCP: the node
                            ' is parsed again exactly as above and CheckPreferredNetwork is called
                            ' with True. Only a backup result leads to a new connection on port
                            ' 58737 and a repeat of command 319; any other result leaves version
                            ' unread, so the version check below refuses the node.
                            DefaultBackupPort = 58737
                            PrimaryPort = 58727
                            Dim BackupPort As Integer = DefaultBackupPort ' Set Default Value
                            ServerName = NetworkNode
                            Dim Index As Integer
                            'Split an optional port number off the node name
                            Index = NetworkNode.LastIndexOf(":")
                            If Index > -1 Then
                                Dim PortStr As String
                                PortStr = NetworkNode.Remove(0, Index + 1)
                                ServerName = NetworkNode.Remove(Index)
                                Index = ServerName.LastIndexOf(":")
                                If Index > -1 Then
                                    PortStr = ServerName.Remove(0, Index + 1)
                                    ServerName = ServerName.Remove(Index)
                                End If
                                Try
                                    PrimaryPort = System.Convert.ToInt32(PortStr)
                                Catch

                                End Try
                            End If

                            CheckPreferredNetCode = CheckPreferredNetwork(ServerName, PrimaryPort, BackupPort, True)
                            If CheckPreferredNetCode = ENextConnectionType.NextConnectionType_UseBackup Then
                                Dim tcpClient As OASTCP.OASTCPClient = New OASTCP.OASTCPClient
                                tcpClient.Connect(ServerName, BackupPort)
                                m_OPCWCF = tcpClient
                                Dim secondClient As OASTCP.OASTCPClient = New OASTCP.OASTCPClient
                                secondClient.Connect(ServerName, BackupPort)

                                Dim CommandInfo As New MemoryStream
                                Dim FENREVELPacket As New FENREVELPacket
                                FENREVELPacket.Version = 1
                                FENREVELPacket.CommandNumber = 319 '   Get_Version_And_License

                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(CommandInfo, FENREVELPacket)
                                Dim DataBytes As Byte() = CommandInfo.ToArray

                                Dim nu As ClassUserAndPassword = GetNetworkUserAndPassword(NetworkNode)

                                Dim FENREVELPacketReturn As Byte() = m_OPCWCF.SecureFENREVELProtobuf(DataBytes, nu.User, nu.PasswordEncrypted, False)
                                Dim VersionRuntimeLicense As Version_Runtime_License = ProtoBuf.Serializer.Deserialize(Of Version_Runtime_License)(New System.IO.MemoryStream(FENREVELPacketReturn))

                                If VersionRuntimeLicense.Version < 1 Then
                                    RequestIPPacketProtobuf = True
                                Else
                                    version = VersionRuntimeLicense.Version
                                    runtime = VersionRuntimeLicense.Runtime
                                    LicenseString = VersionRuntimeLicense.LicenseString
                                    MtcExpirationString = VersionRuntimeLicense.MtcExpirationString
                                End If
                            End If

                        End If

                    End Try
                End If
                ' Minimum engine version is 259; for example 258 gets the update message and
                ' False. A version that was never read stays 0 and also fails here.
                If version < 259 Then '  must have a version 2.59 or newer
                    MessageBox.Show("Update " & OEM_Engine_Service, OEM_Engine_Service & " Version Too Old", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                End If
                ' Versions 259 to 264 get one more check: a GetVersion request whose reply, when
                ' it has a second element, tells whether the engine is the remote kind; True is
                ' refused. A one-element reply counts as False and passes.
                If version < 265 Then
                    'Verify it's not the old Windows Service ( we removed the old windows service in V265))

                    Dim ObjectToSend As Object() = {1, "GetVersion", New Object() {6}}
                    Dim ObjectReturned As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(ObjectToSend)))
                    If ObjectReturned.GetLength(0) > 1 Then
                        RemoteVersion = ObjectReturned(1)
                    Else
                        RemoteVersion = False

                    End If
                    If RemoteVersion = True Then
                        MessageBox.Show("Update " & OEM_Engine_Service, OEM_Engine_Service & " Version Too Old", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End If
                End If
                ' From here on the engine's maintenance string drives the dialogs. The first block
                ' runs only when a log-in is due; the second runs for any non-empty maintenance
                ' string, including after a successful log-in.
                If version >= 186 Then

                    ' A log-in is due when the node has no stored network user or the caller asked
                    ' to verify typed credentials, and the engine is version 302 or newer using
                    ' protobuf. Or evaluates CheckForNetworkUser even when VerifyLogInUser is
                    ' True, and the right-hand group is evaluated only when the left is True.
                    If ((Not CheckForNetworkUser(NetworkNode)) Or VerifyLogInUser) AndAlso (version >= 302 And m_OPCWCF.UseProtobuf = True) Then
                        If MtcExpirationString <> "" Then
                            ' Four security messages are recognised by prefix: run AdminCreate,
                            ' create an admin group and user, create an admin user, or disable the
                            ' default group. Each uses the security view of the maintenance form
                            ' with its maintenance part hidden.
                            If MtcExpirationString.StartsWith("Run AdminCreate") Or MtcExpirationString.StartsWith("Create an Admin Security Group and User.") Or MtcExpirationString.StartsWith("Create an Admin User.") Or MtcExpirationString.StartsWith("Disable the Default Security Group.") Then
                                Dim FormSecurityWarning As Window = New FormMaintenanceExpiration
                                DirectCast(FormSecurityWarning, FormMaintenanceExpiration).ViewSecurity.Visibility = Windows.Visibility.Visible
                                DirectCast(FormSecurityWarning, FormMaintenanceExpiration).Mtc.Visibility = Windows.Visibility.Collapsed
                                DirectCast(FormSecurityWarning, FormMaintenanceExpiration).Security.Visibility = Windows.Visibility.Visible
                                FormSecurityWarning.Title = "Security Warning"
                                If MtcExpirationString.StartsWith("Run AdminCreate") Then
                                    ' Run AdminCreate on Selected node.
                                    Try
                                        ' ToLower lets localhost match in any letter case; the IP
                                        ' comparison is exact.
                                        If NetworkNode.ToLower = "localhost" Or NetworkNode = "127.0.0.1" Then
                                            Try
                                                Dim p As System.Diagnostics.Process
                                                p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "FENREVEL Engine\AdminCreate.exe")
                                            Catch ex As Exception
                                            End Try

                                        Else
                                            Dim FormSecurityWarningExpired As Window = New FormMaintenanceExpiration
                                            FormSecurityWarningExpired.Owner = Me
                                            FormSecurityWarningExpired.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                            DirectCast(FormSecurityWarningExpired, FormMaintenanceExpiration).ViewSecurity.Visibility = Windows.Visibility.Visible
                                            DirectCast(FormSecurityWarningExpired, FormMaintenanceExpiration).Mtc.Visibility = Windows.Visibility.Collapsed
                                            DirectCast(FormSecurityWarningExpired, FormMaintenanceExpiration).Security.Visibility = Windows.Visibility.Visible
                                            FormSecurityWarningExpired.Title = "Security Warning"
                                            DirectCast(FormSecurityWarningExpired, FormMaintenanceExpiration).OKButton.Content = "OK"
                                            DirectCast(FormSecurityWarningExpired, FormMaintenanceExpiration).LabelExpiration.Content = "Run AdminCreate in FENREVEL Engine subdirectory on " & NetworkNode
                                            DirectCast(FormSecurityWarningExpired, FormMaintenanceExpiration).ShowDialogsOverTitleBar = True

                                            FormSecurityWarningExpired.ShowDialog()
                                        End If
                                    Catch ex As Exception
                                    End Try
                                    Return False
                                End If
                                ' The prefix decides the OK button's text and width and what
                                ' follows: the admin user case goes straight to the Users tab
                                ' without showing the form, and the two group cases open the
                                ' Security tab when the form is confirmed.
                                Dim AddUser As Boolean = False
                                Dim AddSecurityGroup As Boolean = False
                                If MtcExpirationString.StartsWith("Create an Admin User.") Then
                                    DirectCast(FormSecurityWarning, FormMaintenanceExpiration).OKButton.Content = "Add User"
                                    DirectCast(FormSecurityWarning, FormMaintenanceExpiration).OKButton.Width = 100.0
                                    AddUser = True
                                ElseIf MtcExpirationString.StartsWith("Create an Admin Security Group and User.") Then
                                    DirectCast(FormSecurityWarning, FormMaintenanceExpiration).OKButton.Content = "Add Security Group"
                                    DirectCast(FormSecurityWarning, FormMaintenanceExpiration).OKButton.Width = 150.0
                                    AddSecurityGroup = True
                                ElseIf MtcExpirationString.StartsWith("Disable the Default Security Group.") Then
                                    DirectCast(FormSecurityWarning, FormMaintenanceExpiration).OKButton.Content = "Set Default Security"
                                    DirectCast(FormSecurityWarning, FormMaintenanceExpiration).OKButton.Width = 150.0
                                    AddSecurityGroup = True
                                End If
                                If AddUser Then
                                    MessageBox.Show("Please create an Admin user first." & vbCrLf & "This is required to proceed.", "Create Admin User", MessageBoxButton.OK, MessageBoxImage.Error)
                                    ' Opens the Users tab for this node with log-in skipped, then
                                    ' refuses the connection.
                                    LaunchConfigUsers(NetworkNode, "")

                                    Return False
                                End If
                                ' Cancelling the form lets the connection continue to the log-in
                                ' below; confirming it opens Security and refuses the connection.
                                If FormSecurityWarning.ShowDialog.Value Then
                                    If AddSecurityGroup Then
                                        mnuConfigureSecurity_Click(Nothing, Nothing)
                                        Return False
                                    End If
                                End If

                            ElseIf MtcExpirationString.StartsWith("Update Configure App and .NET Assemblies to the latest version, then disable Classic") Or MtcExpirationString.StartsWith("Classic") Then
                                ' Network upgrade messages, recognised by these two prefixes, are
                                ' shown with their text and always refuse the connection.
                                Dim FormMtcNetwork As Window = New FormMaintenanceExpiration
                                FormMtcNetwork.Owner = Me
                                FormMtcNetwork.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).Mtc.Visibility = Windows.Visibility.Collapsed
                                FormMtcNetwork.Title = "Upgrade Network Communications."
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).LabelExpiration.Content = MtcExpirationString
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).ShowDialogsOverTitleBar = True
                                FormMtcNetwork.ShowDialog()
                                Return False

                            End If
                        End If
                        ' Log-in state: LogIn stays True while another verification round is
                        ' wanted, LogInAttempts counts retry dialogs, and LogInPasswordEncrypted
                        ' holds the password as typed until it is encrypted below.
                        Dim LogIn As Boolean = True
                        Dim LogInAttempts As Integer = 0
                        Dim LogInUser As String = ""
                        Dim LogInPasswordEncrypted As String = ""
                        ' Credentials come from the caller when verification was requested;
                        ' otherwise, with ShowLogIn, a log-in dialog with the node list hidden
                        ' asks for them. Cancelling that dialog leaves user and password empty,
                        ' and they are still sent once.
                        If VerifyLogInUser Then
                            LogInUser = UserToVerify
                            LogInPasswordEncrypted = PasswordToVerify
                        ElseIf ShowLogIn Then

                            Dim dlgLogin As Window = New dlgLogin
                            dlgLogin.Owner = Me
                            dlgLogin.WindowStartupLocation = WindowStartupLocation.CenterOwner
                            DirectCast(dlgLogin, dlgLogin).cbNetworkNode.Visibility = Windows.Visibility.Collapsed
                            Dim NetworkName As String = NetworkNode
                            ' A WPF label treats the first underscore as the access-key marker;
                            ' the extra leading underscore takes that role, so an underscore
                            ' inside the node name is displayed.
                            If NetworkName.Contains("_") Then
                                NetworkName = "_" & NetworkName
                            End If
                            DirectCast(dlgLogin, dlgLogin).labelnetwork.Content = NetworkName
                            ' Collapsing row2 to zero height hides that row of the dialog, along
                            ' with the node dropdown collapsed above.
                            DirectCast(dlgLogin, dlgLogin).row2.Height = New GridLength(0.0)
                            dlgLogin.Title = "Log Into Network Node"
                            If dlgLogin.ShowDialog.Value Then
                                LogInUser = DirectCast(dlgLogin, dlgLogin).tbUser.Text
                                LogInPasswordEncrypted = DirectCast(dlgLogin, dlgLogin).tbPassword.Password
                            End If
                        End If
                        ' Without ShowLogIn no verification is sent, so callers such as the user
                        ' interface launch get only the security and maintenance handling above.
                        If ShowLogIn Then
                            Dim EncryptedPassword As String = ""
                            ' The typed password is encrypted with ClassSecEncrypt before sending;
                            ' an empty password is sent as an empty string.
                            If LogInPasswordEncrypted <> "" Then
                                Dim encrypt As ClassSecEncrypt = New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                EncryptedPassword = encrypt.EncryptData(LogInPasswordEncrypted)
                            End If
                            ' Verification loop: each round sends command Ver_Vefiry_User_Pass and
                            ' reads a string array. On failure with retry dialogs enabled the user
                            ' is asked again, and with LogInAttempts above 5 the loop gives up.
                            ' Counting: failures with the counter at 0 through 5 each show a retry
                            ' dialog, so the seventh failed check returns False.
                            While LogIn
                                Dim ver_User_Pass As New Ver_User_Pass
                                ver_User_Pass.Version = 1
                                ' Engines before version 311 also get the user name and encrypted
                                ' password inside the payload; newer ones receive only Version 1
                                ' there, and the credentials travel in the SecureFENREVELProtobuf
                                ' arguments.
                                If version < 311 Then
                                    ver_User_Pass.UserName = LogInUser
                                    ver_User_Pass.EncryptedPassword = EncryptedPassword
                                End If
                                Dim msPassworddata As New MemoryStream
                                ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(msPassworddata, ver_User_Pass)
                                Dim DataBytesPasswordPB As Byte() = msPassworddata.ToArray

                                Dim msPasswordPB As New MemoryStream
                                Dim FENREVELPacketPassword As New FENREVELPacket
                                FENREVELPacketPassword.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                FENREVELPacketPassword.CommandNumber = command.Ver_Vefiry_User_Pass
                                FENREVELPacketPassword.DataAsBytes = DataBytesPasswordPB
                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(msPasswordPB, FENREVELPacketPassword)
                                Dim passwordStructProto As Byte() = msPasswordPB.ToArray

                                Dim ResultData As Byte() = m_OPCWCF.SecureFENREVELProtobuf(passwordStructProto, LogInUser, EncryptedPassword, False)
                                Dim LogInReturn As String() = ProtoBuf.Serializer.Deserialize(Of String())(New System.IO.MemoryStream(ResultData))
                                'The result contains either the string Success and LoginUser
                                '  or Failure and a message
                                If LogInReturn(0) <> "Success" Then
                                    ' The server's failure text becomes the error message, and the
                                    ' method returns False.
                                    If LogInAttempts > 5 Then
                                        LogIn = False
                                        MessageBox.Show(LogInReturn(1), "Too many attemps", MessageBoxButton.OK, MessageBoxImage.Error)
                                        Return False
                                    Else
                                        ' With m_DoNotShowLogIn set, this branch shows nothing and
                                        ' leaves LogInAttempts unchanged.
                                        If Not m_DoNotShowLogIn Then
                                            Dim dlgLogin As Window = New dlgLogin
                                            dlgLogin.Owner = Me
                                            dlgLogin.WindowStartupLocation = WindowStartupLocation.CenterOwner
                                            DirectCast(dlgLogin, dlgLogin).cbNetworkNode.Visibility = Windows.Visibility.Collapsed
                                            ' The retry dialog shows the server's failure message
                                            ' in yellow in place of the node name.
                                            DirectCast(dlgLogin, dlgLogin).labelnetwork.Content = LogInReturn(1)
                                            DirectCast(dlgLogin, dlgLogin).labelnetwork.Foreground = New SolidColorBrush(Colors.Yellow)
                                            DirectCast(dlgLogin, dlgLogin).row2.Height = New GridLength(0.0)
                                            dlgLogin.Title = "Authentication Failure"

                                            ' A cancelled retry ends the loop without a successful
                                            ' log-in; the method then continues to the maintenance
                                            ' handling and can still return True.
                                            If dlgLogin.ShowDialog.Value Then
                                                LogInUser = DirectCast(dlgLogin, dlgLogin).tbUser.Text
                                                LogInPasswordEncrypted = DirectCast(dlgLogin, dlgLogin).tbPassword.Password
                                                If LogInPasswordEncrypted <> "" Then
                                                    Dim encrypt As ClassSecEncrypt = New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                                    EncryptedPassword = encrypt.EncryptData(LogInPasswordEncrypted)
                                                Else
                                                    EncryptedPassword = ""
                                                End If
                                            Else
                                                LogIn = False
                                            End If
                                            LogInAttempts += 1
                                        End If

                                    End If
                                Else
                                    ' Success: the encrypted password is decrypted back to the
                                    ' typed text and handed to ModuleNetworkConnect.LogIn together
                                    ' with the user and node, after which the button shows Log Off
                                    ' and the loop ends.
                                    Dim DecryptedPassword As String = ""
                                    If EncryptedPassword <> "" Then
                                        Dim encrypt As ClassSecEncrypt = New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                                        DecryptedPassword = encrypt.DecryptData(EncryptedPassword)
                                    End If
                                    ModuleNetworkConnect.LogIn(LogInUser, DecryptedPassword, NetworkNode)

                                    lblLogin.Content = "Log Off - " & GetLogOffName()
                                    LogIn = False

                                End If
                            End While
                        End If

                    End If
                    ' Second maintenance pass, built on a single form. Three Boolean locals named
                    ' like the form types record which follow-up runs when the form is confirmed:
                    ' FormMaintenanceExpiration for the admin user case, FormSecurityWarning for
                    ' both group cases, FormSecurityWarningExpired for AdminCreate on this
                    ' machine.
                    If MtcExpirationString <> "" Then
                        Dim FormMaintenanceExpiration As Boolean = False
                        Dim FormSecurityWarning As Boolean = False
                        Dim FormSecurityWarningExpired As Boolean = False

                        Dim FormMtcNetwork As Window = New FormMaintenanceExpiration
                        FormMtcNetwork.Owner = Me
                        FormMtcNetwork.WindowStartupLocation = WindowStartupLocation.CenterOwner
                        If MtcExpirationString.StartsWith("Run AdminCreate") Or MtcExpirationString.StartsWith("Create an Admin Security Group and User.") Or MtcExpirationString.StartsWith("Create an Admin User.") Or MtcExpirationString.StartsWith("Disable the Default Security Group.") Then
                            DirectCast(FormMtcNetwork, FormMaintenanceExpiration).ViewSecurity.Visibility = Windows.Visibility.Visible
                            DirectCast(FormMtcNetwork, FormMaintenanceExpiration).Mtc.Visibility = Windows.Visibility.Collapsed
                            DirectCast(FormMtcNetwork, FormMaintenanceExpiration).Security.Visibility = Windows.Visibility.Visible
                            FormMtcNetwork.Title = "Security Warning"
                            ' AdminCreate: on localhost the OK button becomes Run App and
                            ' confirming starts the tool; on another node it reads OK and
                            ' confirming sets no follow-up.
                            If MtcExpirationString.StartsWith("Run AdminCreate") Then
                                ' Run AdminCreate on Selected node.
                                If NetworkNode.ToLower = "localhost" Or NetworkNode = "127.0.0.1" Then
                                    FormSecurityWarningExpired = True
                                    DirectCast(FormMtcNetwork, FormMaintenanceExpiration).OKButton.Content = "Run App"
                                Else
                                    DirectCast(FormMtcNetwork, FormMaintenanceExpiration).OKButton.Content = "OK"
                                End If
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).OKButton.Width = 100.0

                            ElseIf MtcExpirationString.StartsWith("Create an Admin User.") Then
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).OKButton.Content = "Add User"
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).OKButton.Width = 100.0
                                FormMaintenanceExpiration = True
                            ElseIf MtcExpirationString.StartsWith("Create an Admin Security Group and User.") Then
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).OKButton.Content = "Add Security Group"
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).OKButton.Width = 150.0
                                FormSecurityWarning = True
                            ElseIf MtcExpirationString.StartsWith("Disable the Default Security Group.") Then
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).OKButton.Content = "Set Default Security"
                                DirectCast(FormMtcNetwork, FormMaintenanceExpiration).OKButton.Width = 150.0
                                FormSecurityWarning = True
                            End If

                        ElseIf MtcExpirationString.StartsWith("Update Configure App and .NET Assemblies to the latest version, then disable Classic") Or MtcExpirationString.StartsWith("Classic") Then
                            ' Network upgrade messages only get the upgrade title; like any text
                            ' matching no prefix, confirming them runs no follow-up and the method
                            ' continues.
                            DirectCast(FormMtcNetwork, FormMaintenanceExpiration).Mtc.Visibility = Windows.Visibility.Collapsed
                            FormMtcNetwork.Title = "Upgrade Network Communications."
                        End If
                        ' The label always shows the raw maintenance text, whichever branch was
                        ' taken.
                        DirectCast(FormMtcNetwork, FormMaintenanceExpiration).LabelExpiration.Content = MtcExpirationString
                        DirectCast(FormMtcNetwork, FormMaintenanceExpiration).ShowDialogsOverTitleBar = True
                        ' The admin user case never shows the form: it explains, opens the Users
                        ' tab for the node with log-in skipped, and refuses.
                        If FormMaintenanceExpiration Then
                            MessageBox.Show("Please create an Admin user first." & vbCrLf & "This is required to proceed.", "Create Admin User", MessageBoxButton.OK, MessageBoxImage.Error)
                            LaunchConfigUsers(NetworkNode, "")
                            Return False
                        End If

                        ' Only a confirmed form runs a follow-up; cancelling it, or any message
                        ' without a follow-up flag, continues to the license checks and can return
                        ' True.
                        Dim x As Boolean = FormMtcNetwork.ShowDialog.Value
                        If x Then
                            If FormSecurityWarningExpired Then
                                ' Run AdminCreate on Selected node.
                                Try
                                    Dim p As System.Diagnostics.Process
                                    p = System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "FENREVEL Engine\AdminCreate.exe")
                                Catch ex As Exception
                                End Try
                                Return False
                            End If
                            If FormSecurityWarning Then
                                mnuConfigureSecurity_Click(Nothing, Nothing)
                                Return False
                            End If

                        End If
                    End If
                End If


            Catch ex As Exception
                ' A failure anywhere in the version, security or log-in steps is reported with the
                ' service connection error form and refuses the connection.
                Dim FormServiceFail As Window = New FormServiceConnectError
                FormServiceFail.Owner = Me
                FormServiceFail.WindowStartupLocation = WindowStartupLocation.CenterOwner
                FormServiceFail.ShowDialog()
                Return False


            End Try
            ' License warnings by prefix: maintenance and tag count messages are shown as errors
            ' but do not refuse the connection; the method still returns True.
            If LicenseString.StartsWith("Software Maintenance") Then
                MessageBox.Show(LicenseString, OEM_Product_Name & " Licensing", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            If LicenseString.StartsWith("Number of Tags") Then
                MessageBox.Show(LicenseString, OEM_Product_Name & " Licensing", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As Exception
            ' Outer guard for anything not caught above, such as an exception in the license
            ' checks; same error form and False.
            Dim FormServiceFail As Window = New FormServiceConnectError
            FormServiceFail.Owner = Me
            FormServiceFail.WindowStartupLocation = WindowStartupLocation.CenterOwner
            FormServiceFail.ShowDialog()
            Return False

        End Try
        ' Reached only when the connection, the version checks and every dialog above let it
        ' through; m_OPCWCF then holds the working proxy.
        Return True
    End Function
    ''' <summary>
    ''' Opens the help page through the shell; failures are ignored.
    ''' </summary>
    Private Sub btnHelp_Click(sender As Object, e As RoutedEventArgs)
        Try
            Process.Start(OEM_Help_Web_Page)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Opens the training videos page through the shell; failures are ignored.
    ''' </summary>
    Private Sub btnVideos_Click(sender As Object, e As RoutedEventArgs)
        Try
            Process.Start(OEM_Videos_Web_Page)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The updates page address is derived from the videos page by swapping its videos path segment
    ''' for the versions segment; if the videos address has no /videos/ segment, Replace changes
    ''' nothing and the videos page opens.
    ''' </summary>
    Private Sub btnViewUpdates_Click(sender As Object, e As RoutedEventArgs)
        Try
            Process.Start(OEM_Videos_Web_Page.Replace("/videos/", "/solbetix-versions/"))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Dark theme: the flag, an application property, the MahApps base color and then UpdatStyle
    ''' with saving, in that order, so UpdatStyle sees the new flag when it updates pages, swaps
    ''' menu images and stores Settings_Theme.
    ''' </summary>
    Private Sub btnDark_Click(sender As Object, e As RoutedEventArgs)
        Try
            m_DarkTheme = True
            ' Application.Current.Properties makes the choice readable anywhere in the application
            ' without a reference to this window.
            Application.Current.Properties("DarkMode") = True
            ThemeManager.ChangeThemeBaseColor(Application.Current, "Dark")
            ' The null-conditional calls make this a no-op when there is no application or main
            ' window.
            Application.Current?.MainWindow?.Activate()
            UpdatStyle(True)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Light theme: mirror of btnDark_Click with the flag False and the Light base color.
    ''' </summary>
    Private Sub btnLight_Click(sender As Object, e As RoutedEventArgs)
        Try
            m_DarkTheme = False
            Application.Current.Properties("DarkMode") = False
            ThemeManager.ChangeThemeBaseColor(Application.Current, "Light")
            Application.Current?.MainWindow?.Activate()
            UpdatStyle(True)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the picked accent color scheme, then stores name and index and saves settings only
    ''' when either differs from what was stored. Example: the same name at another index still
    ''' saves, since both are compared.
    ''' </summary>
    Private Sub AccentSelectionChanged(sender As Object, e As RoutedEventArgs)
        Try
            ' DirectCast throws when the selected item is not a ColorScheme; the Catch reports it
            ' under Accent Selection Error.
            Dim theme As ColorScheme = DirectCast(AccentSelector.SelectedItem, ColorScheme)
            If theme IsNot Nothing Then
                ThemeManager.ChangeThemeColorScheme(Application.Current, theme.Name)
                Application.Current?.MainWindow?.Activate()
            End If
            Dim NeedtoSave As Boolean = False
            ' With no selection, theme is Nothing so no scheme is applied, and reading Name
            ' late-bound throws into the Catch.
            If Settings_Accent <> AccentSelector.SelectedItem.Name Then
                NeedtoSave = True
            Else
                If Settings_AccentIndex <> AccentSelector.SelectedIndex Then
                    NeedtoSave = True
                End If
            End If
            Settings_Accent = AccentSelector.SelectedItem.Name
            Settings_AccentIndex = AccentSelector.SelectedIndex
            If NeedtoSave Then

                SaveSettings()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Accent Selection Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the stored accent on top of the stored theme: MahApps themes are looked up by base
    ''' and accent joined with a dot, so Settings_Theme True with accent Blue asks for Dark.Blue.
    ''' Then restores the selector to the stored index.
    ''' </summary>
    Private Sub UpdateAccent(ByVal NewAccent As String)
        Try
            If Settings_Theme Then
                Dim theme As Theme = ThemeManager.GetTheme("Dark." & NewAccent)
                ThemeManager.ChangeTheme(Application.Current, theme)
            Else
                Dim theme As Theme = ThemeManager.GetTheme("Light." & NewAccent)
                ThemeManager.ChangeTheme(Application.Current, theme)
            End If
            AccentSelector.SelectedIndex = Settings_AccentIndex
            ' A negative index means nothing is selected; entry 3 is the fallback, the same one
            ' MainWindow_Loaded uses.
            If AccentSelector.SelectedIndex < 0 Then
                AccentSelector.SelectedIndex = 3
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Update Accent Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes m_DarkTheme to every open page and swaps every menu image between the graphicsDark
    ''' and graphicsLight resource folders, which hold the same file names. Settings_Theme is
    ''' updated either way; settings are written only when Save is True, so startup can apply the
    ''' stored theme without rewriting it.
    ''' </summary>
    Private Sub UpdatStyle(Save As Boolean)
        Try
            For Each TabItemData As TabItem In m_tabItems
                ' Each tab's Content is read as a Grid and each child as a PropertyForm, the shape
                ' the section handlers build; other content would throw into the Catch before the
                ' images change.
                Dim txb As Grid = TabItemData.Content
                For Each PropertyFormData As PropertyForm In txb.Children
                    If m_DarkTheme Then
                        PropertyFormData.DarkTheme = True
                    Else
                        PropertyFormData.DarkTheme = False
                    End If
                Next

            Next

            ' Every menu image needs a line in both branches, or it keeps the previous theme's
            ' picture.
            If m_DarkTheme Then
                imgFile.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.folder.open.png"))
                imgExit.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.stop.png"))
                imgConfigure.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.cog.png"))
                imgQuickStart.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.question.png"))
                imgTags.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.tag.png"))
                imgDrivers.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.connect.png"))
                imgUserInterface.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.monitor.png"))
                imgDataLog.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.DB.png"))
                imgAlarmLogging.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.sound.3.png"))
                imgAlarmNotification.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.iphone.png"))
                imgAandE.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.OPC.png"))
                imgReports.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.journal.png"))
                imgRecipe.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.DB.png"))
                imgDataRoute.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.tag-transfer.png"))
                imgExcel.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.office.excel.png"))
                imgLiveDataCloud.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.globe.wire.png"))
                imgUDPBroadcast.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.door.leave.png"))
                imgUDPReceive.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.door.enter.png"))
                imgSecurity.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.lock.png"))
                imgUsers.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.people.png"))
                imgOptions.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.checkmark.pencil.png"))
                imgSystemStatus.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.globe.png"))
                imgSystemErrors.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.alert.png"))
                imgContainerHostLicense.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.Lock.png"))
                imgLicense.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.Lock.png"))
                imgLogin.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.people.png"))
                imgTools.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.monitor.png"))
                imgABAddressValidation.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.Common.png"))
                imgABStructureEditor.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.checkmark.pencil.png"))
                imgABTagReader.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.tag.png"))
                imgExcelFENREVELTagBrowse.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.tag.png"))
                imgCreatePFXCert.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.lock.png"))
                imgDataBufferToCSV.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.CSV.png"))
                imgOPCFoundationSampleClient.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.OPC.png"))
                imgOPCUADiscovery.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.OPC.png"))
                imgReportDesigner.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.Report.png"))
                imgReportDesignerClassic.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.Report.png"))
                imgTheme.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.border.all.png"))
                imgAccent.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.tiles.four.png"))
                ingHelpMain.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.question.png"))
                imgHelp.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.question.png"))
                imgTrainingVideos.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.film.png"))
                imgViewUpdates.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsDark/appbar.journal.png"))


            Else
                imgFile.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.folder.open.png"))
                imgExit.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.stop.png"))
                imgConfigure.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.cog.png"))
                imgQuickStart.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.question.png"))
                imgTags.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.tag.png"))
                imgDrivers.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.connect.png"))
                imgUserInterface.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.monitor.png"))
                imgDataLog.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.DB.png"))
                imgAlarmLogging.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.sound.3.png"))
                imgAlarmNotification.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.iphone.png"))
                imgAandE.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.OPC.png"))
                imgReports.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.journal.png"))
                imgRecipe.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.DB.png"))
                imgDataRoute.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.tag-transfer.png"))
                imgExcel.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.office.excel.png"))
                imgLiveDataCloud.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.globe.wire.png"))
                imgUDPBroadcast.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.door.leave.png"))
                imgUDPReceive.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.door.enter.png"))
                imgSecurity.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.lock.png"))
                imgUsers.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.people.png"))
                imgOptions.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.checkmark.pencil.png"))
                imgSystemStatus.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.globe.png"))
                imgSystemErrors.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.alert.png"))
                imgContainerHostLicense.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.Lock.png"))
                imgLicense.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.Lock.png"))
                imgLogin.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.people.png"))
                imgTools.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.monitor.png"))
                imgABAddressValidation.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.Common.png"))
                imgABStructureEditor.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.checkmark.pencil.png"))
                imgABTagReader.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.tag.png"))
                imgExcelFENREVELTagBrowse.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.tag.png"))
                imgCreatePFXCert.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.lock.png"))
                imgDataBufferToCSV.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.CSV.png"))
                imgOPCFoundationSampleClient.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.OPC.png"))
                imgOPCUADiscovery.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.OPC.png"))
                imgReportDesigner.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.Report.png"))
                imgReportDesignerClassic.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.Report.png"))
                imgTheme.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.border.all.png"))
                imgAccent.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.tiles.four.png"))
                imgTheme.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.border.all.png"))
                imgAccent.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.tiles.four.png"))
                ingHelpMain.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.question.png"))
                imgHelp.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.question.png"))
                imgTrainingVideos.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.film.png"))
                imgViewUpdates.Source = New BitmapImage(New System.Uri("pack://application:,,/graphicsLight/appbar.journal.png"))
            End If
            Settings_Theme = m_DarkTheme
            If Save Then
                SaveSettings()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Update Style Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Runs while the window closes. For each PropertyForm on every tab it first offers to apply
    ''' pending changes, then asks whether to save, and finally shuts the application down. Prompts
    ''' use a readable section name; types with no case here, such as SystemStatus, fall back to the
    ''' enum name from ToString.
    ''' </summary>
    Private Sub checkForSaves()
        Try
            For Each TabItemData As TabItem In m_tabItems
                Dim txb As Grid = TabItemData.Content
                For Each PropertyFormData As PropertyForm In txb.Children
                    Dim section As String = PropertyFormData.ConfigurationType.ToString
                    ' Section names for the prompts; some differ from the tab titles, for example
                    ' Alarms and Events against Alarm and Events.
                    Select Case PropertyFormData.ConfigurationType
                        Case PropertyForm.ConfigType.AlarmAndEvents
                            section = "Alarms and Events"
                        Case PropertyForm.ConfigType.AlarmLogging
                            section = "Alarm Logging"
                        Case PropertyForm.ConfigType.AlarmNotification
                            section = "Alarm Notification"
                        Case PropertyForm.ConfigType.ContainerHostLicense
                            section = "Container Host License"
                        Case PropertyForm.ConfigType.DataLogging
                            section = "Data Logging"
                        Case PropertyForm.ConfigType.DataRoute
                            section = "Data Route"
                        Case PropertyForm.ConfigType.Drivers
                            section = "Drivers"
                        Case PropertyForm.ConfigType.LiveDataCloud
                            section = "Live Data Cloud"
                        Case PropertyForm.ConfigType.Options
                            section = "Options"
                        Case PropertyForm.ConfigType.Recipe
                            section = "Recipe"
                        Case PropertyForm.ConfigType.Reports
                            section = "Reports"
                        Case PropertyForm.ConfigType.Security
                            section = "Security"
                        Case PropertyForm.ConfigType.Tags
                            section = "Tags"
                        Case PropertyForm.ConfigType.UDPBraodcast
                            section = "UPD Broadcast"
                        Case PropertyForm.ConfigType.UDPReceive
                            section = "UDP Receive"
                        Case PropertyForm.ConfigType.Users
                            section = "Users"

                    End Select
                    ' Pages with m_ApplyChanges get the apply dialog; ShowDialog = True compares
                    ' the nullable result, so a closed or cancelled dialog applies nothing.
                    If PropertyFormData.m_ApplyChanges Then
                        Dim SaveSuccess As Window = New dlgApplyChanges
                        SaveSuccess.Title = section
                        If SaveSuccess.ShowDialog = True Then
                            PropertyFormData.ApplyChanges()
                        End If
                    End If
                    ' The save prompt comes after the apply step; PromptForSaveChanges is cleared
                    ' whatever the answer, so the same page is not asked twice.
                    If PropertyFormData.PromptForSaveChanges Then
                        Dim SaveNow As MessageBoxResult = MessageBox.Show("Save Changes to " & section, "Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question)
                        If SaveNow.Equals(MessageBoxResult.Yes) Then
                            PropertyFormData.SaveConfiguration()
                        End If
                        PropertyFormData.PromptForSaveChanges = False

                    End If
                Next
            Next
            ' Shutdown runs only when every page was handled without throwing; an exception stops
            ' the loop, skips the remaining pages and is shown instead.
            Application.Current.Shutdown()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try


    End Sub

    ''' <summary>
    ''' Sets title and icon, then restores accent and theme from settings. The icon step has its own
    ''' Try, so a missing image file does not stop the theme restore.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            Me.Title = OEM_Product_Name
            ' The icon path is the base directory followed by OEM_Config_App_Image_Path.
            Dim assembly As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory + OEM_Config_App_Image_Path)
            Me.Icon = New System.Windows.Media.Imaging.BitmapImage(New Uri(assembly))
        Catch ex As Exception
        End Try
        Try
            If Settings_Accent <> "" Then
                UpdateAccent(Settings_Accent)
            End If
            ' The accent selector falls back to entry 3 when nothing is selected, as in
            ' UpdateAccent.
            If AccentSelector.SelectedIndex < 0 Then
                AccentSelector.SelectedIndex = 3
            End If
            m_DarkTheme = Settings_Theme
            ' False because the theme came from settings, so nothing needs to be saved.
            UpdatStyle(False)
        Catch ex As Exception
            Try
                ' The message box is itself guarded, so an error during startup styling never
                ' escapes the Loaded handler.
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Catch

            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Every close, including File Exit, passes through the apply and save prompts; the close is
    ''' never cancelled here.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        checkForSaves()
    End Sub

    Private Sub MainWindow_ContentRendered(sender As System.Object, e As System.EventArgs) Handles MyBase.ContentRendered
        ' After the first render the quick start window opens, unless the user has turned it off
        ' in settings.
        If Settings_DoNotShowQuickStart Then Exit Sub
        Dim QuickStartForm As New QuickStart
        QuickStartForm.Show()
        QuickStartForm.parentMainWindow = Me
        QuickStartForm.Focus()
    End Sub
End Class
