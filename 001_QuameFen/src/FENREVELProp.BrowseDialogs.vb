' Fetches configuration paths from the connected server and opens the browse dialogs that return a
' tag, group, OPC item or AE OPC server name to this property control. Every method first finds
' the enclosing PropertyForm (GetGroup also accepts a WindowOneClickDataLogging) and reads the
' node, remote host, version and m_OPCWCF from it. GetLastUsedFile picks a protobuf packet or an
' object-array call from the server version, and on any failure clears that form's connection
' state. GetTag and GetGroup keep one TagBrowser per node and host key and reuse it. GetOPCItem
' shares a single module-level browser and raises TAG_OPCItemSelected with the properties the user
' asked for.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.IO
Imports FENREVEL_DriverLibrary.ClassProperty
Imports System.ServiceModel
Imports Newtonsoft.Json
Imports Microsoft.Win32


Partial Public Class FENREVELProp
    Inherits Control


#Region "  Browse Events   "


#End Region


    ''' <summary>
    ''' Returns the last-used path for one kind of configuration file, or "" on an unknown kind, a
    ''' missing PropertyForm, an old server or any exception. Each listed kind pairs a call name
    ''' with a command number; for example "Reports" gives Caption
    ''' "GetLastUsedReportConfigurationFilePath" and CmdNumber 120.
    ''' </summary>
    Private Function GetLastUsedFile(FileType As String) As String
        'FileType: Tags, Reports, Security, AlarmLog, AlarmNotification, DataLog, Recipes, DataRoute

        Dim CmdNumber As Short = 0
        Dim Caption As String = ""
        ' UDP is set for the four kinds (UDPBroadcast, UDPReceive, RemoteSCADAHost, AEOPCServers)
        ' whose name is sent as an argument to GetWelreZoObject.
        Dim UDP As Boolean = False


        ' A FileType not listed here leaves Caption empty and CmdNumber 0.
        Select Case FileType
            Case "Tags"
                Caption = "GetLastUsedTagConfigurationFilePath"
                CmdNumber = 118
            Case "Reports"
                Caption = "GetLastUsedReportConfigurationFilePath"
                CmdNumber = 120
            Case "Security"
                Caption = "GetLastUsedSecurityConfigurationFilePath"
                CmdNumber = 122
            Case "AlarmLog"
                Caption = "GetLastUsedAlarmDBConfigurationFilePath"
                CmdNumber = 124
            Case "AlarmNotification"
                Caption = "GetLastUsedAlarmNotificationConfigurationFilePath"
                CmdNumber = 126
            Case "DataLog"
                Caption = "GetLastUsedDBConfigurationFilePath"
                CmdNumber = 128
            Case "Recipes"
                Caption = "GetLastUsedRecipeConfigurationFilePath"
                CmdNumber = 130
            Case "DataRoute"
                Caption = "GetLastUsedDataRouteConfigurationFilePath"
                CmdNumber = 390
            Case "UDPBroadcast"
                Caption = "LastUsedUDPBroadcastConfigurationFilePath"
                CmdNumber = 132
                UDP = True
            Case "UDPReceive"
                Caption = "LastUsedUDPReceiveConfigurationFilePath"
                CmdNumber = 133
                UDP = True
            Case "RemoteSCADAHost"
                Caption = "LastUsedRemoteSCADAHostServersConfigurationFilePath"
                CmdNumber = 134
                UDP = True
            Case "AEOPCServers"
                Caption = "LastUsedAEOPCServersConfigurationFilePath"
                CmdNumber = 135
                UDP = True
        End Select


        ' Unknown kinds stop here, before any form lookup or network call.
        If Caption = "" Then Return ""

        Dim TagName As String = ""
        ' All connection state is read from the enclosing PropertyForm, so without one there is
        ' nothing to query.
        Dim PF As PropertyForm = FindParent(Of PropertyForm)(Me)

        If PF Is Nothing Then Return ""
        Try

            ' In the shown code these credentials are passed only on the protobuf path.
            Dim Pa As ClassUserAndPassword = GetNetworkUserAndPassword(PF.m_SelectedNetworkNode)

            ' Servers at version 300 or above that accept protobuf get a FENREVELPacket and return
            ' the path directly. The older object-array calls below are then skipped.
            If PF.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And PF.m_OPCWCF.UseProtobuf() Then

                Dim memStream As New MemoryStream
                Dim p As New FENREVELPacket
                ' A non-empty remote host switches the packet to the V2 plugin version as a remote
                ' request to that host. The same test is passed as the last argument of
                ' SecureFENREVELProtobuf.
                If PF.m_RemoteSCADAHostNameSelected <> "" Then

                    p.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    p.LDCMode = LDC_Handling_Modes.Remote_Request
                    p.LDCHost = PF.m_RemoteSCADAHostNameSelected
                Else
                    p.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                p.CommandNumber = CmdNumber

                ' The packet is serialized with protobuf-net, sent with the user and encrypted
                ' password, and the reply is read back as a single protobuf string.
                ProtoBuf.Serializer.Serialize(memStream, p)
                Dim data() As Byte = memStream.ToArray


                Dim B() As Byte = PF.m_OPCWCF.SecureFENREVELProtobuf(data, Pa.User, Pa.PasswordEncrypted, PF.m_RemoteSCADAHostNameSelected <> "")

                Dim MS2 As New IO.MemoryStream(B)

                TagName = ProtoBuf.Serializer.Deserialize(Of String)(MS2)


                Return TagName

            End If

            ' For the UDP and AE server kinds, Caption is passed as an argument to
            ' GetWelreZoObject. For the other kinds, Caption is itself the call name.
            If UDP Then

                ' The object-array calls run only for version 128 or above. Below that, TagName
                ' stays "" and is returned. For example, a version-200 server gets the array call,
                ' and a version-100 server gets no call.
                If PF.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                    If PF.m_RemoteSCADAHostNameSelected <> "" Then
                        ' The remote form wraps the call as {2, 1, host, "", name, args} and the
                        ' local form as {1, name, args}. Element 0 of the decoded reply is the
                        ' path.
                        TagName = ClassByteConvert.FromByte(PF.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, PF.m_RemoteSCADAHostNameSelected, "", "GetWelreZoObject", New Object() {1, Caption}})))(0)

                    Else
                        TagName = ClassByteConvert.FromByte(PF.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "GetWelreZoObject", New Object() {1, Caption}})))(0)

                    End If
                End If
            Else

                ' This uses the same version gate as the UDP branch, but Caption is the call name
                ' and the argument array holds only 1.
                If PF.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                    If PF.m_RemoteSCADAHostNameSelected <> "" Then
                        TagName = ClassByteConvert.FromByte(PF.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, PF.m_RemoteSCADAHostNameSelected, "", Caption, New Object() {1}})))(0)

                    Else
                        TagName = ClassByteConvert.FromByte(PF.m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, Caption, New Object() {1}})))(0)

                    End If
                End If

            End If
            Return TagName
        Catch ex As Exception

            ' Any exception tears down the form's connection. The node button turns firebrick, the
            ' live-data-cloud button goes back to dark grey, and LDC, host, both versions and
            ' m_OPCWCF are cleared.
            PF.btnSelectNetworkNode.Background = Brushes.Firebrick
            PF.btnSelectLiveDataCloud.Background = New SolidColorBrush(Color.FromArgb(255, 43, 43, 43))
            PF.LDCIsSelected = False
            PF.m_RemoteSCADAHostNameSelected = ""
            PF.m_LastSelectedWelreZoVersion = 0
            PF.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
            PF.m_OPCWCF = Nothing
            Return ""
        End Try

        Return TagName

    End Function
    ''' <summary>
    ''' Opens a tag browser for the form's node and host and returns the chosen tag, or "" when
    ''' cancelled or when no PropertyForm exists.
    ''' </summary>
    Private Function GetTag() As String

        Dim PF As PropertyForm = FindParent(Of PropertyForm)(Me)
        If PF IsNot Nothing Then

            ' This is the cache key. For example, node "PC1" with no remote host gives "PC1_+_",
            ' so each node and host pair keeps its own browser and its state.
            Dim NN As String = PF.m_SelectedNetworkNode & "_+_" & PF.m_RemoteSCADAHostNameSelected

            Dim TB As TagBrowser
            If ColTagBrowseProp.Contains(NN) Then
                TB = ColTagBrowseProp(NN)
            Else
                TB = New TagBrowser
                TB.Init()

                TB.parentMainWindow = PF.parentMainWindow
                TB.EnableAddMultipleTags(False, False)
                TB.FENREVELEngineNetworkNode = PF.m_SelectedNetworkNode
                TB.FENREVELEngineRemoteSCADAHost = PF.m_RemoteSCADAHostNameSelected

                ' The node is selected only when Init left the combo empty, and a remote host is
                ' selected only when one is set.
                If TB.ComboBoxNetworkNodes.Text = "" Then
                    TB.ComboBoxNetworkNodes.Text = PF.m_SelectedNetworkNode
                    TB.SelectNetworkNode()
                    If PF.m_RemoteSCADAHostNameSelected <> "" Then
                        TB.ComboBoxRemoteSCADANodes.Text = PF.m_RemoteSCADAHostNameSelected
                        TB.SelectRemoteSCADANode()
                    End If
                End If

                ColTagBrowseProp.Add(NN, TB)

            End If

            ' Done and OKSelected are reset before each show so that a reused browser does not
            ' return its previous result. After ShowDialog, the loop polls Done every 100 ms on
            ' this thread.
            TB.Done = False
            TB.OKSelected = False
            TB.ShowDialog()
            While TB.Done = False
                'Loop
                System.Threading.Thread.Sleep(100)
            End While
            If TB.OKSelected Then
                Return TB.TextBoxTag.Text
            End If
        End If

        Return ""

    End Function
    ''' <summary>
    ''' Works like GetTag but with a separate cache, ColGroupBrowseProp, and browsers limited to
    ''' groups.
    ''' </summary>
    Private Function GetGroup() As String

        Dim PF As PropertyForm = FindParent(Of PropertyForm)(Me)
        ' One Click data logging's window holds no PropertyForm: there the node and host are the window's.
        Dim OC As WindowOneClickDataLogging = FindParent(Of WindowOneClickDataLogging)(Me)
        If PF IsNot Nothing OrElse OC IsNot Nothing Then
            ' The PropertyForm's node and host take precedence when both parents exist.
            Dim Node As String = If(PF Is Nothing, OC.m_NetworkNode, PF.m_SelectedNetworkNode)
            Dim Host As String = If(PF Is Nothing, OC.m_RemoteSCADAHost, PF.m_RemoteSCADAHostNameSelected)

            Dim NN As String = Node & "_+_" & Host
            Dim TB As TagBrowser

            If ColGroupBrowseProp.Contains(NN) Then
                TB = ColGroupBrowseProp(NN)
            Else

                TB = New TagBrowser
                TB.Init()
                TB.BrowseGroupsOnly = True
                ' Without a PropertyForm, the application's main window is used. TryCast yields
                ' Nothing if it is not a MainWindow.
                TB.parentMainWindow = If(PF Is Nothing, TryCast(Application.Current.MainWindow, MainWindow), PF.parentMainWindow)
                TB.EnableAddMultipleTags(False, False)
                TB.FENREVELEngineNetworkNode = Node
                TB.FENREVELEngineRemoteSCADAHost = Host
                If TB.ComboBoxNetworkNodes.Text = "" Then
                    TB.ComboBoxNetworkNodes.Text = Node
                    TB.SelectNetworkNode()
                    If Host <> "" Then
                        TB.ComboBoxRemoteSCADANodes.Text = Host
                        TB.SelectRemoteSCADANode()
                    End If
                End If
                ColGroupBrowseProp.Add(NN, TB)
            End If

            TB.Done = False
            TB.OKSelected = False

            TB.ShowDialog()
            While TB.Done = False
                'Loop
                System.Threading.Thread.Sleep(100)
            End While
            If TB.OKSelected Then
                Return TB.TextBoxTag.Text
            End If
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Returns the chosen OPC item text, "" on cancel, or Nothing when no PropertyForm exists.
    ''' </summary>
    Private Function GetOPCItem() As String

        Dim PF As PropertyForm = FindParent(Of PropertyForm)(Me)

        If PF IsNot Nothing Then

            Dim PL As New List(Of Object)

            ' OPCBrowse is one shared module-level dialog, so the connection fields are copied in
            ' from this form before each show.
            ModuleNetworkConnect.OPCBrowse.OPCWCF = PF.m_OPCWCF
            ModuleNetworkConnect.OPCBrowse.RemoteSCADAHostNameSelected = PF.m_RemoteSCADAHostNameSelected
            ModuleNetworkConnect.OPCBrowse.m_LastSelectedWelreZoVersion = PF.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA
            ModuleNetworkConnect.OPCBrowse.Done = False
            ModuleNetworkConnect.OPCBrowse.OKSelected = False
            ModuleNetworkConnect.OPCBrowse.CheckIfNewServer(PF.m_SelectedNetworkNode, PF.m_RemoteSCADAHostNameSelected)
            ModuleNetworkConnect.OPCBrowse.ShowDialog()

            ' Ty is the property-name prefix for the edited item; an unmatched PropName keeps
            ' "Value_". For example, "HiHi_OPCItem" gives "HiHi_", so a scan rate is added as
            ' "HiHi_OPCUpdateRate".
            Dim Ty As String = "Value_"
            Select Case m_Prop.PropName
                Case "Value_OPCItem"
                    Ty = "Value_"
                Case "HiHi_OPCItem"
                    Ty = "HiHi_"
                Case "Hi_OPCItem"
                    Ty = "Hi_"
                Case "Lo_OPCItem"
                    Ty = "Lo_"
                Case "LoLo_OPCItem"
                    Ty = "LoLo_"
                Case "Dig_OPCItem"
                    Ty = "Dig_"
                Case "ROC_OPCItem"
                    Ty = "ROC_"
                Case "Value_TargetOPCItem"
                    Ty = "Value_Target"
            End Select


            ' This waits for the shared dialog to set Done, checking every 100 ms.
            While ModuleNetworkConnect.OPCBrowse.Done = False
                'Loop
                System.Threading.Thread.Sleep(100)
            End While
            If ModuleNetworkConnect.OPCBrowse.OKSelected Then

                ' PL is a flat list of alternating name and value entries, in the order data type,
                ' update rate, description, units, enumeration. It is filled only when Get
                ' Properties is checked and PropName contains Ty.
                If ModuleNetworkConnect.OPCBrowse.CheckBoxGetProperties.IsChecked Then
                    If m_Prop.PropName.Contains(Ty) Then

                        If Ty = "Value_" Then

                            If ModuleNetworkConnect.OPCBrowse.CheckBoxGetPropertiesDataType.IsChecked AndAlso ModuleNetworkConnect.OPCBrowse.ComboBoxGetPropertiesOPCDataType.SelectedIndex > -1 Then
                                PL.Add("Value_DataType")
                                PL.Add(ModuleNetworkConnect.OPCBrowse.ComboBoxGetPropertiesOPCDataType.Text)
                            End If

                        End If

                        If ModuleNetworkConnect.OPCBrowse.CheckBoxGetPropertiesScanRate.IsChecked Then
                            PL.Add(Ty & "OPCUpdateRate")
                            PL.Add(ModuleNetworkConnect.OPCBrowse.TextBoxGetPropertiesOPCUpdateRate.Text)
                        End If

                        ' Target items skip description and units.
                        If Ty <> "Value_Target" Then


                            If ModuleNetworkConnect.OPCBrowse.CheckBoxGetPropertiesDescription.IsChecked Then
                                PL.Add(Ty & "Desc")
                                PL.Add(ModuleNetworkConnect.OPCBrowse.TextBoxGetPropertiesDescription.Text)
                            End If

                            If ModuleNetworkConnect.OPCBrowse.CheckBoxGetPropertiesUnits.IsChecked Then
                                PL.Add(Ty & "Units")
                                PL.Add(ModuleNetworkConnect.OPCBrowse.TextBoxGetPropertiesUnits.Text)
                            End If
                        End If
                        If Ty = "Value_" Then
                            If ModuleNetworkConnect.OPCBrowse.CheckBoxGetPropertiesEUType.IsChecked Then
                                ' EU type index 1 marks the value as enumerated and adds the EU
                                ' info text. If data type is also checked, a second
                                ' "Value_DataType" pair with 11 is appended after any earlier one.
                                ' Any other index adds only "Value_OPCEnumerated" set to False.
                                If ModuleNetworkConnect.OPCBrowse.ComboBoxGetPropertiesEUType.SelectedIndex = 1 Then
                                    PL.Add("Value_OPCEnumerated")
                                    PL.Add(ModuleNetworkConnect.OPCBrowse.CheckBoxGetPropertiesEUType.IsChecked)
                                    PL.Add("Value_OPCEnumeratedValues")
                                    PL.Add(ModuleNetworkConnect.OPCBrowse.TextBoxEUInfo.Text)

                                    If ModuleNetworkConnect.OPCBrowse.CheckBoxGetPropertiesDataType.IsChecked Then
                                        PL.Add("Value_DataType")
                                        PL.Add(11)
                                    End If
                                Else
                                    PL.Add("Value_OPCEnumerated")
                                    PL.Add(False)
                                End If

                            End If


                        End If

                    End If

                    ' The event is raised on every OK, even when PL is empty because properties
                    ' were not requested.
                    RaiseEvent TAG_OPCItemSelected(Me, PL)

                End If
                Return ModuleNetworkConnect.OPCBrowse.TextBoxOPCItem.Text
            Else
                Return ""
            End If
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds a new FormBrowseOPCTag on each call, hides its item-list, filter, specification and
    ''' property controls, and reuses it to pick an AE OPC server. It returns "" on cancel and
    ''' Nothing when no PropertyForm exists.
    ''' </summary>
    Private Function GetOPCAEServer() As String

        Dim PF As PropertyForm = FindParent(Of PropertyForm)(Me)

        If PF IsNot Nothing Then

            Dim TB As New FormBrowseOPCTag
            TB.ListViewOPCItems.Visibility = Visibility.Collapsed
            TB.textBoxRSLinx.Visibility = Visibility.Collapsed
            TB.label_Copy.Content = "AE OPC Server"
            TB.CheckBoxGetProperties.Visibility = Visibility.Collapsed
            TB.TextBoxFilter.Visibility = Visibility.Collapsed
            TB.labelFilterBranches.Visibility = Visibility.Collapsed
            TB.ComboBoxOPCSpecification.Visibility = Visibility.Collapsed
            TB.BrowseAEServers()
            Dim PL As New List(Of Object)


            TB.OPCWCF = PF.m_OPCWCF
            TB.RemoteSCADAHostNameSelected = PF.m_RemoteSCADAHostNameSelected
            TB.m_LastSelectedWelreZoVersion = PF.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA

            ' ShowDialog returns a nullable Boolean here, and only True returns the chosen server
            ' text.
            If TB.ShowDialog().Value Then

                Return TB.TextBoxOPCItem.Text

            Else
                Return ""
            End If
        End If

        Return Nothing


    End Function

End Class
