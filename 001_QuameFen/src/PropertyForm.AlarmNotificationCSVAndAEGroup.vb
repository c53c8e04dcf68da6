' Imports and exports alarm notification configuration as CSV text, and adds or deletes alarm and
' event groups for the service currently selected in the form. Each server call follows one
' pattern. Credentials are read for the selected network node. The stored version number of the
' selected service then picks a transport: a protobuf FENREVELPacket sent through
' SecureFENREVELProtobuf, or a ClassByteConvert-packed call sent through SecureWelreZo. The call
' is routed to a remote host when m_RemoteSCADAHostNameSelected is non-empty. Replies are string
' arrays whose first element is "Success" or an error marker and whose second element is the
' message shown to the user; any exception during a call runs SetAsOffline and leaves the result
' Nothing, which the caller reports as an error.
Option Explicit On
Imports System.ServiceModel
Imports System.Windows.Controls
Imports MahApps.Metro.Controls
Imports QuameFen.ModuleNetworkConnect
Imports bcParserNET
Imports QuameFen.PropertyForm
Imports System.Windows
Imports System.Collections.Generic
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits Control

#Region "Members"

#End Region

#Region "CSV Text File Configuration Alarm and Event Notification"
    ''' <summary>
    ''' Reads a CSV chosen by the user and sends its lines to the service in one request: the header
    ''' first, then every non-blank line. It then shows the returned status and, on success, selects
    ''' the current host or node again.
    ''' </summary>
    Private Sub ImportCSVAlarmNotificationConfiguration()
        ' No connection object means no service has been selected, so nothing can be sent.
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Services reporting a version below 27 have no alarm notification support; the export
        ' uses the same check.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 27 Then
            MessageBox.Show(OEM_Engine_Service & " is an older version that does not have Alarm Notification", "Need to upgrade " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' Configure open file dialog box 
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "Text documents (.csv)|*.csv" ' Filter files by extension 
        ' Show open file dialog box 
        If dlg.ShowDialog().Value = True Then
            ' Open document 
            If dlg.FileName = "" Then
                MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' This is set before the file is read, so the save prompt is raised even when the
            ' import later fails or is abandoned.
            PromptForSaveChanges = True
            Dim filename As String = dlg.FileName
            Dim myStream As IO.StreamReader
            Dim str As String
            Dim i As Integer = 0
            Dim bOpen As Boolean = False
            Dim StringToAdd() As String
            Try
                myStream = New IO.StreamReader(filename)
                ' The first line is taken as the header and stored at index 0 unconditionally,
                ' even if blank. Blank lines after it are dropped by the loop below.
                str = myStream.ReadLine()
                ReDim Preserve StringToAdd(i)
                StringToAdd(i) = str
                bOpen = True
                ' Example: a header, three data lines and a trailing blank line give StringToAdd
                ' four entries and i = 3, because i counts only the non-blank lines after the
                ' header.
                While str IsNot Nothing
                    str = myStream.ReadLine
                    If Not str Is Nothing AndAlso str.Length > 0 Then
                        i += 1
                        ReDim Preserve StringToAdd(i)
                        StringToAdd(i) = str
                    End If
                End While
                myStream.Close()
            Catch ex As Exception
                ' bOpen turns True only after the first read succeeds, so the message about the
                ' file being locked by another program appears only when opening or the first read
                ' failed. A failure later in the file shows no message, and the lines read so far
                ' are kept.
                If Not bOpen Then MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & vbCrLf & "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                Try
                    myStream.Close()
                Catch ex2 As Exception
                End Try
            End Try
            ' A file with only a header, an empty file, or one that could not be read leaves i at
            ' 0, so the import stops here without contacting the service.
            If i < 1 Then Exit Sub
            ' up holds the network-level credentials passed to the transport call itself. up2
            ' below holds the credentials for the selected node and remote host that go inside the
            ' request payload.
            Dim up = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            Dim ResultsArray() As String = Nothing
            ' Below version 60 none of the reply handling runs and the method just ends. From 60
            ' to 127 no request is sent, ResultsArray stays Nothing, and the error message below
            ' is shown.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60 Then
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim up2 = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        ' From version 300 with protobuf enabled, the lines travel in a two-level
                        ' message. The credentials and lines form an inner payload, which is
                        ' serialized into the DataAsBytes of an outer FENREVELPacket that names
                        ' the command and the target.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim typevarpass As New Ver_User_Pass_Strings
                            typevarpass.Version = 1
                            ' Before 311 the plain user and encrypted password go in the payload.
                            ' From 311 on, a remote host gets an empty user name and the
                            ' ComputeABAsString result in the password field. The local service
                            ' gets neither field set, because its payload is packed below instead.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                typevarpass.UserName = up2.User
                                typevarpass.EncryptedPassword = up2.PasswordEncrypted
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    typevarpass.UserName = ""
                                    typevarpass.EncryptedPassword = ABFunctions.ComputeABAsString(up2.User, up2.PasswordEncrypted)
                                End If
                            End If
                            typevarpass.StringValues = StringToAdd
                            Dim ms As New IO.MemoryStream
                            ProtoBuf.Serializer.Serialize(ms, typevarpass)
                            Dim InputValues = ms.ToArray
                            ms = New IO.MemoryStream
                            Dim PB As New FENREVELPacket
                            ' A non-empty remote host name switches the packet to the remote host
                            ' plugin form and carries the host name; otherwise the packet is
                            ' marked for the main plugin.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                PB.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                PB.LDCMode = OASLDCMode.Command_on_LDC
                                PB.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                PB.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Only the local service at 311 or later takes the packed variant. The
                            ' serialized payload is wrapped by ConfigPack with a key from
                            ' ComputeABAsString and the service's BaseInstanceID, and the command
                            ' code is changed to match. The export's ConfigUnPack mirrors this
                            ' step.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                PB.CommandNumber = FENREVELCommandCodes.SecureCSVImportAlarmNotificationConfigurationConfigPack
                                InputValues = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(up2.User, up2.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), InputValues)
                            Else
                                PB.CommandNumber = FENREVELCommandCodes.SecureCSVImportAlarmNotificationConfiguration
                            End If
                            PB.DataAsBytes = InputValues
                            ProtoBuf.Serializer.Serialize(ms, PB)
                            Dim InputParameters = ms.ToArray
                            ' The final argument is True exactly when a remote host name is set.
                            Dim OutputResults = m_OPCWCF.SecureFENREVELProtobuf(InputParameters, up.User, up.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ms = New IO.MemoryStream(OutputResults)
                            ResultsArray = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            ' Pre-protobuf services take a method name and an object array whose
                            ' first element is 1, followed by the inner credentials and the lines.
                            ' The remote form adds the host name ahead of the method name.
                            ResultsArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImportAlarmNotifications", New Object() {1, up2.User, up2.PasswordEncrypted, StringToAdd})))
                        Else
                            ResultsArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(1, "SecureCSVImportAlarmNotifications", New Object() {1, up2.User, up2.PasswordEncrypted, StringToAdd})))
                        End If
                    Catch ex As Exception
                        ' The exception itself is not shown. ResultsArray stays Nothing, so the
                        ' generic import error message appears next.
                        SetAsOffline()
                    End Try
                End If
                ' On success ResultsArray(1) carries the service's status text; when the first
                ' element is anything else, it carries the error text.
                If ResultsArray Is Nothing Then
                    MessageBox.Show("Error Importing Alarm Notification Groups", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                ElseIf ResultsArray(0) = "Success" Then
                    MessageBox.Show(ResultsArray(1), "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                    ' On success the current remote host or network node is selected again, with
                    ' LDCIsSelected choosing which one.
                    If LDCIsSelected Then
                        SelectRemoteSCADAHost()
                    Else
                        SelectNetworkNode(False, False, "", "")
                    End If
                    PromptForSaveChanges = True
                    Exit Sub
                Else
                    MessageBox.Show(ResultsArray(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a CSV by asking the service first for the header line and then for the configuration
    ''' lines. The header becomes line one and each returned line follows it.
    ''' </summary>
    Private Sub ExportCSVAlarmNotification()
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Configure save file dialog box 
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 27 Then
            MessageBox.Show(OEM_Engine_Service & " is an older version that does not have Alarm Notification", "Need to upgrade " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        dlg.Filter = "Text documents (.csv)|*.csv" ' Filter files by extension 
        dlg.FileName = "" ' Default file name 
        ' Show save file dialog box 
        If dlg.ShowDialog().Value = True Then
            If dlg.FileName = "" Then
                MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Dim myStream As IO.StreamWriter
            Try
                ' str stays empty unless a header is fetched, which happens only at version 128 or
                ' higher. An empty header ends the export before any file is created.
                Dim str As String = ""
                Dim filename As String = dlg.FileName
                Dim up = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Try
                        ' The transport choice is the same as the import's; the header request
                        ' carries no payload, only the command code and routing fields in the
                        ' packet.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim ms As New IO.MemoryStream
                            Dim PB As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                PB.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                PB.LDCMode = OASLDCMode.Command_on_LDC
                                PB.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                PB.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            PB.CommandNumber = FENREVELCommandCodes.CSVAlarmNotificationHeaderString
                            ProtoBuf.Serializer.Serialize(ms, PB)
                            Dim InputParameters = ms.ToArray
                            Dim OutputResults = m_OPCWCF.SecureFENREVELProtobuf(InputParameters, up.User, up.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ms = New IO.MemoryStream(OutputResults)
                            str = ProtoBuf.Serializer.Deserialize(Of String)(ms)
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            ' The legacy call returns an array, and only its first element is used
                            ' as the header.
                            str = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "CSVAlarmNotificationHeaderString", New Object() {1})))(0)
                        Else
                            str = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(1, "CSVAlarmNotificationHeaderString", New Object() {1})))(0)
                        End If
                    Catch ex3 As Exception
                        SetAsOffline()
                    End Try
                End If
                If str <> "" Then
                    ' The file is created only once a header exists, so a failed header request
                    ' leaves no file behind; from here an existing file of the same name is
                    ' overwritten.
                    myStream = New IO.StreamWriter(filename)
                    myStream.WriteLine(str)
                Else
                    MessageBox.Show("Error obtaining Alarm Notification header", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                Dim ResultsArray() As String = Nothing
                Dim AlarmNotificationToAdd() As String = Nothing
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 60 Then
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                        Dim up2 = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                        Try
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                                ' The payload layout is the same as the import's but carries no
                                ' lines, since the request only asks for the stored configuration.
                                Dim typevarpass As New Ver_User_Pass
                                typevarpass.Version = 1
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    typevarpass.UserName = up2.User
                                    typevarpass.EncryptedPassword = up2.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        typevarpass.UserName = ""
                                        typevarpass.EncryptedPassword = ABFunctions.ComputeABAsString(up2.User, up2.PasswordEncrypted)
                                    End If
                                End If
                                Dim ms As New IO.MemoryStream
                                ProtoBuf.Serializer.Serialize(ms, typevarpass)
                                Dim InputValues = ms.ToArray
                                ms = New IO.MemoryStream
                                Dim PB As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    PB.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    PB.LDCMode = OASLDCMode.Command_on_LDC
                                    PB.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    PB.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                PB.CommandNumber = FENREVELCommandCodes.CSVAlarmNotificationConfiguration
                                PB.DataAsBytes = InputValues
                                ProtoBuf.Serializer.Serialize(ms, PB)
                                Dim InputParameters = ms.ToArray
                                Dim OutputResults = m_OPCWCF.SecureFENREVELProtobuf(InputParameters, up.User, up.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                Dim bRun As Boolean = False
                                ' From 311 the reply arrives packed and is unpacked with the
                                ' ComputeABAsString key plus a second value. That value mirrors
                                ' the import: the same computed string for a remote host, or the
                                ' service's BaseInstanceID for the local service.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    Dim User As String = ""
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        User = ABFunctions.ComputeABAsString(up2.User, up2.PasswordEncrypted)
                                    Else
                                        User = m_OPCWCF.BaseInstanceID()
                                    End If
                                    Try
                                        OutputResults = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(up2.User, up2.PasswordEncrypted), User, OutputResults)
                                    Catch ex2 As Exception
                                        ' A reply that cannot be unpacked becomes a made-up error
                                        ' result, and bRun keeps the deserialization below from
                                        ' running on the undecoded bytes.
                                        ResultsArray = {"Error", "Invalid security access."}
                                        bRun = True
                                    End Try
                                End If
                                If Not bRun Then
                                    ms = New IO.MemoryStream(OutputResults)
                                    ResultsArray = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                                End If
                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                ResultsArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVAlarmNotificationStrings", New Object() {1, up2.User, up2.PasswordEncrypted})))
                            Else
                                ResultsArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(1, "SecureGetCSVAlarmNotificationStrings", New Object() {1, up2.User, up2.PasswordEncrypted})))
                            End If
                        Catch ex As Exception
                            SetAsOffline()
                        End Try
                    End If
                    If ResultsArray Is Nothing Then
                        MessageBox.Show("Error obtaining Alarm Notification Groups", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    ElseIf ResultsArray(0) = "Success" Then
                        ' The status element at index 0 is dropped. Example: a reply of length 4
                        ' ("Success" plus three lines) gives an upper bound of 2, so three lines
                        ' are copied into indexes 0 to 2. A reply holding only "Success" gives an
                        ' upper bound of -1, an empty array, so no lines are written.
                        ReDim AlarmNotificationToAdd(ResultsArray.GetLength(0) - 2)
                        For i = 1 To ResultsArray.GetLength(0) - 1
                            AlarmNotificationToAdd(i - 1) = ResultsArray(i)
                        Next
                    Else
                        MessageBox.Show(ResultsArray(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
                ' On any error reply AlarmNotificationToAdd stays Nothing, so the file keeps only
                ' the header line.
                If Not AlarmNotificationToAdd Is Nothing Then
                    ' str is reused as the loop variable; the header has already been written.
                    For Each str In AlarmNotificationToAdd
                        myStream.WriteLine(str)
                    Next
                End If
                myStream.Close()
            Catch ex As Exception
                ' Any failure from the header request onward, including creating or writing the
                ' file, is reported here, and the writer is closed if it was opened.
                MessageBox.Show("Exception: " & ex.Message, "Cannot write CSV file specified", MessageBoxButton.OK, MessageBoxImage.Error)
                Try
                    myStream.Close()
                Catch ex2 As Exception
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a group under the name taken from the form, rebuilds the property grid from default
    ''' values, wires the add and group buttons once, and selects the new entry in the list. Returns
    ''' False when no name is given or defaults cannot be loaded.
    ''' </summary>
    Private Function AddAlarmAndEventGroup() As Boolean
        Dim sName As String = ""
        ' When the ClassicOPC property is on, the name comes from the server text box; otherwise
        ' the Name text box supplies it. An empty value in either case stops the add before any
        ' state changes.
        If m_controls("ClassicOPC").GetProp.PropValue Then
            sName = m_controls("OPCClassicServer").GetTextBoxText
            If sName = "" Then
                MessageBox.Show("Please specify a server", "Add AE OPC Server", MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If
        Else
            sName = m_controls("Name").GetTextBoxText
            If sName = "" Then
                MessageBox.Show("Please specify a Name", "Add AE OPC Server", MessageBoxButton.OK, MessageBoxImage.Information)
                Return False
            End If
        End If
        ' The change flags are cleared before SetProperties runs with the new name. The property
        ' set is then replaced with defaults from GetDefaultProperties, and the grid is cleared
        ' and rebuilt.
        m_NameChanged = False
        m_ApplyChanges = False
        SetProperties(sName, True)
        m_Props.Clear()
        m_Props = GetDefaultProperties("")
        GridProps.Children.Clear()
        SetUpUIProps()
        ' A Nothing result from GetDefaultProperties is only noticed after the grid rebuild, and
        ' the add then reports failure.
        If m_Props Is Nothing Then
            Return False
        End If

        btnAddTag.IsEnabled = True
        ' Each AddHandler call adds another subscriber, so this flag keeps the handlers from being
        ' attached more than once. Without it, a click would run the add or delete once for every
        ' earlier add.
        If Not m_TagHandlersAdded Then
            ' btnAddTag repeats this add, and btnAddGroup runs DeleteAlarmAndEventGroup.
            AddHandler btnAddTag.Click, Sub()
                                            AddAlarmAndEventGroup()
                                        End Sub
            AddHandler btnAddGroup.Click, Sub()
                                              DeleteAlarmAndEventGroup()
                                          End Sub
            m_TagHandlersAdded = True
        End If
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        'make sure new alarm and event group name is highlighted
        For Each x As ListViewItem In LV.Items
            ' Item tags are compared with the new name to select the matching list entry, and
            ' LVItemSelected then runs for it.
            If x.Tag = sName Then
                LV.SelectedItem = x
                Exit For
            End If
        Next
        LV.Focus()
        LVItemSelected()
        btnAddGroup.IsEnabled = True
        ' These resets repeat after LVItemSelected, so the form ends with both change flags
        ' cleared and Apply disabled, whatever the selection handling set.
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        Return True
    End Function

    ''' <summary>
    ''' Deletes the selected group from the service after two confirmations and then removes it from
    ''' the list. A failed or refused service call leaves the list as it was.
    ''' </summary>
    Private Sub DeleteAlarmAndEventGroup()
        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If LV.SelectedItems.Count < 1 Then
            MessageBox.Show("Must Select Alarm And Event Group to Delete", "No Alarm And Event Group Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' An enabled Apply button means unsaved edits, and the user must agree to abort them
        ' before the delete continues.
        If btnApplyChanges.IsEnabled Then
            If Not MessageBox.Show("Abort Recent Changes", "Select Apply Changes to Save Changes", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
                Exit Sub
            End If
        End If
        ' Apply is disabled before the delete confirmation, so it stays disabled even if the user
        ' then declines the delete.
        btnApplyChanges.IsEnabled = False
        If Not MessageBox.Show("Delete Alarm And Event Group", "Delete Selected Alarm And Event Group", MessageBoxButton.YesNo, MessageBoxImage.Question).Equals(MessageBoxResult.Yes) Then
            Exit Sub
        End If
        Dim ListItem As New ListViewItem
        ' The group name is the text of the selected list item's content, not its Tag.
        Dim AEGroup As String = CType(LV.SelectedItem, ListViewItem).Content.Text
        ' These values are used only by the legacy calls, wrapped inside a "DeleteAEOPCServer"
        ' request.
        Dim InputValues As Object() = New Object() {1, AEGroup}
        Dim up = GetNetworkUserAndPassword(m_SelectedNetworkNode)
        Dim ResultsArray() As String = Nothing
        ' Below version 195 no request is sent at all, and the item is only removed from the list.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 195 Then
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim up2 = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    ' The protobuf layout is the same as the import's, with the single group name
                    ' in StringValue and no packing step at any version.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim ms As New IO.MemoryStream
                        Dim typevarpass As New Ver_User_Pass_String
                        typevarpass.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            typevarpass.UserName = up2.User
                            typevarpass.EncryptedPassword = up2.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                typevarpass.UserName = ""
                                typevarpass.EncryptedPassword = ABFunctions.ComputeABAsString(up2.User, up2.PasswordEncrypted)
                            End If
                        End If
                        typevarpass.StringValue = AEGroup
                        ProtoBuf.Serializer.Serialize(ms, typevarpass)
                        Dim InputValue = ms.ToArray
                        ms = New IO.MemoryStream
                        Dim PB As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            PB.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            PB.LDCMode = OASLDCMode.Command_on_LDC
                            PB.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            PB.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        PB.CommandNumber = FENREVELCommandCodes.DeleteAlarmNotificationGroup
                        PB.DataAsBytes = InputValue
                        ProtoBuf.Serializer.Serialize(ms, PB)
                        Dim InputParameters = ms.ToArray
                        Dim OutputResults = m_OPCWCF.SecureFENREVELProtobuf(InputParameters, up.User, up.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        ms = New IO.MemoryStream(OutputResults)
                        ResultsArray = ProtoBuf.Serializer.Deserialize(Of String())(ms)
                    ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                        ResultsArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(2, 1, m_RemoteSCADAHostNameSelected, "", "SecureSetWelreZoObject", New Object() {1, up2.User, up2.PasswordEncrypted, "DeleteAEOPCServer", InputValues})))
                    Else
                        ResultsArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(1, "SecureSetWelreZoObject", New Object() {1, up2.User, up2.PasswordEncrypted, "DeleteAEOPCServer", InputValues})))
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If
            ' A Nothing result means the call threw or was never made; in either case the list
            ' entry stays.
            If ResultsArray Is Nothing Then
                MessageBox.Show("Error in Deleting Alarm And Event Group", "Alarm And Event Group Not Removed from " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            ElseIf ResultsArray(0) <> "Success" Then
                MessageBox.Show(ResultsArray(1), "Alarm And Event Group Not Removed from " + OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
        End If
        ' This line is reached only after a "Success" reply or on versions below 195.
        LV.Items.RemoveAt(LV.SelectedIndex)
        PromptForSaveChanges = True
        btnAddGroup.IsEnabled = False
        ' Resets the form's selection and edit flags, together with the buttons, after the entry
        ' is removed.
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
    End Sub

#End Region

End Class
