' Drives a WPF dialog that browses OPC servers and their branches through the IOPCWCF service
' proxy given to the constructor, and stores the node, server and reference path of the chosen
' item in Friend fields. The tree is built lazily. RefreshBrowseView seeds the Local and Network
' roots, and the Selected handlers on each item fetch one level on its first selection through
' ShowNetworkNodes, ShowServers or OPCServerSelected. Before each remote step the service version
' is probed again into m_LastSelectedWelreZoVersion, and that value picks the wire form: a
' protobuf FENREVELPacket sent through SecureFENREVELProtobuf, or an object array sent through
' SecureWelreZo. Replies are string arrays that start with "Success" or with an error marker
' followed by a message. Remote calls stay off until the one-shot timer started by the Loaded
' handler ticks.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports MahApps.Metro.Controls
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Xceed.Wpf.Toolkit

Imports System.ServiceModel
Imports System.ComponentModel

''' <summary>
''' Created with a service proxy, a network node name and a remote SCADA host name. An empty host
''' name selects the V1 packet form for the main plugin; a non-empty one routes every request
''' through that host.
''' </summary>
Public Class FormBrowseMultipleOPCItems
  Inherits MahApps.Metro.Controls.MetroWindow

  Private itemforList As ListViewItem
  ''' <summary>
  ''' False while RefreshBrowseView rebuilds the tree. Selection handlers that run in that window
  ''' (OPCNodeSelect and the branch fetch in OPCServerSelected) skip their work.
  ''' </summary>
  Private EnableBrowseSelection As Boolean
  ''' <summary>
  ''' Proxy used for every version probe and browse request. mLastUsedOPCWCF holds the proxy last
  ''' recorded by CheckIfDifferentWelreZo, and that proxy receives the disconnect requests when the
  ''' node or host changes.
  ''' </summary>
  Private m_OPCWCF As IOPCWCF
  Private mLastUsedOPCWCF As IOPCWCF
  ''' <summary>
  ''' False until TimerSetLastSelectedNode first ticks. While it is False, ShowServers,
  ''' ShowNetworkNodes, OPCNodeSelect and the fetch part of OPCServerSelected do nothing.
  ''' </summary>
  Private EnableOPCCalls As Boolean
  Private m_GetPropertiesForOPCItemReady As Boolean = False

  ''' <summary>
  ''' These three fields hold the result of the browse: the node, server and reference path of the
  ''' current selection. SetVisibleStateforAdd(False) empties all three each time it hides OK.
  ''' </summary>
  Friend m_LastNodeNameForOPCItems As String
  Friend m_LastServerNameForOPCItems As String
  Friend m_LastReferencePathForOPCItems As String
  ''' <summary>
  ''' Last version number the service reported. 0 means unknown, and that makes the next probe try
  ''' the protobuf GetVersion request first. The remote features below are gated on thresholds of
  ''' this value: 2, 9, 12, 60, 128, 300 and 311.
  ''' </summary>
  Friend m_LastSelectedWelreZoVersion As Integer = 0

  ''' <summary>
  ''' The selected node and host are compared with their last-used counterparts.
  ''' CheckIfDifferentWelreZo uses that comparison to decide whether to disconnect from the previous
  ''' service and rebuild the tree.
  ''' </summary>
  Private m_NetworkNodeNameSelected As String = ""
  Private m_LastUsedNetworkNodeSelected As String = ""

  Private m_RemoteSCADAHostNameSelected As String = ""
  Private m_LastUsedRemoteSCADAHostNameSelected As String = ""

  ''' <summary>
  ''' Cache for LocalInstanceGUID. An empty value means no id has been generated yet for this
  ''' window.
  ''' </summary>
  Private m_InstanceGUIDFromForm As String = ""

  Friend ValuesAreReady As Boolean
  Friend ListOfTags As New ArrayList
  Friend ListOfOPCItems As New ArrayList
  Friend ListOfDataTypes As New ArrayList
  Friend ListOfDataSource As New ArrayList
  Friend ListOfUpdateRate As New ArrayList
  Friend ListOfDescription As New ArrayList
  Friend ListOfUnits As New ArrayList
  Friend ListOfTrendPoint As New ArrayList
  Friend ListOfHighRange As New ArrayList
  Friend ListOfLowRange As New ArrayList
  Friend ListOfReadOnly As New ArrayList
  Friend ListOfGain As New ArrayList
  Friend ListOfOffset As New ArrayList

  ''' <summary>
  ''' Maps the Local and Network roots and each network node name to its tree item, so a Selected
  ''' handler can find the item from the name shown in its header. It is cleared on every refresh.
  ''' Dictionary.Add throws on a repeated key, so node names must be unique and must differ from
  ''' "Local" and "Network".
  ''' </summary>
  Private m_OPCTreeViewItems As New Dictionary(Of String, FrameworkElement)
  Private m_SelectedOPCServerName As String



  ''' <summary>
  ''' One-shot timer. Its Tick handler disables it on the first tick and only then turns remote
  ''' calls on.
  ''' </summary>
  Friend WithEvents TimerSetLastSelectedNode As New Forms.Timer

  ''' <summary>
  ''' Set once the Network root has been asked for its nodes, so the list is requested once per
  ''' tree. RefreshBrowseView resets it.
  ''' </summary>
  Private m_NetworkSelected As Boolean

  ''' <summary>
  ''' Names the target group on the label. A name containing "_" gets an extra leading "_" because a
  ''' WPF label treats the first underscore in its string content as an access-key marker. For
  ''' "line_1" the content becomes "Add Tags to group_line_1"; the marker is spent on the added
  ''' underscore, and "line_1" keeps its own.
  ''' </summary>
  Friend Sub SetGroupName(NewGroupNameToAddTags As String)
    If NewGroupNameToAddTags = "" Then
      Me.LabelAddTagsToGroup.Content = "Add Tags to root level of service"
    Else
      If NewGroupNameToAddTags.Contains("_") Then NewGroupNameToAddTags = "_" & NewGroupNameToAddTags
      Me.LabelAddTagsToGroup.Content = "Add Tags to group" & NewGroupNameToAddTags
    End If
  End Sub

  ''' <summary>
  ''' Shows or hides the OK button and the group label together. Hiding also empties the three
  ''' m_Last...ForOPCItems fields. The Nothing check covers calls made before the XAML elements are
  ''' connected.
  ''' </summary>
  Private Sub SetVisibleStateforAdd(SetAsVisible As Boolean)

    If Me.ButtonOK IsNot Nothing Then
      If SetAsVisible Then
        Me.ButtonOK.Visibility = Visibility.Visible
        Me.LabelAddTagsToGroup.Visibility = Visibility.Visible

      Else
        m_LastNodeNameForOPCItems = ""
        m_LastServerNameForOPCItems = ""
        m_LastReferencePathForOPCItems = ""
        Me.ButtonOK.Visibility = Visibility.Hidden
        Me.LabelAddTagsToGroup.Visibility = Visibility.Hidden
      End If
    End If

  End Sub


  ''' <summary>
  ''' Fills the data-type list, probes the service version, then runs CheckIfDifferentWelreZo and
  ''' RefreshBrowseView in that order. Failures inside the probe are caught and leave the version at
  ''' 0.
  ''' </summary>
  Friend Sub New(ByRef OPCWCF As IOPCWCF, NetworkNodeSelected As String, RemoteSCADAHostNameSelected As String)

    ' This call is required by the designer.
    InitializeComponent()

    'Need to add virtualizing for performance improvement
    Me.TreeViewOPCBrowseItems.SetValue(VirtualizingStackPanel.IsVirtualizingProperty, True)
    ' Recycling reuses item containers as they scroll out of view instead of creating new ones.
    Me.TreeViewOPCBrowseItems.SetValue(VirtualizingStackPanel.VirtualizationModeProperty, VirtualizationMode.Recycling)

    m_NetworkNodeNameSelected = NetworkNodeSelected
    m_RemoteSCADAHostNameSelected = RemoteSCADAHostNameSelected

    ' Add any initialization after the InitializeComponent() call.

    m_OPCWCF = OPCWCF

    ComboBoxGetPropertiesOPCDataType.Items.Clear()

    ComboBoxGetPropertiesOPCDataType.Items.Add("Double Float")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Single Float")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Signed Byte")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Unsigned Byte")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Short Integer")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Unsigned Short Integer")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Integer")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Unsigned Integer")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Long Integer")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Unsigned Long Integer")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Boolean")
    ComboBoxGetPropertiesOPCDataType.Items.Add("String")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Array Double")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Array Integer")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Array String")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Array Single")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Array Byte")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Array Bool")
    ComboBoxGetPropertiesOPCDataType.Items.Add("Object")

    ' Index 18 is the nineteenth and last entry, "Object".
    ComboBoxGetPropertiesOPCDataType.SelectedIndex = 18

    'Need to get the version for the correct WelreZo DLL
    Dim TheUserAndPassword As ClassUserAndPassword
    ' These credentials are looked up once for the network node and passed with each transport
    ' call in the probe below.
    TheUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

    Try

      Dim UseOldMethod As Boolean = False

      ' This first probe checks the proxy's own FENREVELVersion, because
      ' m_LastSelectedWelreZoVersion is still 0 here; later probes use the stored value instead.
      If m_OPCWCF.FENREVELVersion >= 300 And m_OPCWCF.UseProtobuf Then 'New method

        Try

          Dim ProtobufStream1 As New System.IO.MemoryStream
          Dim CommandNumber As Integer = 6  'GetVersion
          ' The request has two layers. The command payload, here only the integer 6, is
          ' serialized on its own; its bytes become DataAsBytes of an outer FENREVELPacket, which
          ' is serialized again before sending.
          ProtoBuf.Serializer.Serialize(Of Integer)(ProtobufStream1, CommandNumber) 'Put the request into the structure
          Dim CommandData As Byte() = ProtobufStream1.ToArray 'Convert the structure to a byte array
          Dim ProtobufStream2 As New System.IO.MemoryStream
          Dim SendStruct As New FENREVELPacket

          ' With a remote SCADA host, the packet is marked for the V2 plugin and carries the host
          ' name; otherwise the V1 form is used. The last argument to SecureFENREVELProtobuf
          ' repeats this choice as a Boolean.
          If m_RemoteSCADAHostNameSelected <> "" Then
            SendStruct.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
            SendStruct.LDCMode = LDC_Handling_Modes.Remote_Request
            SendStruct.LDCHost = m_RemoteSCADAHostNameSelected
          Else
            SendStruct.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
          End If

          SendStruct.CommandNumber = command.GetFENREVELVersion
          SendStruct.DataAsBytes = CommandData
          ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2, SendStruct) 'Put the request into the structure
          Dim CommandForSending As Byte() = ProtobufStream2.ToArray
          Dim ReturnBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
          Dim ReturnVersion As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(ReturnBytes))

          ' A reply below 1 is treated as no answer and falls back to the older object-array call.
          ' An exception anywhere in this block does the same.
          If ReturnVersion.FENREVELVersion < 1 Then
            UseOldMethod = True
          Else
            m_LastSelectedWelreZoVersion = ReturnVersion.FENREVELVersion
          End If

        Catch ex As Exception

          UseOldMethod = True

        End Try

      Else

        UseOldMethod = True

      End If
      ' Older transport: the arguments go into an object array serialized by ClassByteConvert.
      ' Local calls use {1, method name, arguments}; remote calls use {2, 1, host, "", method
      ' name, arguments}, so the method name moves from slot 1 to slot 4.
      If UseOldMethod Then


        Dim InputArgs(2) As Object
        Dim CommandNumberInput(0) As Object
        CommandNumberInput(0) = 6

        If m_RemoteSCADAHostNameSelected <> "" Then
          InputArgs = New Object(5) {}
          InputArgs(0) = 2
          InputArgs(1) = 1
          InputArgs(2) = m_RemoteSCADAHostNameSelected
          InputArgs(3) = "" 'm_RemoteSCADAInstanceId
          InputArgs(4) = "GetVersion"
          InputArgs(5) = CommandNumberInput
        Else
          InputArgs(0) = 1
          InputArgs(1) = "GetVersion"
          InputArgs(2) = CommandNumberInput
        End If

        Dim OPCItems As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))

        ' The first element of the decoded reply is taken as the version number.
        m_LastSelectedWelreZoVersion = OPCItems(0)

      End If


    Catch ex As Exception
      ' A failure in either transport leaves version 0, the unknown state that later probes treat
      ' as a reason to try protobuf first.
      m_LastSelectedWelreZoVersion = 0
    End Try

    ' Runs before the tree is built so that a change of node or host is detected. On the first
    ' call the last-used fields are still empty, so a non-empty node or host counts as a change
    ' and triggers a refresh of its own.
    CheckIfDifferentWelreZo()

    RefreshBrowseView()

  End Sub

  ''' <summary>
  ''' Generated lazily once per dialog, so every request from this window carries the same id. The
  ''' disconnect in CheckIfDifferentWelreZo depends on that. The value is 16 random bytes in Guid
  ''' string form.
  ''' </summary>
  Private Function LocalInstanceGUID() As String
    If m_InstanceGUIDFromForm = "" Then
      Dim objguid As Guid
      Dim bytebuf(15) As Byte
      Dim bytes As New RNGCryptoServiceProvider
      bytes.GetBytes(bytebuf)
      objguid = New Guid(bytebuf)
      m_InstanceGUIDFromForm = objguid.ToString
    End If
    Return m_InstanceGUIDFromForm
  End Function

  ''' <summary>
  ''' Resets the tree to the two fixed roots, Local and Network. It also clears everything tied to
  ''' the old tree: the item map, the network-loaded flag, and the selection fields through
  ''' SetVisibleStateforAdd. No children are fetched here; each root loads its level on its first
  ''' selection.
  ''' </summary>
  Private Sub RefreshBrowseView()

    Dim NewItem As New TreeViewItem

    EnableBrowseSelection = False

    If Me.TreeViewOPCBrowseItems IsNot Nothing Then
      Me.TreeViewOPCBrowseItems.Items.Clear()
    Else
      ' A TreeView created here is not placed in the window's visual tree.
      Me.TreeViewOPCBrowseItems = New TreeView
    End If

    m_GetPropertiesForOPCItemReady = False

    m_NetworkSelected = False
    m_OPCTreeViewItems.Clear()


    Dim LabelLocal As New Label
    LabelLocal.Style = FindResource("LabelStyleMonitor")
    LabelLocal.Content = "Local"
    Dim LocalTreeItem As New TreeViewItem
    ' Tags identify item kinds throughout the dialog: "Local", "Network", "NetworkNode", "Server",
    ' and "Folder!" plus a branch tag. Handlers compare SelectedItem.Tag with these strings
    ' because Selected is a bubbling routed event and also reaches the handler on every ancestor
    ' item.
    AddHandler LocalTreeItem.Selected, AddressOf LocalOPCSelected
    LocalTreeItem.Tag = "Local"
    LocalTreeItem.Header = LabelLocal
    Me.TreeViewOPCBrowseItems.Items.Add(LocalTreeItem)
    m_OPCTreeViewItems.Add("Local", LocalTreeItem)

    Dim LabelNetwork As New Label
    LabelNetwork.Style = FindResource("LabelStyleNetwork")
    LabelNetwork.Content = "Network"
    Dim NetworkTreeItem As New TreeViewItem
    AddHandler NetworkTreeItem.Selected, AddressOf NetworkOPCSelected
    NetworkTreeItem.Tag = "Network"
    NetworkTreeItem.Header = LabelNetwork
    Me.TreeViewOPCBrowseItems.Items.Add(NetworkTreeItem)
    m_OPCTreeViewItems.Add("Network", NetworkTreeItem)


    EnableBrowseSelection = True

    SetVisibleStateforAdd(False)
  End Sub

#Region "OPC Connections"
  ''' <summary>
  ''' Fires for the Local item and, by bubbling, for any selection beneath it. The Tag check limits
  ''' the work to the Local item itself, and the child-count check loads its servers only once.
  ''' </summary>
  Private Sub LocalOPCSelected()
    If Me.TreeViewOPCBrowseItems.SelectedItem.Tag = "Local" Then
      SetVisibleStateforAdd(False)
      If CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem).Items.Count < 1 Then
        ShowServers(CType(Me.m_OPCTreeViewItems("Local"), TreeViewItem))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Loads the servers of a network node on its first selection. The header holds the node name,
  ''' possibly with an extra "_" prefix added by ShowNetworkNodes; stripping one leading "_" gives
  ''' back the dictionary key, so header "_node_a" becomes "node_a".
  ''' </summary>
  Private Sub NetworkOPCServerSelected()

    If Me.TreeViewOPCBrowseItems.SelectedItem.Tag = "NetworkNode" Then
      SetVisibleStateforAdd(False)
      If CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem).Items.Count < 1 Then
        Dim NodeName As String = CStr(Me.TreeViewOPCBrowseItems.SelectedItem.Header.Content)
        If NodeName.StartsWith("_") Then NodeName = NodeName.Remove(0, 1)
        ShowServers(CType(Me.m_OPCTreeViewItems(NodeName), TreeViewItem))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Fetches the OPC server list for a root item (Local or a network node) and adds one "Server"
  ''' child per name. It checks again for a change of node or host and probes the version again. The
  ''' list request is issued only when the version is at least 128: protobuf command 282 from
  ''' version 300 on, the SecureGetListOfOPCServers3 call below that. Errors are shown in a message
  ''' box.
  ''' </summary>
  Private Sub ShowServers(ByRef RootNode As TreeViewItem)
    If EnableOPCCalls Then

      Dim AppGUID As String

      Dim NodeAddress As String
      ' NodeAddress is empty for the Local root. Its value also decides the "L" or "R" prefix of
      ' AppGUID.
      If RootNode.Tag = "NetworkNode" Then
        NodeAddress = RootNode.Header.Content
        If NodeAddress.StartsWith("_") Then NodeAddress = NodeAddress.Remove(0, 1)
      Else
        NodeAddress = ""
      End If


      CheckIfDifferentWelreZo()


      'Need to get the version for the correct WelreZo DLL
      Dim TheUserAndPassword As ClassUserAndPassword
      TheUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

      Try

        Dim UseOldMethod As Boolean = False

        ' VB And binds tighter than Or, so this reads (version >= 300 And UseProtobuf) Or version
        ' < 1. Protobuf is tried when the service is new enough or when the version is still
        ' unknown.
        If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Or m_LastSelectedWelreZoVersion < 1 Then 'New method

          Try

            Dim ProtobufStream1 As New System.IO.MemoryStream
            Dim CommandNumber As Integer = 6  'GetVersion
            ProtoBuf.Serializer.Serialize(Of Integer)(ProtobufStream1, CommandNumber) 'Put the request into the structure
            Dim CommandData As Byte() = ProtobufStream1.ToArray 'Convert the structure to a byte array
            Dim ProtobufStream2 As New System.IO.MemoryStream
            Dim SendStruct As New FENREVELPacket

            If m_RemoteSCADAHostNameSelected <> "" Then
              SendStruct.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
              SendStruct.LDCMode = LDC_Handling_Modes.Remote_Request
              SendStruct.LDCHost = m_RemoteSCADAHostNameSelected
            Else
              SendStruct.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
            End If

            SendStruct.CommandNumber = command.GetFENREVELVersion
            SendStruct.DataAsBytes = CommandData
            ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2, SendStruct) 'Put the request into the structure
            Dim CommandForSending As Byte() = ProtobufStream2.ToArray
            Dim ReturnBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
            Dim ReturnVersion As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(ReturnBytes))

            If ReturnVersion.FENREVELVersion < 1 Then
              UseOldMethod = True
            Else
              m_LastSelectedWelreZoVersion = ReturnVersion.FENREVELVersion
            End If

          Catch ex As Exception

            UseOldMethod = True

          End Try

        Else

          UseOldMethod = True

        End If
        If UseOldMethod Then

          Dim InputArgs(2) As Object
          Dim CommandNumberInput(0) As Object
          CommandNumberInput(0) = 6

          If m_RemoteSCADAHostNameSelected <> "" Then
            InputArgs = New Object(5) {}
            InputArgs(0) = 2
            InputArgs(1) = 1
            InputArgs(2) = m_RemoteSCADAHostNameSelected
            InputArgs(3) = "" 'm_RemoteSCADAInstanceId
            InputArgs(4) = "GetVersion"
            InputArgs(5) = CommandNumberInput
          Else
            InputArgs(0) = 1
            InputArgs(1) = "GetVersion"
            InputArgs(2) = CommandNumberInput
          End If

          Dim OPCItems As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))

          m_LastSelectedWelreZoVersion = OPCItems(0)

        End If

      Catch ex As Exception
        ' If even the fallback probe throws, no list is requested and the root keeps no children,
        ' so the child-count check in the Selected handler lets a later selection try again.
        Return
      End Try

      If m_LastSelectedWelreZoVersion >= 2 Then
        If NodeAddress = "" Then
          ' AppGUID joins a location letter, the module-wide instance id and this window's id. The
          ' same two strings are sent again in the disconnect requests in CheckIfDifferentWelreZo.
          AppGUID = "L" & ModuleNetworkConnect.InstanceGUID & LocalInstanceGUID()
        Else
          AppGUID = "R" & ModuleNetworkConnect.InstanceGUID & LocalInstanceGUID()
        End If

        Dim WCFResult2 As String()

        Dim TheServerOutput As String()

        If m_LastSelectedWelreZoVersion >= 12 Then
          Dim OPCSpec As Integer
          ' Only the older SecureGetListOfOPCServers3 call passes this index. The protobuf request
          ' below sends SpecVersion 0 and an empty node name.
          OPCSpec = ComboBoxOPCSpecification.SelectedIndex

          If m_LastSelectedWelreZoVersion >= 60 Then
            If m_LastSelectedWelreZoVersion >= 128 Then

              Dim TheServerUserAndPassword As ClassUserAndPassword
              ' A second set of credentials, looked up per node and host, goes inside the request
              ' body. TheUserAndPassword above authenticates the transport call.
              TheServerUserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)

              Try


                If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then 'New method

                  Dim ProtobufStream1 As New System.IO.MemoryStream
                  Dim SendStruct As New Get_List_Of_OPCServers_3
                  SendStruct.Version = 1
                  ' Below version 311, the body carries the user and encrypted password as stored.
                  ' From 311 on, a remote host gets an empty user with the ComputeABAsString
                  ' result as the password, and a local request carries neither.
                  If m_LastSelectedWelreZoVersion < 311 Then
                    SendStruct.UserName = TheServerUserAndPassword.User
                    SendStruct.EncryptedPassword = TheServerUserAndPassword.PasswordEncrypted
                  ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    SendStruct.UserName = ""
                    SendStruct.EncryptedPassword = ABFunctions.ComputeABAsString(TheServerUserAndPassword.User, TheServerUserAndPassword.PasswordEncrypted)
                  End If
                  SendStruct.NodeName = ""
                  SendStruct.SendAppGUID = AppGUID
                  SendStruct.SpecVersion = 0 'OPCSpec
                  ProtoBuf.Serializer.Serialize(Of Get_List_Of_OPCServers_3)(ProtobufStream1, SendStruct) 'Put the request into the structure
                  Dim CommandData As Byte() = ProtobufStream1.ToArray 'Convert the structure to a byte array
                  Dim ProtobufStream2 As New System.IO.MemoryStream
                  Dim SendStruct2 As New FENREVELPacket

                  If m_RemoteSCADAHostNameSelected <> "" Then
                    SendStruct2.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    SendStruct2.LDCMode = LDC_Handling_Modes.Remote_Request
                    SendStruct2.LDCHost = m_RemoteSCADAHostNameSelected
                  Else
                    SendStruct2.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                  End If

                  SendStruct2.CommandNumber = 282
                  SendStruct2.DataAsBytes = CommandData
                  ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2, SendStruct2) 'Put the request into the structure
                  Dim CommandForSending As Byte() = ProtobufStream2.ToArray

                  Dim TheCryptResults As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))

                  Dim ProblemWithCert As Boolean = False

                  ' From version 311 on, the reply bytes go through ConfigUnPack before they are
                  ' deserialized. The call takes the ComputeABAsString result plus a base instance
                  ' id: that same computed string for a remote host, the proxy's BaseInstanceID
                  ' for a local one.
                  If m_LastSelectedWelreZoVersion >= 311 Then

                    Dim BaseInstanceID As String = ""

                    If m_RemoteSCADAHostNameSelected <> "" Then
                      BaseInstanceID = ABFunctions.ComputeABAsString(TheServerUserAndPassword.User, TheServerUserAndPassword.PasswordEncrypted)
                    Else
                      BaseInstanceID = m_OPCWCF.BaseInstanceID
                    End If

                    Try
                      TheCryptResults = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(TheServerUserAndPassword.User, TheServerUserAndPassword.PasswordEncrypted), BaseInstanceID, TheCryptResults)
                    Catch ex As Exception
                      ' An unpack failure is turned into an ordinary error reply, so the
                      ' message-box path below shows "Invalid security access." instead of letting
                      ' the exception escape.
                      Dim ErrorMessage As String() = {"Error", "Invalid security access."}
                      WCFResult2 = ErrorMessage
                      ProblemWithCert = True
                    End Try

                  End If

                  If Not ProblemWithCert Then
                    WCFResult2 = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(TheCryptResults))
                  End If

                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                  Dim InputArgs As Object()
                  Dim CommandNumberInput(5) As Object
                  CommandNumberInput(0) = 1
                  CommandNumberInput(1) = TheServerUserAndPassword.User
                  CommandNumberInput(2) = TheServerUserAndPassword.PasswordEncrypted
                  CommandNumberInput(3) = NodeAddress
                  CommandNumberInput(4) = AppGUID
                  CommandNumberInput(5) = OPCSpec
                  InputArgs = New Object(5) {}
                  InputArgs(0) = 2
                  InputArgs(1) = 1
                  InputArgs(2) = m_RemoteSCADAHostNameSelected
                  InputArgs(3) = "" 'm_RemoteSCADAInstanceId
                  InputArgs(4) = "SecureGetListOfOPCServers3"
                  InputArgs(5) = CommandNumberInput
                  WCFResult2 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))
                Else
                  Dim InputArgs As Object()
                  Dim CommandNumberInput(5) As Object
                  CommandNumberInput(0) = 1
                  CommandNumberInput(1) = TheServerUserAndPassword.User
                  CommandNumberInput(2) = TheServerUserAndPassword.PasswordEncrypted
                  CommandNumberInput(3) = NodeAddress
                  CommandNumberInput(4) = AppGUID
                  CommandNumberInput(5) = OPCSpec
                  InputArgs = New Object(2) {}
                  InputArgs(0) = 1
                  InputArgs(1) = "SecureGetListOfOPCServers3"
                  InputArgs(2) = CommandNumberInput
                  WCFResult2 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))
                End If

              Catch ex As Exception
                ' Resetting to 0 makes the next probe start with the protobuf GetVersion request.
                ' WCFResult2 stays Nothing here, and the check below reports that as an error.
                m_LastSelectedWelreZoVersion = 0
              End Try

            End If

            ' Replies follow one convention: element 0 is "Success" followed by the payload, or
            ' anything else with the message in element 1.
            If WCFResult2 Is Nothing Then
              Dim ErrorString As String = "Error Returning OPC Server List"
              Xceed.Wpf.Toolkit.MessageBox.Show(ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
              Return
            End If
            If WCFResult2(0) = "Success" Then
              ' Drops the leading "Success". {"Success","SrvA","SrvB"} has length 3, so the new
              ' array's upper bound is 1 and it receives "SrvA" and "SrvB".
              ReDim TheServerOutput(WCFResult2.GetLength(0) - 2)
              For i = 1 To WCFResult2.GetLength(0) - 1
                TheServerOutput(i - 1) = WCFResult2(i)
              Next
            Else
              Xceed.Wpf.Toolkit.MessageBox.Show(WCFResult2(1), "Error Returning OPC Server List", MessageBoxButton.OK, MessageBoxImage.Error)
              Return
            End If
          End If
        End If

        ' A second error form, where the payload itself starts with "Error" followed by a message.
        If TheServerOutput.GetLength(0) > 1 AndAlso TheServerOutput(0) = "Error" Then
          Xceed.Wpf.Toolkit.MessageBox.Show(TheServerOutput(1), "Error Returning OPC Server List", MessageBoxButton.OK, MessageBoxImage.Error)
          Return
        End If
        For Each ServerName As String In TheServerOutput

          Dim LabelLocal As New Label
          LabelLocal.Style = FindResource("LabelStyleDarkOPC")
          ' Uses the same access-key prefix as SetGroupName. Code that reads the header strips one
          ' leading "_" to recover the server name.
          If ServerName.Contains("_") Then
            LabelLocal.Content = "_" & ServerName
          Else
            LabelLocal.Content = ServerName
          End If

          Dim LocalTreeItem As New TreeViewItem
          AddHandler LocalTreeItem.Selected, AddressOf OPCServerSelected
          LocalTreeItem.Tag = "Server"

          LocalTreeItem.Header = LabelLocal
          RootNode.Items.Add(LocalTreeItem)

          ' Expanding the root and each new server item shows the new level at once. Server items
          ' stay empty until OPCServerSelected fills them.
          RootNode.IsExpanded = True
          LocalTreeItem.IsExpanded = True
        Next


      End If
    End If
  End Sub

  ''' <summary>
  ''' Loads the network node list on the Network root's first selection. Later selections, and
  ''' events bubbling up from deeper items, are filtered out by the Tag and child-count checks.
  ''' </summary>
  Private Sub NetworkOPCSelected()
    If Me.TreeViewOPCBrowseItems.SelectedItem.Tag = "Network" Then
      SetVisibleStateforAdd(False)
      If CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem).Items.Count < 1 Then
        ShowNetworkNodes(CType(Me.m_OPCTreeViewItems("Network"), TreeViewItem))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Fetches the names of network nodes and adds one "NetworkNode" item per name, also registering
  ''' each in m_OPCTreeViewItems. It uses protobuf command 279 from version 300 on and
  ''' SecureGetListOfNetworkNodes below that. Nothing is requested below version 128.
  ''' </summary>
  Private Sub ShowNetworkNodes(ByRef RootNode As TreeViewItem)

    Dim LocalTreeItem As TreeViewItem

    If Not m_NetworkSelected Then

      ' Set before the EnableOPCCalls check, so a selection made before the timer fires also marks
      ' the list as loaded. Only RefreshBrowseView clears the flag again.
      m_NetworkSelected = True

      If EnableOPCCalls Then

        Dim TheNodes As String()

        Dim WCFResult2 As String()

        Dim TheUserAndPassword As ClassUserAndPassword
        TheUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

        Try

          ' Runs first so that any change of node or host is handled before new items are added.
          CheckIfDifferentWelreZo()


          If m_LastSelectedWelreZoVersion >= 60 Then
            If m_LastSelectedWelreZoVersion >= 128 Then

              Dim TheServerUserAndPassword As ClassUserAndPassword
              TheServerUserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)

              Try

                If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then 'New method

                  Dim ProtobufStream2 As New System.IO.MemoryStream
                  Dim SendStruct2 As New Ver_User_Pass
                  SendStruct2.Version = 1
                  If m_LastSelectedWelreZoVersion < 311 Then
                    SendStruct2.UserName = TheServerUserAndPassword.User
                    SendStruct2.EncryptedPassword = TheServerUserAndPassword.PasswordEncrypted
                  ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    SendStruct2.UserName = ""
                    SendStruct2.EncryptedPassword = ABFunctions.ComputeABAsString(TheServerUserAndPassword.User, TheServerUserAndPassword.PasswordEncrypted)
                  End If
                  ProtoBuf.Serializer.Serialize(Of Ver_User_Pass)(ProtobufStream2, SendStruct2)
                  Dim CommandData As Byte() = ProtobufStream2.ToArray
                  Dim ProtobufStream2B As New System.IO.MemoryStream
                  Dim SendStruct2B As New FENREVELPacket

                  If m_RemoteSCADAHostNameSelected <> "" Then
                    SendStruct2B.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    SendStruct2B.LDCMode = LDC_Handling_Modes.Remote_Request
                    SendStruct2B.LDCHost = m_RemoteSCADAHostNameSelected
                  Else
                    SendStruct2B.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                  End If

                  SendStruct2B.CommandNumber = 279
                  SendStruct2B.DataAsBytes = CommandData

                  ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2B, SendStruct2B) 'Put the request into the structure
                  Dim CommandForSending As Byte() = ProtobufStream2B.ToArray
                  Dim TheCryptResults As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))

                  Dim ProblemWithCert As Boolean = False

                  If m_LastSelectedWelreZoVersion >= 311 Then

                    Dim BaseInstanceID As String = ""

                    If m_RemoteSCADAHostNameSelected <> "" Then
                      BaseInstanceID = ABFunctions.ComputeABAsString(TheServerUserAndPassword.User, TheServerUserAndPassword.PasswordEncrypted)
                    Else
                      BaseInstanceID = m_OPCWCF.BaseInstanceID
                    End If

                    Try
                      TheCryptResults = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(TheServerUserAndPassword.User, TheServerUserAndPassword.PasswordEncrypted), BaseInstanceID, TheCryptResults)
                    Catch ex As Exception
                      Dim ErrorMessage As String() = {"Error", "Invalid security access."}
                      WCFResult2 = ErrorMessage
                      ProblemWithCert = True
                    End Try

                  End If

                  If Not ProblemWithCert Then
                    WCFResult2 = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(TheCryptResults))
                  End If

                ElseIf m_RemoteSCADAHostNameSelected <> "" Then

                  Dim InputArgs As Object()
                  Dim CommandNumberInput(2) As Object

                  CommandNumberInput(0) = 1
                  CommandNumberInput(1) = TheServerUserAndPassword.User
                  CommandNumberInput(2) = TheServerUserAndPassword.PasswordEncrypted
                  InputArgs = New Object(5) {}
                  InputArgs(0) = 2
                  InputArgs(1) = 1
                  InputArgs(2) = m_RemoteSCADAHostNameSelected
                  InputArgs(3) = "" 'm_RemoteSCADAInstanceId
                  InputArgs(4) = "SecureGetListOfNetworkNodes"
                  InputArgs(5) = CommandNumberInput
                  WCFResult2 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))

                Else

                  Dim InputArgs As Object()
                  Dim CommandNumberInput(2) As Object

                  CommandNumberInput(0) = 1
                  CommandNumberInput(1) = TheServerUserAndPassword.User
                  CommandNumberInput(2) = TheServerUserAndPassword.PasswordEncrypted
                  InputArgs = New Object(2) {}
                  InputArgs(0) = 1
                  InputArgs(1) = "SecureGetListOfNetworkNodes"
                  InputArgs(2) = CommandNumberInput
                  WCFResult2 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))

                End If

              Catch ex As Exception
                m_LastSelectedWelreZoVersion = 0
              End Try


            End If

            ' Nothing here means the request threw, or the version was too low for it to be sent.
            If WCFResult2 Is Nothing Then
              Dim ErrorMessage2 As String = "Error obtaining Network Nodes from " & ModuleNetworkConnect.OEM_Engine_Service
              Xceed.Wpf.Toolkit.MessageBox.Show(ErrorMessage2, "Error", MessageBoxButton.OK, MessageBoxImage.Error)

            ElseIf WCFResult2(0) = "Success" Then
              ReDim TheNodes(WCFResult2.GetLength(0) - 2)
              For i = 1 To WCFResult2.GetLength(0) - 1
                TheNodes(i - 1) = WCFResult2(i)
              Next
            Else
              Xceed.Wpf.Toolkit.MessageBox.Show(WCFResult2(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
          End If

        Catch ex As Exception

          ' An unexpected exception leaves the Network root empty while m_NetworkSelected stays
          ' set, so the nodes are fetched again only after a refresh.
          Return

        End Try


        If TheNodes IsNot Nothing Then
          For Each NodeName As String In TheNodes
            LocalTreeItem = New TreeViewItem

            Dim LabelLocal As New Label
            LabelLocal.Style = FindResource("LabelStyleFolder")
            If NodeName.Contains("_") Then
              LabelLocal.Content = "_" & NodeName
            Else
              LabelLocal.Content = NodeName
            End If

            LocalTreeItem.Header = LabelLocal

            AddHandler LocalTreeItem.Selected, AddressOf NetworkOPCServerSelected
            LocalTreeItem.Tag = "NetworkNode"
            RootNode.Items.Add(LocalTreeItem)
            ' The key is the plain node name, not the header, which may carry the extra "_".
            ' NetworkOPCServerSelected strips that prefix before looking the item up.
            m_OPCTreeViewItems.Add(NodeName, LocalTreeItem)
          Next
        End If
        TreeViewOPCBrowseItems.Items.SortDescriptions.Clear()
        RootNode.IsExpanded = True
      End If


    End If
  End Sub

  ''' <summary>
  ''' Rebuilds the tree from the two roots, discarding every fetched level and the current
  ''' selection.
  ''' </summary>
  Private Sub ButtonRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRefresh.Click
    RefreshBrowseView()
  End Sub

  ''' <summary>
  ''' Selected handler for branch items. Because the event bubbles, it runs once for each branch
  ''' item between the selection and its server, each time with the same selected item.
  ''' </summary>
  Private Sub BranchSelected()
    OPCNodeSelect(CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem))
  End Sub
#End Region


  ''' <summary>
  ''' Works out the node, server and reference path of a selected branch and stores them in the
  ''' m_Last...ForOPCItems fields. It clears them first and returns early for root and node items.
  ''' It then walks up to the "Server" ancestor and from there to its root, and probes the version
  ''' again. Only a successful probe lets the node and server names be written. Children are not
  ''' fetched here; OPCServerSelected does that.
  ''' </summary>
  Private Sub OPCNodeSelect(ByRef SelectedNode As TreeViewItem)

    If EnableBrowseSelection Then
      If EnableOPCCalls Then

        m_LastNodeNameForOPCItems = ""
        m_LastServerNameForOPCItems = ""
        m_LastReferencePathForOPCItems = ""
        m_GetPropertiesForOPCItemReady = False
        If SelectedNode Is Nothing Then
          SetVisibleStateforAdd(False)
          Return
        Else

          'Node Name has to go through this weird code to make sure nothing weird is going on. (Must be a sub node from a specific OPC client.
          'Need to get server name and move up until get data branch
          Dim ServerOBJ As TreeViewItem
          ServerOBJ = SelectedNode
          ' Root and node items have no server above them, so there is no selection to record.
          If ServerOBJ.Tag = "Local" Or ServerOBJ.Tag = "Network" Or ServerOBJ.Tag = "NetworkNode" Then
            SetVisibleStateforAdd(False)
            Return
          End If
          ' Climbs to the nearest "Server" ancestor. Reaching the top without finding one hides OK
          ' and returns.
          While ServerOBJ.Tag <> "Server"
            Try
              ServerOBJ = ServerOBJ.Parent
              If ServerOBJ Is Nothing Then
                SetVisibleStateforAdd(False)
                Return
              End If
            Catch
            End Try
          End While

          Dim NextOBJ As TreeViewItem
          NextOBJ = ServerOBJ
          ' Confirms that the server sits under a Local, Network or NetworkNode item.
          While NextOBJ.Tag <> "Local" And NextOBJ.Tag <> "Network" And NextOBJ.Tag <> "NetworkNode"
            NextOBJ = NextOBJ.Parent
            If NextOBJ Is Nothing Then
              SetVisibleStateforAdd(False)
              Return
            End If
          End While

          Dim ServerName As String = CType(ServerOBJ.Header.Content, String)
          If ServerName.StartsWith("_") Then
            ServerName = ServerName.Remove(0, 1)
          End If

          SetVisibleStateforAdd(True)

          Dim NetworkNode As TreeViewItem

          NetworkNode = CType(ServerOBJ.Parent, TreeViewItem)
          Dim NodeName As String
          If NetworkNode.Tag = "NetworkNode" Then
            If NetworkNode.Header.Content <> "127.0.0.1" Then
              ServerName = NetworkNode.Header.Content() + "." + ServerName
              If ServerName.StartsWith("_") Then
                ServerName = ServerName.Remove(0, 1)
              End If
            End If
            NodeName = NetworkNode.Header.Content
            If NodeName.StartsWith("_") Then
              NodeName = NodeName.Remove(0, 1)
            End If
          Else
            NodeName = ""
          End If

          Dim ReferencePath As String
          ' A server item has an empty reference path. A branch uses the text after "Folder!" in
          ' its tag. If that text is empty, the path is rebuilt by cutting the server's full path
          ' and one separator off the item's full path: with header names giving
          ' "Local\Srv1\Dev\Sub" and "Local\Srv1", the result is "Dev\Sub".
          If SelectedNode.Tag = "Server" Then
            ReferencePath = ""
          Else
            Dim TheTag As String = CType(SelectedNode.Tag, String)

            'Need to handle /Tag
            If TheTag.Substring(0, 7) = "Folder!" Then
              ReferencePath = TheTag.Substring(7)
              If ReferencePath = "" Then
                ReferencePath = GetFullPath(CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem)).Remove(0, GetFullPath(ServerOBJ).Length + 1)
              End If
            Else
              ReferencePath = GetFullPath(CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem)).Remove(0, GetFullPath(ServerOBJ).Length + 1)
            End If

          End If
          m_LastReferencePathForOPCItems = ReferencePath

          Dim TheUserAndPassword As ClassUserAndPassword
          TheUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

          Try

            Dim UseOldMethod As Boolean = False

            ' The same version probe as in ShowServers. If it throws, the method returns before
            ' the node and server names are stored.
            If (m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf) Or m_LastSelectedWelreZoVersion < 1 Then 'New method

              Try

                Dim ProtobufStream1 As New System.IO.MemoryStream
                Dim CommandNumber As Integer = 6  'GetVersion
                ProtoBuf.Serializer.Serialize(Of Integer)(ProtobufStream1, CommandNumber) 'Put the request into the structure
                Dim CommandData As Byte() = ProtobufStream1.ToArray 'Convert the structure to a byte array
                Dim ProtobufStream2 As New System.IO.MemoryStream
                Dim SendStruct As New FENREVELPacket

                If m_RemoteSCADAHostNameSelected <> "" Then
                  SendStruct.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                  SendStruct.LDCMode = LDC_Handling_Modes.Remote_Request
                  SendStruct.LDCHost = m_RemoteSCADAHostNameSelected
                Else
                  SendStruct.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If

                SendStruct.CommandNumber = command.GetFENREVELVersion
                SendStruct.DataAsBytes = CommandData
                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2, SendStruct) 'Put the request into the structure
                Dim CommandForSending As Byte() = ProtobufStream2.ToArray
                Dim ReturnBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
                Dim ReturnVersion As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(ReturnBytes))

                If ReturnVersion.FENREVELVersion < 1 Then
                  UseOldMethod = True
                Else
                  m_LastSelectedWelreZoVersion = ReturnVersion.FENREVELVersion
                End If

              Catch ex As Exception

                UseOldMethod = True

              End Try

            Else

              UseOldMethod = True

            End If
            If UseOldMethod Then

              Dim InputArgs(2) As Object
              Dim CommandNumberInput(0) As Object
              CommandNumberInput(0) = 6

              If m_RemoteSCADAHostNameSelected <> "" Then
                InputArgs = New Object(5) {}
                InputArgs(0) = 2
                InputArgs(1) = 1
                InputArgs(2) = m_RemoteSCADAHostNameSelected
                InputArgs(3) = "" 'm_RemoteSCADAInstanceId
                InputArgs(4) = "GetVersion"
                InputArgs(5) = CommandNumberInput
              Else
                InputArgs(0) = 1
                InputArgs(1) = "GetVersion"
                InputArgs(2) = CommandNumberInput
              End If

              Dim OPCItems As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))

              m_LastSelectedWelreZoVersion = OPCItems(0)

            End If

          Catch ex As Exception
            Return
          End Try


          m_LastNodeNameForOPCItems = NodeName
          m_LastServerNameForOPCItems = ServerName
        End If
      End If
    End If

  End Sub

  ''' <summary>
  ''' Selected handler on server items; through bubbling it also runs for every branch below a
  ''' server. It shows OK and records the node, server and reference path. On the first selection of
  ''' an item with no children, it fetches that item's branches and adds them as "Folder!" items,
  ''' using protobuf command 284 from version 300 on and SecureGetOPCBranches4 below that.
  ''' </summary>
  Private Sub OPCServerSelected()

    SetVisibleStateforAdd(True)

    m_SelectedOPCServerName = CType(Me.TreeViewOPCBrowseItems.SelectedItem.Header.Content, String)
    If m_SelectedOPCServerName.StartsWith("_") Then
      m_SelectedOPCServerName = m_SelectedOPCServerName.Remove(0, 1)
    End If

    ' Only items with no children are fetched, so each branch is loaded once.
    ' EnableBrowseSelection skips the fetch while the tree is being rebuilt.
    If CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem).Items.Count <= 0 AndAlso EnableBrowseSelection Then
      Dim NextIteme As TreeViewItem
      NextIteme = CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem)
      If NextIteme.Tag = "Local" Or NextIteme.Tag = "NetworkNode" Then
        m_LastNodeNameForOPCItems = ""
        m_LastServerNameForOPCItems = ""
        m_LastReferencePathForOPCItems = ""
        ShowServers(NextIteme)
        Me.TreeViewOPCBrowseItems.SelectedItem.Node.Expand()
        Me.TreeViewOPCBrowseItems.SelectedItem.Node = Me.TreeViewOPCBrowseItems.SelectedItem.Node
        Return
      ElseIf NextIteme.Tag = "Network" Then
        m_LastNodeNameForOPCItems = ""
        m_LastServerNameForOPCItems = ""
        m_LastReferencePathForOPCItems = ""
        ShowNetworkNodes(NextIteme)
        Me.TreeViewOPCBrowseItems.SelectedItem.Node.Expand()
        Me.TreeViewOPCBrowseItems.SelectedItem.Node = Me.TreeViewOPCBrowseItems.SelectedItem.Node
        Return
      Else
        ' Climbs from the selected item to its server so that the server and node names come from
        ' the right ancestor.
        While NextIteme.Tag <> "Server"
          NextIteme = NextIteme.Parent
          If NextIteme Is Nothing Then
            Return
          End If
        End While
      End If


      Dim ServerName As String = CType(NextIteme.Header.Content, String)
      If ServerName.StartsWith("_") Then
        ServerName = ServerName.Remove(0, 1)
      End If

      Dim NetworkNode As TreeViewItem
      NetworkNode = CType(NextIteme.Parent, TreeViewItem)
      Dim NodeName As String
      If NetworkNode.Tag = "NetworkNode" Then
        If NetworkNode.Header.Content <> "127.0.0.1" Then
          ServerName = NetworkNode.Header.Content() + "." + ServerName
          If ServerName.StartsWith("_") Then
            ServerName = ServerName.Remove(0, 1)
          End If
        End If
        NodeName = NetworkNode.Header.content()
        If NodeName.StartsWith("_") Then
          NodeName = NodeName.Remove(0, 1)
        End If
      Else
        NodeName = ""
      End If

      ' Stored before the fetch, so the selection is recorded even if the branch request fails.
      m_LastNodeNameForOPCItems = NodeName
      m_LastServerNameForOPCItems = ServerName

      Dim ReferencePath As String
      ' Same reference path rule as in OPCNodeSelect, measured against the server item found
      ' above.
      If Me.TreeViewOPCBrowseItems.SelectedItem.Tag = "Server" Then
        ReferencePath = ""
        m_LastReferencePathForOPCItems = ""
      Else
        Dim TheTag As String = CType(Me.TreeViewOPCBrowseItems.SelectedItem.Tag, String)

        'Need to handle /Tag
        If TheTag.Substring(0, 7) = "Folder!" Then
          ReferencePath = TheTag.Substring(7)
          If ReferencePath = "" Then
            ReferencePath = GetFullPath(CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem)).Remove(0, GetFullPath(NextIteme).Length + 1)
          End If
        Else
          ReferencePath = GetFullPath(CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem)).Remove(0, GetFullPath(NextIteme).Length + 1)
        End If

      End If



      If EnableOPCCalls Then

        Dim AppGUID As String

        'Need to get the version for the correct WelreZo DLL
        Dim TheUserAndPassword As ClassUserAndPassword
        TheUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

        Try

          Dim UseOldMethod As Boolean = False

          If (m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf) Or m_LastSelectedWelreZoVersion < 1 Then 'New method

            Try

              Dim ProtobufStream1 As New System.IO.MemoryStream
              Dim CommandNumber As Integer = 6  'GetVersion
              ProtoBuf.Serializer.Serialize(Of Integer)(ProtobufStream1, CommandNumber) 'Put the request into the structure
              Dim CommandData As Byte() = ProtobufStream1.ToArray 'Convert the structure to a byte array
              Dim ProtobufStream2 As New System.IO.MemoryStream
              Dim SendStruct As New FENREVELPacket

              If m_RemoteSCADAHostNameSelected <> "" Then
                SendStruct.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                SendStruct.LDCMode = LDC_Handling_Modes.Remote_Request
                SendStruct.LDCHost = m_RemoteSCADAHostNameSelected
              Else
                SendStruct.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
              End If

              SendStruct.CommandNumber = command.GetFENREVELVersion
              SendStruct.DataAsBytes = CommandData
              ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2, SendStruct) 'Put the request into the structure
              Dim CommandForSending As Byte() = ProtobufStream2.ToArray
              Dim ReturnBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
              Dim ReturnVersion As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(ReturnBytes))

              If ReturnVersion.FENREVELVersion < 1 Then
                UseOldMethod = True
              Else
                m_LastSelectedWelreZoVersion = ReturnVersion.FENREVELVersion
              End If

            Catch ex As Exception

              UseOldMethod = True

            End Try

          Else

            UseOldMethod = True

          End If
          If UseOldMethod Then

            Dim InputArgs(2) As Object
            Dim CommandNumberInput(0) As Object
            CommandNumberInput(0) = 6

            If m_RemoteSCADAHostNameSelected <> "" Then
              InputArgs = New Object(5) {}
              InputArgs(0) = 2
              InputArgs(1) = 1
              InputArgs(2) = m_RemoteSCADAHostNameSelected
              InputArgs(3) = "" 'm_RemoteSCADAInstanceId
              InputArgs(4) = "GetVersion"
              InputArgs(5) = CommandNumberInput
            Else
              InputArgs(0) = 1
              InputArgs(1) = "GetVersion"
              InputArgs(2) = CommandNumberInput
            End If

            Dim OPCItems As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))

            m_LastSelectedWelreZoVersion = OPCItems(0)

          End If

        Catch ex As Exception
          Return
        End Try


        ' The AppGUID letter follows the node: "L" under Local, "R" under a network node.
        If NodeName = "" Then
          AppGUID = "L" & ModuleNetworkConnect.InstanceGUID & LocalInstanceGUID()
        Else
          AppGUID = "R" & ModuleNetworkConnect.InstanceGUID & LocalInstanceGUID()
        End If

        Dim TheBranches As String()
        Dim WCFResult2 As String()
        If m_LastSelectedWelreZoVersion >= 12 Then
          If m_LastSelectedWelreZoVersion >= 60 Then
            If m_LastSelectedWelreZoVersion >= 128 Then

              Dim TheServerUserAndPassword As ClassUserAndPassword
              TheServerUserAndPassword = GetUserAndPassword(m_NetworkNodeNameSelected, m_RemoteSCADAHostNameSelected)

              Try

                ' Same request layering, credential rules and reply unpacking as ShowServers, with
                ' command 284 and a Get_OPCBranches_4 body that carries the node, server and
                ' reference path.
                If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then 'New method

                  Dim ProtobufStream1 As New System.IO.MemoryStream
                  Dim SendStruct As New Get_OPCBranches_4
                  SendStruct.Version = 1
                  If m_LastSelectedWelreZoVersion < 311 Then
                    SendStruct.UserName = TheServerUserAndPassword.User
                    SendStruct.EncryptedPassword = TheServerUserAndPassword.PasswordEncrypted
                  ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                    SendStruct.UserName = ""
                    SendStruct.EncryptedPassword = ABFunctions.ComputeABAsString(TheServerUserAndPassword.User, TheServerUserAndPassword.PasswordEncrypted)
                  End If
                  SendStruct.NodeName = NodeName
                  SendStruct.SendAppGUID = AppGUID
                  SendStruct.ServerName = ServerName
                  SendStruct.ReferencePath = ReferencePath
                  ProtoBuf.Serializer.Serialize(Of Get_OPCBranches_4)(ProtobufStream1, SendStruct) 'Put the request into the structure
                  Dim CommandData As Byte() = ProtobufStream1.ToArray 'Convert the structure to a byte array
                  Dim ProtobufStream2 As New System.IO.MemoryStream
                  Dim SendStruct2 As New FENREVELPacket

                  If m_RemoteSCADAHostNameSelected <> "" Then
                    SendStruct2.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    SendStruct2.LDCMode = LDC_Handling_Modes.Remote_Request
                    SendStruct2.LDCHost = m_RemoteSCADAHostNameSelected
                  Else
                    SendStruct2.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                  End If

                  SendStruct2.CommandNumber = 284
                  SendStruct2.DataAsBytes = CommandData
                  ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2, SendStruct2) 'Put the request into the structure
                  Dim CommandForSending As Byte() = ProtobufStream2.ToArray
                  Dim TheCryptResults As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))

                  Dim ProblemWithCert As Boolean = False

                  If m_LastSelectedWelreZoVersion >= 311 Then

                    Dim BaseInstanceID As String = ""

                    If m_RemoteSCADAHostNameSelected <> "" Then
                      BaseInstanceID = ABFunctions.ComputeABAsString(TheServerUserAndPassword.User, TheServerUserAndPassword.PasswordEncrypted)
                    Else
                      BaseInstanceID = m_OPCWCF.BaseInstanceID
                    End If

                    Try
                      TheCryptResults = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(TheServerUserAndPassword.User, TheServerUserAndPassword.PasswordEncrypted), BaseInstanceID, TheCryptResults)
                    Catch ex As Exception
                      Dim ErrorMessage As String() = {"Error", "Invalid security access."}
                      WCFResult2 = ErrorMessage
                      ProblemWithCert = True
                    End Try

                  End If

                  If Not ProblemWithCert Then
                    WCFResult2 = ProtoBuf.Serializer.Deserialize(Of String())(New IO.MemoryStream(TheCryptResults))
                  End If

                ElseIf m_RemoteSCADAHostNameSelected <> "" Then

                  Dim InputArgs As Object()
                  Dim CommandNumberInput(6) As Object

                  CommandNumberInput(0) = 1
                  CommandNumberInput(1) = TheServerUserAndPassword.User
                  CommandNumberInput(2) = TheServerUserAndPassword.PasswordEncrypted
                  CommandNumberInput(3) = NodeName
                  CommandNumberInput(4) = AppGUID
                  CommandNumberInput(5) = ServerName
                  CommandNumberInput(6) = ReferencePath
                  InputArgs = New Object(5) {}
                  InputArgs(0) = 2
                  InputArgs(1) = 1
                  InputArgs(2) = m_RemoteSCADAHostNameSelected
                  InputArgs(3) = "" 'm_RemoteSCADAInstanceId
                  InputArgs(4) = "SecureGetOPCBranches4"
                  InputArgs(5) = CommandNumberInput
                  WCFResult2 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))

                Else

                  Dim InputArgs As Object()
                  Dim CommandNumberInput(6) As Object

                  CommandNumberInput(0) = 1
                  CommandNumberInput(1) = TheServerUserAndPassword.User
                  CommandNumberInput(2) = TheServerUserAndPassword.PasswordEncrypted
                  CommandNumberInput(3) = NodeName
                  CommandNumberInput(4) = AppGUID
                  CommandNumberInput(5) = ServerName
                  CommandNumberInput(6) = ReferencePath
                  InputArgs = New Object(2) {}
                  InputArgs(0) = 1
                  InputArgs(1) = "SecureGetOPCBranches4"
                  InputArgs(2) = CommandNumberInput
                  WCFResult2 = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))

                End If

              Catch ex As Exception
              End Try


            End If

            ' Nothing here means the request threw, or the version was too low for it to be sent;
            ' exceptions in the request block above are caught without any other handling.
            If WCFResult2 Is Nothing Then
              Dim ErrorMessage2 As String = "Error Returning OPC Branches"
              Xceed.Wpf.Toolkit.MessageBox.Show(ErrorMessage2, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
              Return
            ElseIf WCFResult2(0) = "Success" Then
              ReDim TheBranches(WCFResult2.GetLength(0) - 2)
              For i = 1 To WCFResult2.GetLength(0) - 1
                TheBranches(i - 1) = WCFResult2(i)
              Next
            Else
              Xceed.Wpf.Toolkit.MessageBox.Show(WCFResult2(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
              Return
            End If
          End If

          If TheBranches IsNot Nothing Then
            If TheBranches.GetLength(0) > 1 AndAlso TheBranches(0) = "Error" Then
              Xceed.Wpf.Toolkit.MessageBox.Show(TheBranches(1), "Error Returning Branches", MessageBoxButton.OK, MessageBoxImage.Error)
              Return
            End If


            Dim NewItem As TreeViewItem
            NewItem = CType(Me.TreeViewOPCBrowseItems.SelectedItem, TreeViewItem)
            ' Below version 9 the reply is a plain list of names, and each name doubles as its
            ' tag. From version 9 on, the reply alternates name and tag.
            If m_LastSelectedWelreZoVersion < 9 Then
              For Each RootBranchName As String In TheBranches
                Dim LocalTreeItem As New TreeViewItem

                Dim LabelLocal As New Label
                LabelLocal.Style = FindResource("LabelStyleFolder")
                If RootBranchName.Contains("_") Then
                  LabelLocal.Content = "_" & RootBranchName
                Else
                  LabelLocal.Content = RootBranchName
                End If


                AddHandler LocalTreeItem.Selected, AddressOf BranchSelected
                LocalTreeItem.Tag = "Folder!" & RootBranchName
                LocalTreeItem.Header = LabelLocal
                LocalTreeItem.Items.Add(LocalTreeItem)

                m_OPCTreeViewItems.Add(RootBranchName, LocalTreeItem)
                NewItem.Items.Add(LocalTreeItem)

              Next
            Else

              If TheBranches.GetLength(0) > 1 Then

                Dim Counter As Integer = 0
                Dim LocalTreeItem As New TreeViewItem

                ' Reads name/tag pairs. Counter steps by 2 while Counter < Length - 1, so
                ' {"Dev1","T1","Dev2","T2"} gives two items tagged "Folder!T1" and "Folder!T2"; an
                ' odd trailing element is skipped.
                While Counter < TheBranches.GetLength(0) - 1
                  Dim RootBranchName As String = TheBranches(Counter)
                  Counter += 1

                  Dim Tag As String = TheBranches(Counter)
                  Counter += 1

                  LocalTreeItem = New TreeViewItem

                  Dim LabelLocal As New Label
                  LabelLocal.Style = FindResource("LabelStyleFolder")
                  If RootBranchName.Contains("_") Then
                    LabelLocal.Content = "_" & RootBranchName
                  Else
                    LabelLocal.Content = RootBranchName
                  End If

                  LocalTreeItem.Header = LabelLocal

                  AddHandler LocalTreeItem.Selected, AddressOf BranchSelected
                  LocalTreeItem.Tag = "Folder!" & Tag

                  NewItem.Items.Add(LocalTreeItem)

                End While
              End If

            End If
            ' Expands the selected item so its new branches show at once.
            NewItem.IsExpanded = True

          End If
        End If
      End If

    End If

  End Sub

  ''' <summary>
  ''' When the selected node or remote host differs from the one last recorded, tells the previously
  ''' used proxy to drop this window's server connections. It then records the current proxy, node
  ''' and host and rebuilds the tree. The disconnect is sent twice, with the "L" and the "R"
  ''' AppGUID, since browse requests from this window may have used either. Both use protobuf
  ''' command 280 or DisconnectFromServers, and failures are ignored.
  ''' </summary>
  Private Sub CheckIfDifferentWelreZo()
    If m_NetworkNodeNameSelected <> m_LastUsedNetworkNodeSelected Or m_LastUsedRemoteSCADAHostNameSelected <> m_RemoteSCADAHostNameSelected Then
      ' No proxy has been recorded before the first change, so the first call only records the
      ' current values and refreshes.
      If mLastUsedOPCWCF IsNot Nothing Then

        Dim TheUserAndPassword As ClassUserAndPassword
        TheUserAndPassword = GetNetworkUserAndPassword(m_NetworkNodeNameSelected)

        'Need to get the version for the correct WelreZo DLL
        Try

          Dim UseOldMethod As Boolean = False

          ' The version probe goes to the current proxy, m_OPCWCF. The disconnects below go to
          ' mLastUsedOPCWCF and are routed by the last-used host name.
          If m_LastSelectedWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Or m_LastSelectedWelreZoVersion < 1 Then 'New method

            Try

              Dim ProtobufStream1 As New System.IO.MemoryStream
              Dim CommandNumber As Integer = 6  'GetVersion
              ProtoBuf.Serializer.Serialize(Of Integer)(ProtobufStream1, CommandNumber) 'Put the request into the structure
              Dim CommandData As Byte() = ProtobufStream1.ToArray 'Convert the structure to a byte array
              Dim ProtobufStream2 As New System.IO.MemoryStream
              Dim SendStruct As New FENREVELPacket

              If m_RemoteSCADAHostNameSelected <> "" Then
                SendStruct.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                SendStruct.LDCMode = LDC_Handling_Modes.Remote_Request
                SendStruct.LDCHost = m_RemoteSCADAHostNameSelected
              Else
                SendStruct.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
              End If

              SendStruct.CommandNumber = command.GetFENREVELVersion
              SendStruct.DataAsBytes = CommandData
              ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2, SendStruct) 'Put the request into the structure
              Dim CommandForSending As Byte() = ProtobufStream2.ToArray
              Dim ReturnBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_RemoteSCADAHostNameSelected <> ""))
              Dim ReturnVersion As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(ReturnBytes))

              If ReturnVersion.FENREVELVersion < 1 Then
                UseOldMethod = True
              Else
                m_LastSelectedWelreZoVersion = ReturnVersion.FENREVELVersion
              End If

            Catch ex As Exception

              UseOldMethod = True

            End Try

          Else

            UseOldMethod = True

          End If
          If UseOldMethod Then

            Dim InputArgs(2) As Object
            Dim CommandNumberInput(0) As Object
            CommandNumberInput(0) = 6

            If m_RemoteSCADAHostNameSelected <> "" Then
              InputArgs = New Object(5) {}
              InputArgs(0) = 2
              InputArgs(1) = 1
              InputArgs(2) = m_RemoteSCADAHostNameSelected
              InputArgs(3) = "" 'm_RemoteSCADAInstanceId
              InputArgs(4) = "GetVersion"
              InputArgs(5) = CommandNumberInput
            Else
              InputArgs(0) = 1
              InputArgs(1) = "GetVersion"
              InputArgs(2) = CommandNumberInput
            End If

            Dim OPCItems As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs)))

            m_LastSelectedWelreZoVersion = OPCItems(0)

          End If

        Catch ex As Exception
        End Try


        ' Disconnect requests are sent only when the version is above 1.
        If m_LastSelectedWelreZoVersion > 1 Then

          Dim AppGUID As String = "L" & ModuleNetworkConnect.InstanceGUID & LocalInstanceGUID()

          Try

            ' The protobuf form is chosen from the version probed on the current proxy together
            ' with mLastUsedOPCWCF.UseProtobuf.
            If m_LastSelectedWelreZoVersion >= 300 And mLastUsedOPCWCF.UseProtobuf Then 'New method

              Dim ProtobufStream1 As New System.IO.MemoryStream
              Dim SendStruct As New Version_String
              SendStruct.Version = 1
              SendStruct.TheString = AppGUID
              ProtoBuf.Serializer.Serialize(Of Version_String)(ProtobufStream1, SendStruct) 'Put the request into the structure
              Dim CommandData As Byte() = ProtobufStream1.ToArray 'Convert the structure to a byte array
              Dim ProtobufStream2 As New System.IO.MemoryStream
              Dim SendStruct2 As New FENREVELPacket

              If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                SendStruct2.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                SendStruct2.LDCMode = LDC_Handling_Modes.Remote_Request
                SendStruct2.LDCHost = m_LastUsedRemoteSCADAHostNameSelected
              Else
                SendStruct2.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
              End If

              SendStruct2.CommandNumber = 280
              SendStruct2.DataAsBytes = CommandData
              ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2, SendStruct2) 'Put the request into the structure
              Dim CommandForSending As Byte() = ProtobufStream2.ToArray
              mLastUsedOPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_LastUsedRemoteSCADAHostNameSelected <> ""))

            ElseIf m_LastUsedRemoteSCADAHostNameSelected <> "" Then
              Dim InputArgs As Object()
              Dim TestInputArgs(1) As Object
              TestInputArgs(0) = 1
              TestInputArgs(1) = AppGUID
              InputArgs = New Object(5) {}
              InputArgs(0) = 2
              InputArgs(1) = 1
              InputArgs(2) = m_LastUsedRemoteSCADAHostNameSelected
              InputArgs(3) = "" 'm_RemoteSCADAInstanceId
              InputArgs(4) = "DisconnectFromServers"
              InputArgs(5) = TestInputArgs
              mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs))
            Else
              Dim InputArgs As Object()
              Dim TestInputArgs(1) As Object
              TestInputArgs(0) = 1
              TestInputArgs(1) = AppGUID
              InputArgs = New Object(2) {}
              InputArgs(0) = 1
              InputArgs(1) = "DisconnectFromServers"
              InputArgs(2) = TestInputArgs
              mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs))
            End If

          Catch ex As Exception
          End Try

          AppGUID = "R" & ModuleNetworkConnect.InstanceGUID & LocalInstanceGUID()

          Try

            If m_LastSelectedWelreZoVersion >= 300 And mLastUsedOPCWCF.UseProtobuf Then 'New method

              Dim ProtobufStream1 As New System.IO.MemoryStream
              Dim SendStruct As New Version_String
              SendStruct.Version = 1
              SendStruct.TheString = AppGUID
              ProtoBuf.Serializer.Serialize(Of Version_String)(ProtobufStream1, SendStruct) 'Put the request into the structure
              Dim CommandData As Byte() = ProtobufStream1.ToArray 'Convert the structure to a byte array
              Dim ProtobufStream2 As New System.IO.MemoryStream
              Dim SendStruct2 As New FENREVELPacket

              If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                SendStruct2.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                SendStruct2.LDCMode = LDC_Handling_Modes.Remote_Request
                SendStruct2.LDCHost = m_LastUsedRemoteSCADAHostNameSelected
              Else
                SendStruct2.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
              End If

              SendStruct2.CommandNumber = 280
              SendStruct2.DataAsBytes = CommandData
              ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ProtobufStream2, SendStruct2) 'Put the request into the structure
              Dim CommandForSending As Byte() = ProtobufStream2.ToArray
              mLastUsedOPCWCF.SecureFENREVELProtobuf(CommandForSending, TheUserAndPassword.User, TheUserAndPassword.PasswordEncrypted, (m_LastUsedRemoteSCADAHostNameSelected <> ""))

            ElseIf m_LastUsedRemoteSCADAHostNameSelected <> "" Then
              Dim InputArgs As Object()
              Dim TestInputArgs(1) As Object
              TestInputArgs(0) = 1
              TestInputArgs(1) = AppGUID
              InputArgs = New Object(5) {}
              InputArgs(0) = 2
              InputArgs(1) = 1
              InputArgs(2) = m_LastUsedRemoteSCADAHostNameSelected
              InputArgs(3) = "" 'InstanceID
              InputArgs(4) = "DisconnectFromServers"
              InputArgs(5) = TestInputArgs
              mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs))
            Else
              Dim InputArgs As Object()
              Dim TestInputArgs(1) As Object
              TestInputArgs(0) = 1
              TestInputArgs(1) = AppGUID
              InputArgs = New Object(2) {}
              InputArgs(0) = 1
              InputArgs(1) = "DisconnectFromServers"
              InputArgs(2) = TestInputArgs
              mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte(InputArgs))
            End If

          Catch ex As Exception
          End Try

        End If

      End If
      ' After this the two pairs match, so later calls skip everything until a selected value
      ' changes. In this class, those values are assigned only in the constructor.
      mLastUsedOPCWCF = m_OPCWCF
      m_LastUsedRemoteSCADAHostNameSelected = m_RemoteSCADAHostNameSelected
      m_LastUsedNetworkNodeSelected = m_NetworkNodeNameSelected
      RefreshBrowseView()
    End If
  End Sub

  Private Sub ButtonCancel_Click(sender As System.Object, e As System.EventArgs) Handles ButtonCancel.Click

  End Sub


#Region "Get OPC Tag Properties And Tag Naming"
  ''' <summary>
  ''' Turns remote calls off and starts the one-shot timer, so remote browsing begins only at its
  ''' first tick. It also seeds the property fields with defaults formatted as "0.0".
  ''' </summary>
  Private Sub FormBrowseOPCTag_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Loaded

    EnableOPCCalls = False

    ' Changing the index from -1 raises SelectionChanged, which rebuilds the tree through
    ' RefreshBrowseView.
    If ComboBoxOPCSpecification.SelectedIndex < 0 Then
      ComboBoxOPCSpecification.SelectedIndex = 0
    End If

    ' ToString("0.0") uses the current culture, so the decimal separator follows the user's
    ' regional settings.
    TextBoxGetPropertiesOPCUpdateRate.Text = (1.0).ToString("0.0")
    TextBoxGain.Text = (1.0).ToString("0.0")
    TextBoxHighRange.Text = (100.0).ToString("0.0")
    TextBoxLowRange.Text = (0.0).ToString("0.0")
    TextBoxOffset.Text = (0.0).ToString("0.0")

    TimerSetLastSelectedNode.Enabled = True

  End Sub

  ''' <summary>
  ''' Any change of specification discards the tree. ShowServers reads the new index on the next
  ''' server fetch.
  ''' </summary>
  Private Sub ComboBoxOPCSpecification_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles ComboBoxOPCSpecification.SelectionChanged

    RefreshBrowseView() 'Make them reselect on the new spec

  End Sub




  ''' <summary>
  ''' Disabling the timer first makes it fire only once.
  ''' </summary>
  Private Sub TimerSetLastSelectedNode_Tick(sender As Object, e As EventArgs) Handles TimerSetLastSelectedNode.Tick
    TimerSetLastSelectedNode.Enabled = False
    EnableOPCCalls = True
  End Sub

  ''' <summary>
  ''' Each Get Properties check box disables its manual entry field while checked, and any checked
  ''' box shows the slow-properties warning.
  ''' </summary>
  Private Sub CheckBoxGetPropertiesDataType_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBoxGetPropertiesDataType.Click

    ComboBoxGetPropertiesOPCDataType.IsEnabled = Not CheckBoxGetPropertiesDataType.IsChecked
    SetVisibleForSlowPropertiesWarning()
  End Sub

  Private Sub CheckBoxGetPropertiesScanRate_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBoxGetPropertiesScanRate.Click

    TextBoxGetPropertiesOPCUpdateRate.IsEnabled = Not CheckBoxGetPropertiesScanRate.IsChecked
    SetVisibleForSlowPropertiesWarning()
  End Sub

  Private Sub CheckBoxGetPropertiesDescription_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBoxGetPropertiesDescription.Click

    TextBoxGetPropertiesDescription.IsEnabled = Not CheckBoxGetPropertiesDescription.IsChecked
    SetVisibleForSlowPropertiesWarning()
  End Sub

  Private Sub CheckBoxGetPropertiesUnits_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CheckBoxGetPropertiesUnits.Click

    TextBoxGetPropertiesUnits.IsEnabled = Not CheckBoxGetPropertiesUnits.IsChecked
    SetVisibleForSlowPropertiesWarning()
  End Sub

  ''' <summary>
  ''' Opens the troubleshooting page with the shell's default handler. A failure to launch is
  ''' ignored.
  ''' </summary>
  Private Sub ButtonHelpOPCTroubleshoot_Click(sender As System.Object, e As System.EventArgs) Handles ButtonHelpOPCTroubleshoot.Click
    Try
      System.Diagnostics.Process.Start(ModuleNetworkConnect.OEM_Classic_OPC_Server_Troubleshoot_Web_Page)
    Catch ex As Exception
    End Try

  End Sub

#End Region

  ''' <summary>
  ''' IsChecked is a Boolean?. Or over nullable values gives True when any operand is True, and can
  ''' give Nothing when a box is indeterminate. VB's If treats Nothing as False, so the warning
  ''' shows only when at least one box is definitely checked.
  ''' </summary>
  Private Sub SetVisibleForSlowPropertiesWarning()
    Dim WarningVisible As Boolean? = CheckBoxGetPropertiesDataType.IsChecked Or CheckBoxGetPropertiesScanRate.IsChecked Or CheckBoxGetPropertiesDescription.IsChecked Or CheckBoxGetPropertiesUnits.IsChecked
    If WarningVisible Then
      LabelSlowPropertiesWarning.Visibility = Windows.Visibility.Visible
    Else
      LabelSlowPropertiesWarning.Visibility = Windows.Visibility.Collapsed
    End If

  End Sub
  ''' <summary>
  ''' Walks the visual tree from node up to the TreeView and joins each TreeViewItem's
  ''' header name with "\". A header already ending in "\" gets no extra separator, and one
  ''' trailing "\" is removed. Items A, B, C give "A\B\C". If no TreeView is found, the walk ends
  ''' when GetParent returns Nothing.
  ''' </summary>
  Public Function GetFullPath(node As TreeViewItem) As String
    Dim sb As New System.Text.StringBuilder()
    Dim obj As DependencyObject = node
    While obj IsNot Nothing AndAlso obj.[GetType]() IsNot GetType(TreeView)
      Dim tvi = TryCast(obj, TreeViewItem)
      If tvi IsNot Nothing Then
        If Not HeaderName(tvi).EndsWith("\") Then
          sb.Insert(0, HeaderName(tvi) & "\")
        Else
          sb.Insert(0, HeaderName(tvi))
        End If
      End If
      obj = VisualTreeHelper.GetParent(obj)
    End While
    Dim TheFinalPath As String = sb.ToString()
    If TheFinalPath.EndsWith("\") Then
      TheFinalPath = TheFinalPath.Remove(TheFinalPath.LastIndexOf("\"))
    End If
    Return TheFinalPath
  End Function

#Region "OK and Cancel"
  ''' <summary>
  ''' On a window shown with ShowDialog, setting DialogResult closes it and returns True to the
  ''' caller, which can then read the m_Last...ForOPCItems fields.
  ''' </summary>
  Private Sub ButtonOK_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonOK.Click
    Me.DialogResult = True
  End Sub


#End Region


End Class
