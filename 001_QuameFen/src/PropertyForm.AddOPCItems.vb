#Region "Imports"

Imports QuameFen.ClassSecEncrypt
Imports System.Data
Imports QuameFen.ModuleNetworkConnect
Imports QuameFen.ServerExplorer.OPC
Imports ProtoBuf
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports System.Threading.Thread
Imports Newtonsoft
Imports System.Web
Imports Xceed.Wpf.Toolkit
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs


#End Region

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control


#Region "Add OPC Driver Event"

    ''' <summary>
    ''' Runs the whole add-tags flow in one pass. It fills the import dialog with the OPC UA driver
    ''' interfaces reported by the service, then acts on the import type the user picks. For OPC and
    ''' OPCUA it goes on to check the service version and runtime state, build and show the matching
    ''' browse dialog, and send a one-click automation request. Last, it flags unsaved changes and
    ''' refreshes the display. AddToBase True sends tags to the root with an empty group path; False
    ''' takes the group from TV.SelectedItem, and the method sets AddToBase True itself when nothing
    ''' or the root group is selected.
    ''' </summary>
    Private Sub AddOPCItemsToTags(AddToBase As Boolean)

        Dim ImportType As String
        Dim frmABBrowse As FormOneClickSelect

        ImportType = ""
        ' The dialog is created before anything is sent, so the driver interface query below can
        ' add items to its combo box before it is shown.
        frmABBrowse = New FormOneClickSelect
        ' Set True only in the "OPC" branch of the import type Select Case; it later decides
        ' whether the OPC browse dialog is built and shown.
        Dim HideFrmABBrowse As Boolean = False

        'Try To load ComboBox with Driver Interfaces
        Dim b(5), c(2) As Object
        ' UP holds the credentials for the selected node and remote host, and they travel inside
        ' each request payload; UP_Base holds the node-level credentials, which are passed to
        ' SecureFENREVELProtobuf with every protobuf request.
        Dim UP As ClassUserAndPassword
        Dim UP_Base As ClassUserAndPassword
        UP = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
        UP_Base = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)


        ' This outer Try swallows any exception silently, so a failure while loading driver
        ' interfaces still leaves the import dialog to be shown, with whatever items were added
        ' before the failure.
        Try
            ' Services below version 128 are not queried at all, so the combo box stays empty.
            ' From 128 the query goes either through protobuf packets or through the legacy
            ' object-array call.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Try
                    ' VB's And does not short-circuit, so UseProtobuf() is called even when the
                    ' version is below 300; the protobuf path is taken only when both tests hold.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim User_Password_Packet As New Ver_User_Pass
                        Dim BA1() As Byte
                        Dim MS As MemoryStream
                        User_Password_Packet.Version = 1
                        ' The credentials inside the payload depend on the version. Below 311 the
                        ' plain user name and encrypted password are sent. From 311 they are set
                        ' only for a remote host, with UserName blank and EncryptedPassword
                        ' holding the ComputeABAsString value. For the base node at 311 or later
                        ' both fields stay unset. Example: version 305 sends UP.User; version 320
                        ' with a remote host sends "" plus the ComputeABAsString value.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            User_Password_Packet.UserName = UP.User
                            User_Password_Packet.EncryptedPassword = UP.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                User_Password_Packet.UserName = ""
                                User_Password_Packet.EncryptedPassword = ComputeABAsString(UP.User, UP.PasswordEncrypted)
                            End If
                        End If
                        MS = New MemoryStream
                        Serializer.Serialize(Of Ver_User_Pass)(MS, User_Password_Packet)
                        BA1 = MS.ToArray
                        Dim BA3() As Byte
                        Dim FENREVEL_Packet As New FENREVELPacket
                        Dim BA_FENREVEL_Packet() As Byte
                        Dim BA_FENREVEL_Packet2() As Byte
                        Dim MS1 As New MemoryStream

                        ' A selected remote host switches the outer packet to V2 with
                        ' Remote_Request mode and the host name in LDCHost. Without one, the
                        ' packet is V1 and LDC fields are not set. Every protobuf request in this
                        ' method repeats this choice.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command number 64 selects the request on the service side, and the
                        ' serialized Ver_User_Pass bytes ride inside the outer packet as
                        ' DataAsBytes.
                        FENREVEL_Packet.CommandNumber = 64
                        FENREVEL_Packet.DataAsBytes = BA1

                        Serializer.Serialize(Of FENREVELPacket) _
                            (MS1, FENREVEL_Packet)
                        BA3 = MS1.ToArray
                        BA_FENREVEL_Packet = BA3


                        ' The outer packet is sent with the node-level credentials. The last
                        ' argument is True exactly when a remote host is selected, which matches
                        ' the packet version chosen above.
                        BA_FENREVEL_Packet2 = m_OPCWCF.SecureFENREVELProtobuf(BA_FENREVEL_Packet, UP_Base.User, UP_Base.PasswordEncrypted, If(m_RemoteSCADAHostNameSelected <> "", True, False))
                        ' From version 311 this reply must go through ConfigUnPack before it can
                        ' be deserialized. The first argument is always the ComputeABAsString
                        ' value. The second is that same value for a remote host, or
                        ' BaseInstanceID() for the base node. If unpacking throws, a network error
                        ' is shown and the method ends without showing the import dialog.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                            Dim IDString As String = ""

                            If m_RemoteSCADAHostNameSelected <> "" Then
                                IDString = ComputeABAsString(UP.User, UP.PasswordEncrypted)
                            Else
                                IDString = m_OPCWCF.BaseInstanceID()
                            End If

                            Try
                                BA_FENREVEL_Packet2 = ConfigUnPack(ComputeABAsString(UP.User, UP.PasswordEncrypted), IDString, BA_FENREVEL_Packet2)
                            Catch ex As Exception
                                MessageBox.Show("Network Error", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End Try
                        End If

                        ' The reply holds two parallel arrays: Strings1 carries interface names
                        ' and Strings2 their types. Only names whose type is exactly "OPCUA" are
                        ' added. Example: Strings1 {"Drv1","Drv2"} with Strings2 {"Other","OPCUA"}
                        ' adds only "Drv2".
                        Dim P1 As Strings_2_Result = Serializer.Deserialize(Of Strings_2_Result) _
                            (New MemoryStream(BA_FENREVEL_Packet2))

                        If P1.Success Then
                            Dim Strings1() As String
                            Dim Strings2() As String

                            Strings1 = P1.Strings1
                            Strings2 = P1.Strings2
                            Dim j As Integer
                            ' Both arrays must be present. The loop runs over Strings2 but indexes
                            ' Strings1 with the same j, so the two arrays are expected to be the
                            ' same length.
                            If Strings1 IsNot Nothing And Strings2 IsNot Nothing Then
                                For j = 0 To Strings2.GetLength(0) - 1
                                    If Strings2(j) = "OPCUA" Then
                                        'We do have an OPCUA driver, Enable the OPCUA option
                                        frmABBrowse.ComboBox_DriverInterface.Items.Add(Strings1(j))
                                    End If
                                Next
                            End If
                        Else
                            ' A reply with Success False shows the service's error text and ends
                            ' the method before the import dialog opens.
                            MessageBox.Show(P1.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If
                    Else

                        ' Legacy request envelope. For a remote host it has six slots: 2, 1, host
                        ' name, "", command name, argument array. For the base node it has three
                        ' slots: 1, command name, argument array. Here the arguments are 1, user
                        ' and encrypted password. The envelope is turned into bytes with
                        ' ClassByteConvert.ToByte, and the reply comes back through FromByte.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ReDim b(5)
                            b(0) = 2
                            b(1) = 1
                            b(2) = m_RemoteSCADAHostNameSelected
                            b(3) = ""
                            b(4) = "SecureGetDriverInterfaceNamesAndTypes"
                            ReDim c(2)
                            c(0) = 1
                            c(1) = UP.User
                            c(2) = UP.PasswordEncrypted

                            b(5) = c
                        Else
                            ReDim b(2)
                            b(0) = 1
                            b(1) = "SecureGetDriverInterfaceNamesAndTypes"
                            ReDim c(2)
                            c(0) = 1
                            c(1) = UP.User
                            c(2) = UP.PasswordEncrypted

                            b(2) = c
                        End If

                        ' On success, element 0 of the legacy reply is "Success" and element 1 is
                        ' an object array whose first two entries are the name and type string
                        ' arrays. Otherwise element 1 is an error message. A Nothing reply skips
                        ' the whole check, and the dialog opens with an empty list.
                        Dim DriverInterfaceObjectArray() As Object = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(b)))

                        If DriverInterfaceObjectArray IsNot Nothing Then
                            If DriverInterfaceObjectArray(0).ToString = "Success" Then
                                Dim o1() As Object = DriverInterfaceObjectArray(1)

                                Dim StringList1() As String = o1(0)
                                Dim StringList2() As String = o1(1)

                                Dim j As Integer
                                For j = 0 To StringList2.GetLength(0) - 1
                                    If StringList2(j) = "OPCUA" Then
                                        'We do have an OPCUA driver, Enable the OPCUA option
                                        frmABBrowse.ComboBox_DriverInterface.Items.Add(StringList1(j))
                                    End If
                                Next
                            Else
                                MessageBox.Show(DriverInterfaceObjectArray(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure in the query marks the connection offline. The outer flow
                    ' continues, so the user still gets the import dialog.
                    SetAsOffline()
                End Try

            End If
        Catch ex As Exception

        End Try

        ' A lone OPC UA interface is preselected, so the OPCUA branch passes its selection check
        ' without the user picking it.
        If frmABBrowse.ComboBox_DriverInterface.Items.Count = 1 Then
            frmABBrowse.ComboBox_DriverInterface.SelectedIndex = 0
        End If
        Dim AllowOPCUA As Boolean = False
        ' ImportType is read from the dialog whatever ShowDialog returned; an empty string is
        ' treated as a cancel and ends the method.
        Dim DialogAccepted As Boolean = frmABBrowse.ShowDialog
        ImportType = frmABBrowse.ImportType

        Select Case ImportType
            Case ""
                Exit Sub
            ' ABBrowse opens FormAB_Browse without blocking. When both node-level user and
            ' encrypted password are non-empty, the password is decrypted with ClassSecEncrypt and
            ' handed to the form with the node and user name; otherwise the form opens without
            ' them. The method then exits, so no version check, runtime check or refresh follows.
            Case "ABBrowse"
                Dim frmABBrowse2 As New FormAB_Browse
                Try
                    If UP_Base.User <> "" And UP_Base.PasswordEncrypted <> "" Then
                        Dim DecryptData As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")

                        Dim password_decrypted As String
                        password_decrypted = DecryptData.DecryptData(UP_Base.PasswordEncrypted)
                        Dim tmp1 As String = m_SelectedNetworkNode & " " & UP_Base.User & " " & password_decrypted

                        frmABBrowse2.NetworkNodeToUse = m_SelectedNetworkNode
                        frmABBrowse2.Password = password_decrypted
                        frmABBrowse2.UserName = UP_Base.User


                        frmABBrowse2.Show()
                    Else
                        frmABBrowse2.Show()
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
                frmABBrowse.Close()

                Exit Sub
            ' AB starts the external reader under the application's base directory. Its
            ' credentials come from GetUserAndPasswordIfJustOne rather than UP or UP_Base.
            Case "AB"


                Try
                    Dim UserAndPassword As ClassUserAndPassword
                    UserAndPassword = GetUserAndPasswordIfJustOne()

                    If UserAndPassword.User <> "" And UserAndPassword.PasswordEncrypted <> "" Then

                        Dim DV As New ClassSecEncrypt("ENCRYPTION_KEY_PLACEHOLDER")
                        Dim password_decrypted As String
                        password_decrypted = DV.DecryptData(UserAndPassword.PasswordEncrypted)
                        ' All three values are joined with single spaces into one argument string.
                        ' Example: node "N1", user "u" and decrypted password "p" give "N1 u p".
                        ' With no credentials the program is started with no arguments.
                        Dim str1 As String = m_SelectedNetworkNode & " " & UserAndPassword.User & " " & password_decrypted
                        System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory & "AB Offline\Rockwell Tag Reader.exe", str1)
                    Else
                        System.Diagnostics.Process.Start(AppDomain.CurrentDomain.BaseDirectory + "AB Offline\Rockwell Tag Reader.exe")
                    End If

                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try

                frmABBrowse.Close()

                Exit Sub
            ' OPC only closes the import dialog and flags the OPC browse path; the version and
            ' runtime checks below still apply.
            Case "OPC"
                frmABBrowse.Close()
                HideFrmABBrowse = True
            ' OPCUA closes the import dialog but keeps reading its combo box afterwards, because
            ' the window object and its controls stay referenced through frmABBrowse.
            Case "OPCUA"
                frmABBrowse.Close()
                'Now more code for connecting to our driver interface
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 249 Then
                    ' Version 249 is the floor for OPC UA, which is higher than the general floor
                    ' of 146 checked after this Select Case.
                    MessageBox.Show(OEM_Engine_Service & " Version needs to be updated to support this function.", "Version of Service Is too old", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

                ' With nothing selected, an empty list means no OPC UA driver interface exists,
                ' and the user is told to configure one. Otherwise the user simply has not picked
                ' one.
                If frmABBrowse.ComboBox_DriverInterface.SelectedIndex < 0 Then
                    If frmABBrowse.ComboBox_DriverInterface.Items.Count = 0 Then
                        MessageBox.Show("Use Configure-Drivers to add OPC UA Driver Interface.", "Driver Interface Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    Else
                        MessageBox.Show("Select OPC UA Driver Interface.", "Driver Interface Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub

                    End If
                End If
                ' Passing every check sets AllowOPCUA. That flag gates the property fetch, the
                ' browse dialog and the OPC UA automation request below.
                AllowOPCUA = True

            Case Else
                ' Any other import type string is closed and ignored.
                frmABBrowse.Close()
                Exit Sub
        End Select

        'Check for minimum version

        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 146 Then
            ' Only OPC and OPCUA reach here. OPCUA has already required 249, so in practice this
            ' only stops OPC imports on services below 146.
            MessageBox.Show(OEM_Engine_Service & " Version needs to be updated to support this function.", "Version of Service Is too old", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If


        'Check not in runtime.

        Dim InRuntime As Boolean
        ' Below version 128 no runtime query is made, and InRuntime keeps its default of False.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
            Try
                Dim ArrayObject() As Object

                ' GotVersion is set True whenever the protobuf answer cannot be used: protobuf is
                ' not in use, the call throws, or the reply's Version is below 1. In each of those
                ' cases the legacy request is sent instead.
                Dim GotVersion As Boolean = False
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                    Try
                        Dim MS As New MemoryStream
                        Dim FENREVEL_Packet As New FENREVELPacket
                        Dim fenrevel_bytes() As Byte
                        Dim FENREVEL_PacketBytes() As Byte

                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' This request has no payload. Only the command number and the routing
                        ' fields are set.
                        FENREVEL_Packet.CommandNumber = CommandsFromConfigToRuntime.GetVersionInRuntimeAndLicenseString
                        Serializer.Serialize(MS, FENREVEL_Packet)

                        fenrevel_bytes = MS.ToArray()

                        ' Unlike the other protobuf replies in this method, this one is
                        ' deserialized straight into Version_Runtime_License, without
                        ' ConfigUnPack, whatever the version.
                        FENREVEL_PacketBytes = m_OPCWCF.SecureFENREVELProtobuf(fenrevel_bytes, UP_Base.User, UP_Base.PasswordEncrypted, If(m_RemoteSCADAHostNameSelected <> "", True, False))

                        Dim P1 As Version_Runtime_License = Serializer.Deserialize(Of Version_Runtime_License) _
                            (New MemoryStream(FENREVEL_PacketBytes))

                        If P1.Version < 1 Then
                            GotVersion = True
                        Else
                            InRuntime = P1.Runtime
                        End If
                    Catch ex As Exception
                        GotVersion = True
                    End Try
                Else
                    GotVersion = True
                End If

                If GotVersion Then

                    ' The legacy form of the runtime query carries only 1 in its argument array,
                    ' with no credentials. Element 1 of the reply is read as the runtime flag.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ReDim b(5)
                        b(0) = 2
                        b(1) = 1
                        b(2) = m_RemoteSCADAHostNameSelected
                        b(3) = ""
                        b(4) = "GetVersionInRuntimeAndLicenseString"
                        ReDim c(0)
                        c(0) = 1

                        b(5) = c
                    Else
                        ReDim b(2)
                        b(0) = 1
                        b(1) = "GetVersionInRuntimeAndLicenseString"
                        ReDim c(0)
                        c(0) = 1
                        b(2) = c
                    End If
                    ArrayObject = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(b)))
                    InRuntime = CType(ArrayObject(1), Boolean)
                End If

            Catch ex As Exception
                ' Any failure in the runtime check marks the connection offline and stops the add,
                ' since the run state is unknown.
                SetAsOffline()
                Exit Sub
            End Try
        End If

        ' In runtime the user must answer Yes to go on. Any other answer ends the method before a
        ' browse dialog is shown.
        If InRuntime Then
            'Is in runtime.  Show a fast warning
            Dim result1 As MessageBoxResult
            result1 = MessageBox.Show("Continue with adding tags while in Runtime", "Add Tags Is faster when Not in Runtime mode", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If result1.Equals(MessageBoxResult.Yes) = False Then
                Exit Sub
            End If

        End If


        'need to save references for later
        Dim StringToUse As String
        ' HideGroupsOpen is set only when a non-root group is the target. DialogResultNotCanceled
        ' becomes True only when the service answers "Success". Together they choose the save
        ' prompt and the refresh at the end.
        Dim HideGroupsOpen As Boolean
        Dim DialogResultNotCanceled As Boolean = False
        StringToUse = ""

        If HideFrmABBrowse Then
            ' The OPC browse dialog gets the service client, node and remote host, plus the
            ' version, so its own calls can pick the same protocol paths.
            frmBrowseMultipleOPCItems = New FormBrowseMultipleOPCItems(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
            frmBrowseMultipleOPCItems.m_LastSelectedWelreZoVersion = m_LastSelectedWelreZoVersionBaseOrRemoteSCADA
        End If
        ' OPC UA needs the chosen driver interface's stored properties, such as the server URL and
        ' security settings, before its browse dialog can be built.
        If AllowOPCUA Then
            Dim ServerURL As String
            Dim ArrayObject() As Object
            Dim StringList() As String

            Dim s As String

            ' AllowOPCUA already required version 249 or above, so this test always holds on this
            ' path.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Try


                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim MS As New MemoryStream
                        Dim GetPropertiesP As New Get_Properties

                        ' Get_Properties asks for the selected interface by name, with
                        ' ConvertPropertiesVersion 1 and ReturnAll False. Its credential fields
                        ' follow the same version rule as the first query.
                        GetPropertiesP.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            GetPropertiesP.UserName = UP.User
                            GetPropertiesP.EncryptedPassword = UP.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                GetPropertiesP.UserName = ""
                                GetPropertiesP.EncryptedPassword = ComputeABAsString(UP.User, UP.PasswordEncrypted)
                            End If
                        End If

                        GetPropertiesP.Name = frmABBrowse.ComboBox_DriverInterface.SelectedItem.ToString
                        GetPropertiesP.ConvertPropertiesVersion = 1
                        GetPropertiesP.ReturnAll = False

                        Serializer.Serialize(Of Get_Properties)(MS, GetPropertiesP)

                        Dim BA1() As Byte
                        Dim BA3() As Byte
                        Dim FENREVEL_Packet As New FENREVELPacket
                        Dim BA_FENREVEL_Packet() As Byte
                        Dim BA_FENREVEL_Packet2() As Byte
                        Dim MS1 As New MemoryStream

                        BA1 = MS.ToArray
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' Command number 209 selects this properties request on the service; the
                        ' reply is read as Get_Properties_Result.
                        FENREVEL_Packet.CommandNumber = 209

                        FENREVEL_Packet.DataAsBytes = BA1

                        Serializer.Serialize(Of FENREVELPacket) _
                          (MS1, FENREVEL_Packet)
                        BA3 = MS1.ToArray
                        BA_FENREVEL_Packet = BA3


                        BA_FENREVEL_Packet2 = m_OPCWCF.SecureFENREVELProtobuf(BA_FENREVEL_Packet, UP_Base.User, UP_Base.PasswordEncrypted, If(m_RemoteSCADAHostNameSelected <> "", True, False))

                        ' The same unpack rule as the first query applies from version 311: the
                        ' ComputeABAsString key, and an ID that is either that value or
                        ' BaseInstanceID().
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                            Dim IDString As String = ""

                            If m_RemoteSCADAHostNameSelected <> "" Then
                                IDString = ComputeABAsString(UP.User, UP.PasswordEncrypted)
                            Else
                                IDString = m_OPCWCF.BaseInstanceID()
                            End If
                            Try
                                BA_FENREVEL_Packet2 = ConfigUnPack(ComputeABAsString(UP.User, UP.PasswordEncrypted), IDString, BA_FENREVEL_Packet2)
                            Catch ex As Exception
                                MessageBox.Show("Network Error", "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                                Exit Sub
                            End Try
                        End If

                        ' Names and FENREVELValues are parallel. Each value is converted with
                        ' GetValue into ArrayObject, so the name scan below works the same for
                        ' both protocol paths. If FENREVELValues is Nothing, ArrayObject stays
                        ' Nothing, the scan is skipped and ServerURL stays blank.
                        Dim P1 As Get_Properties_Result = Serializer.Deserialize(Of Get_Properties_Result) _
                          (New MemoryStream(BA_FENREVEL_Packet2))

                        If P1.Success Then
                            StringList = P1.Names

                            If P1.FENREVELValues IsNot Nothing Then
                                ReDim ArrayObject(P1.FENREVELValues.Length - 1)

                                Dim i2 As Integer
                                For i2 = 0 To P1.FENREVELValues.Length - 1
                                    ArrayObject(i2) = P1.FENREVELValues(i2).GetValue
                                Next
                            End If
                        Else
                            MessageBox.Show(P1.ErrorString, "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                            Exit Sub
                        End If
                    Else
                        ' The legacy properties request adds the selected interface name as a
                        ' fourth argument, after 1, user and encrypted password, in the same
                        ' envelope layout as before.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ReDim b(5)
                            b(0) = 2
                            b(1) = 1
                            b(2) = m_RemoteSCADAHostNameSelected
                            b(3) = ""
                            b(4) = "SecureGetDriverInterfaceProperties"
                            ReDim c(3)
                            c(0) = 1
                            c(1) = UP.User
                            c(2) = UP.PasswordEncrypted
                            c(3) = frmABBrowse.ComboBox_DriverInterface.SelectedItem.ToString
                            b(5) = c
                        Else
                            ReDim b(2)
                            b(0) = 1
                            b(1) = "SecureGetDriverInterfaceProperties"
                            ReDim c(3)
                            c(0) = 1
                            c(1) = UP.User
                            c(2) = UP.PasswordEncrypted
                            c(3) = frmABBrowse.ComboBox_DriverInterface.SelectedItem.ToString
                            b(2) = c

                        End If
                        ArrayObject = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(b)))

                        If ArrayObject Is Nothing Then
                            MessageBox.Show("Could Not Access Driver Interface in " & OEM_Engine_Service, "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                            Exit Sub
                        End If

                        ' On success, element 1 of the reply is the name array and element 2 the
                        ' value array. ArrayObject is reassigned from the whole reply to just the
                        ' values, so it matches the protobuf path.
                        If ArrayObject(0).ToString = "Success" Then
                            StringList = CType(ArrayObject(1), String())
                            ArrayObject = CType(ArrayObject(2), Object())
                        Else
                            MessageBox.Show(ArrayObject(1).ToString, "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                    ' A failed properties fetch marks the connection offline and shows the
                    ' exception text before ending the method.
                    SetAsOffline()
                    MessageBox.Show(ex.Message, "No Driver Interface Retrieved", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
                    Exit Sub
                End Try
            End If

            Dim iiii As Integer
            ServerURL = ""

            Dim constServer As String
            Dim constUseSecurity As String
            Dim constDomainNameSecurityOverride As String
            Dim constUseUsername As String
            Dim constUsername As String
            Dim constPassword As String

            ' These are the exact property names looked up in the interface's name list. The
            ' endpoint name "OPCUAEndPoint" is matched inline in the Select Case rather than
            ' through a variable.
            constServer = "OPCUAServer"
            constUseSecurity = "OPCUAUseSecurity"
            constDomainNameSecurityOverride = "OPCUADomainNameSecurityOverride"
            constUseUsername = "OPCUAUseUsername"
            constUsername = "OPCUAUsername"
            constPassword = "OPCUAPassword"

            Dim UseSecurity As Boolean = False
            Dim DomainNameSecurityOverride As String = ""
            Dim UseUsername As Boolean = False
            Dim Username As String = ""
            Dim Password As String = ""
            Dim EndPoint As String = ""

            ' An index of -1 means the property was not found, and its default above stays in
            ' place. If a name appears twice, the later position wins.
            Dim ServerIndex As Integer = -1
            Dim UseSecurityIndex As Integer = -1
            Dim DomainNameSecurityOverrideIndex As Integer = -1
            Dim UseUsernameIndex As Integer = -1
            Dim UsernameIndex As Integer = -1
            Dim PasswordIndex As Integer = -1
            Dim EndPointIndex As Integer = -1

            If ArrayObject IsNot Nothing Then
                iiii = 0
                ' Each name's position in StringList is recorded, and the value is then read from
                ' the same position in ArrayObject. Example: StringList
                ' {"OPCUAServer","OPCUAUseSecurity"} with ArrayObject {"srv", True} gives
                ' ServerIndex 0 and UseSecurityIndex 1, so ServerURL becomes "srv" and UseSecurity
                ' True.
                For Each s_loopVariable As String In StringList
                    s = s_loopVariable
                    Select Case s
                        Case constServer
                            ServerIndex = iiii
                        Case constUseSecurity
                            UseSecurityIndex = iiii
                        Case constDomainNameSecurityOverride
                            DomainNameSecurityOverrideIndex = iiii
                        Case constUseUsername
                            UseUsernameIndex = iiii
                        Case constUsername
                            UsernameIndex = iiii
                        Case constPassword
                            PasswordIndex = iiii
                        Case "OPCUAEndPoint"
                            EndPointIndex = iiii
                    End Select
                    iiii += 1
                Next

                If ServerIndex > -1 Then
                    ServerURL = CType(ArrayObject(ServerIndex), String)
                End If

                If UseSecurityIndex > -1 Then
                    UseSecurity = CType(ArrayObject(UseSecurityIndex), Boolean)
                End If

                If DomainNameSecurityOverrideIndex > -1 Then
                    DomainNameSecurityOverride = CType(ArrayObject(DomainNameSecurityOverrideIndex), String)
                End If

                If UseUsernameIndex > -1 Then
                    UseUsername = CType(ArrayObject(UseUsernameIndex), Boolean)
                End If

                If UsernameIndex > -1 Then
                    Username = CType(ArrayObject(UsernameIndex), String)
                End If

                If PasswordIndex > -1 Then
                    Password = CType(ArrayObject(PasswordIndex), String)
                End If

                If EndPointIndex > -1 Then
                    EndPoint = CType(ArrayObject(EndPointIndex), String)
                End If

            End If
            ' The server URL is the one property that must be present. A missing or empty value
            ' stops the add before the OPC UA browse dialog is built.
            If ServerURL = "" Then
                MessageBox.Show("Server URL was blank", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' The OPC UA browse dialog receives every property read above, plus the interface name
            ' and endpoint, and also gets the version so its own calls follow the same protocol
            ' rules.
            frmBrowseMultipleOPCUAItems = New FormBrowseMultipleOPCUAItems(m_OPCWCF, m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected, ServerURL,
                                                                           UseSecurity, DomainNameSecurityOverride, UseUsername, Username, Password, frmABBrowse.ComboBox_DriverInterface.SelectedItem.ToString, EndPoint)
            frmBrowseMultipleOPCUAItems.m_LastSelectedWelreZoVersion = m_LastSelectedWelreZoVersionBaseOrRemoteSCADA

            'Opens Add Multiple OPC_UA Items
        End If

        ' The group path is worked out before either browse dialog is shown, because both receive
        ' it through SetGroupName. An empty string means the root.
        If AddToBase Then
            StringToUse = ""
        Else
            If TV.SelectedItem Is Nothing Then
                StringToUse = ""
                AddToBase = True
                'Open for adding items to root of project
            Else
                ' Selecting the root group counts the same as selecting nothing. Both set
                ' AddToBase True, so the refresh at the end reloads the whole node instead of
                ' toggling one item.
                If TV.SelectedItem.Tag = m_RootNameGroup Then
                    StringToUse = ""
                    AddToBase = True
                Else

                    ' An item whose type full name equals m_TagControlType is a tag, and adding
                    ' tags under it is refused.
                    If TV.SelectedItem.GetType().FullName = m_TagControlType Then
                        'A tag is selected and you are trying to add tags to a tag.  That is not allowed.
                        MessageBox.Show("Select Group Or root level to add tags to", "Cannot Add Tags to a Tag", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    Else

                        ' The item's Tag is used as the group path with the leading root name and
                        ' dot removed. Example: with m_RootNameGroup "Root", the Tag
                        ' "Root.Area1.Pumps" becomes "Area1.Pumps". A Tag without that prefix is
                        ' used as it stands.
                        StringToUse = TV.SelectedItem.Tag
                        If StringToUse.StartsWith(m_RootNameGroup & ".") Then StringToUse = StringToUse.Substring(m_RootNameGroup.Length + 1)
                        HideGroupsOpen = True
                    End If
                End If
            End If
        End If


        If HideFrmABBrowse Then
            'Set the name of the group to add to.

            frmBrowseMultipleOPCItems.SetGroupName(StringToUse)
            ' Only an accepted OPC browse dialog leads to a request; a cancel skips straight to
            ' the end with DialogResultNotCanceled still False.
            If frmBrowseMultipleOPCItems.ShowDialog Then
                Dim LastServerNameForOPCItems As String
                Dim LastNodeNameForOPCItems As String
                ' Exactly one leading underscore is removed from the server and node names.
                ' Example: "_Srv" becomes "Srv", but "__Srv" becomes "_Srv".
                LastServerNameForOPCItems = frmBrowseMultipleOPCItems.m_LastServerNameForOPCItems
                If LastServerNameForOPCItems.StartsWith("_") Then LastServerNameForOPCItems = LastServerNameForOPCItems.Remove(0, 1)
                LastNodeNameForOPCItems = frmBrowseMultipleOPCItems.m_LastNodeNameForOPCItems
                If LastNodeNameForOPCItems.StartsWith("_") Then LastNodeNameForOPCItems = LastNodeNameForOPCItems.Remove(0, 1)

                Try
                    Dim TK() As String
                    ' The protobuf OPC request copies the browse dialog's settings into a
                    ' One_Click_Automation message with AutomationType "OPC". Its credential
                    ' fields follow the same version rule as the earlier queries.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim One_Click_AutomationP As New One_Click_Automation
                        One_Click_AutomationP.Version = 1

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            One_Click_AutomationP.UserName = UP.User
                            One_Click_AutomationP.EncryptedPassword = UP.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                One_Click_AutomationP.UserName = ""
                                One_Click_AutomationP.EncryptedPassword = ComputeABAsString(UP.User, UP.PasswordEncrypted)
                            End If
                        End If
                        One_Click_AutomationP.AutomationType = "OPC"
                        One_Click_AutomationP.GroupToAddTo = StringToUse
                        One_Click_AutomationP.NodeName = LastNodeNameForOPCItems
                        One_Click_AutomationP.ServeName = LastServerNameForOPCItems
                        One_Click_AutomationP.ReferencePath = frmBrowseMultipleOPCItems.m_LastReferencePathForOPCItems
                        One_Click_AutomationP.DataType = CType(frmBrowseMultipleOPCItems.ComboBoxGetPropertiesOPCDataType.SelectedItem, String)
                        One_Click_AutomationP.GetDataType = CType(frmBrowseMultipleOPCItems.CheckBoxGetPropertiesDataType.IsChecked, Boolean)
                        Dim Val1 As Double = 1
                        Try
                            Val1 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxGetPropertiesOPCUpdateRate.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.UpdateRate = Val1
                        One_Click_AutomationP.GetUpdateRate = CType(frmBrowseMultipleOPCItems.CheckBoxGetPropertiesScanRate.IsChecked, Boolean)
                        One_Click_AutomationP.Description = frmBrowseMultipleOPCItems.TextBoxGetPropertiesDescription.Text
                        One_Click_AutomationP.GetDescription = CType(frmBrowseMultipleOPCItems.CheckBoxGetPropertiesDescription.IsChecked, Boolean)
                        One_Click_AutomationP.Units = frmBrowseMultipleOPCItems.TextBoxGetPropertiesUnits.Text
                        One_Click_AutomationP.GetUnits = CType(frmBrowseMultipleOPCItems.CheckBoxGetPropertiesUnits.IsChecked, Boolean)
                        One_Click_AutomationP.TrendPoint = CType(frmBrowseMultipleOPCItems.CheckBoxTrendPoint.IsChecked, Boolean)
                        Dim Val2 As Double = 100
                        Try
                            Val2 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxHighRange.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.HighRange = Val2

                        Dim Val3 As Double = 0
                        Try
                            Val3 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxLowRange.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.LowRange = Val3
                        One_Click_AutomationP.IsReadOnly = CType(frmBrowseMultipleOPCItems.CheckBoxReadOnly.IsChecked, Boolean)

                        Dim Val4 As Double = 1
                        Try
                            Val4 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxGain.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.Gain = Val4

                        Dim Val5 As Double = 0
                        Try
                            Val5 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxOffset.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.Offset = Val5
                        Dim BA1() As Byte
                        Dim MS As New MemoryStream
                        Dim BA3() As Byte
                        Dim FENREVEL_Packet As New FENREVELPacket
                        Dim BA_FENREVEL_Packet() As Byte
                        Dim BA_FENREVEL_Packet2() As Byte
                        Dim MS1 As New MemoryStream

                        Serializer.Serialize(Of One_Click_Automation)(MS, One_Click_AutomationP)
                        BA1 = MS.ToArray
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' From version 311 a base-node request uses command 1291, and its payload
                        ' is wrapped with ConfigPack using the ComputeABAsString key and
                        ' BaseInstanceID(). A remote host, or any version below 311, uses 291 with
                        ' the plain payload. Example: version 320 with no remote host sends 1291
                        ' and packed bytes.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                            If m_RemoteSCADAHostNameSelected = "" Then
                                FENREVEL_Packet.CommandNumber = 1291
                                BA1 = ConfigPack(ComputeABAsString(UP.User, UP.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), BA1)
                            Else
                                FENREVEL_Packet.CommandNumber = 291
                            End If
                        Else
                            FENREVEL_Packet.CommandNumber = 291
                        End If

                        FENREVEL_Packet.DataAsBytes = BA1

                        Serializer.Serialize(Of FENREVELPacket) _
                           (MS1, FENREVEL_Packet)
                        BA3 = MS1.ToArray

                        BA_FENREVEL_Packet = BA3

                        BA_FENREVEL_Packet2 = m_OPCWCF.SecureFENREVELProtobuf(BA_FENREVEL_Packet, UP_Base.User, UP_Base.PasswordEncrypted, If(m_RemoteSCADAHostNameSelected <> "", True, False))

                        ' The reply is read directly as a string array with no ConfigUnPack.
                        ' Element 0 is "Success" or not, and element 1 is the message shown to the
                        ' user.
                        Dim P1 As String() = Serializer.Deserialize(Of String()) _
                            (New MemoryStream(BA_FENREVEL_Packet2))
                        TK = P1
                    Else

                        ' The legacy OPC argument array has 22 slots. Slot 0 is 1, slots 1 and 2
                        ' the credentials, slot 3 "OPC", slot 4 the group, slot 5 the node, slot 6
                        ' the server and slot 7 the reference path. Slots 8 to 15 pair each
                        ' property value with its checkbox, slot 16 is trend, slots 17 and 18 are
                        ' high and low range, slot 19 read-only, slot 20 gain and slot 21 offset.
                        ' Checkbox values are boxed as they are, without converting to Boolean.
                        Dim OneClickArgs(21) As Object

                        OneClickArgs(0) = 1
                        OneClickArgs(1) = UP.User
                        OneClickArgs(2) = UP.PasswordEncrypted
                        OneClickArgs(3) = "OPC"

                        OneClickArgs(4) = StringToUse

                        OneClickArgs(5) = LastNodeNameForOPCItems
                        OneClickArgs(6) = LastServerNameForOPCItems

                        OneClickArgs(7) = frmBrowseMultipleOPCItems.m_LastReferencePathForOPCItems
                        OneClickArgs(8) = frmBrowseMultipleOPCItems.ComboBoxGetPropertiesOPCDataType.SelectedItem
                        OneClickArgs(9) = frmBrowseMultipleOPCItems.CheckBoxGetPropertiesDataType.IsChecked
                        Dim Val1 As Double = 1
                        Try
                            Val1 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxGetPropertiesOPCUpdateRate.Text)
                        Catch

                        End Try
                        OneClickArgs(10) = Val1
                        OneClickArgs(11) = frmBrowseMultipleOPCItems.CheckBoxGetPropertiesScanRate.IsChecked
                        OneClickArgs(12) = frmBrowseMultipleOPCItems.TextBoxGetPropertiesDescription.Text
                        OneClickArgs(13) = frmBrowseMultipleOPCItems.CheckBoxGetPropertiesDescription.IsChecked
                        OneClickArgs(14) = frmBrowseMultipleOPCItems.TextBoxGetPropertiesUnits.Text
                        OneClickArgs(15) = frmBrowseMultipleOPCItems.CheckBoxGetPropertiesUnits.IsChecked
                        OneClickArgs(16) = frmBrowseMultipleOPCItems.CheckBoxTrendPoint.IsChecked
                        Dim Val2 As Double = 100
                        Try
                            Val2 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxHighRange.Text)
                        Catch

                        End Try
                        OneClickArgs(17) = Val2

                        Dim Val3 As Double = 0
                        Try
                            Val3 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxLowRange.Text)
                        Catch

                        End Try
                        OneClickArgs(18) = Val3
                        OneClickArgs(19) = frmBrowseMultipleOPCItems.CheckBoxReadOnly.IsChecked

                        Dim Val4 As Double = 1
                        Try
                            Val4 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxGain.Text)
                        Catch

                        End Try
                        OneClickArgs(20) = Val4

                        Dim Val5 As Double = 0
                        Try
                            Val5 = Convert.ToDouble(frmBrowseMultipleOPCItems.TextBoxOffset.Text)
                        Catch

                        End Try
                        OneClickArgs(21) = Val5


                        ' The arguments go inside the same six-slot remote or three-slot base
                        ' envelope as the earlier legacy calls, with command name
                        ' "OneClickAutomation", and the reply is cast to a string array.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Dim cc(5) As Object
                            cc(0) = 2
                            cc(1) = 1
                            cc(2) = m_RemoteSCADAHostNameSelected
                            cc(3) = ""
                            cc(4) = "OneClickAutomation"
                            cc(5) = OneClickArgs
                            TK = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(cc))), String())
                        Else
                            Dim c1(2) As Object
                            c1(0) = 1
                            c1(1) = "OneClickAutomation"
                            c1(2) = OneClickArgs
                            TK = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(c1))), String())
                        End If
                    End If

                    ' A Nothing reply means no tags were added. Only "Success" in element 0 sets
                    ' DialogResultNotCanceled, which triggers the save prompt and refresh.
                    If TK Is Nothing Then
                        MessageBox.Show("No Tags have been added", "No OPC Items have been accessed", MessageBoxButton.OK, MessageBoxImage.Error)
                    Else
                        If TK(0) = "Success" Then

                            DialogResultNotCanceled = True
                            MessageBox.Show(TK(1), "Tags Successfully Added", MessageBoxButton.OK, MessageBoxImage.Information)
                        Else
                            MessageBox.Show(TK(1), "Error Adding Tags", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If
                Catch ex As Exception
                    ' A request failure marks the connection offline. No message is shown on this
                    ' path, because the reply check sits inside the same Try.
                    SetAsOffline()
                End Try
            End If
        End If
        If AllowOPCUA Then
            ' The OPC UA dialog receives the same group path and must be accepted before any
            ' request is sent.
            frmBrowseMultipleOPCUAItems.SetGroupName(StringToUse)
            If frmBrowseMultipleOPCUAItems.ShowDialog Then
                Dim TK() As String
                Try
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim One_Click_AutomationP As New One_Click_Automation
                        One_Click_AutomationP.Version = 1

                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            One_Click_AutomationP.UserName = UP.User
                            One_Click_AutomationP.EncryptedPassword = UP.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                One_Click_AutomationP.UserName = ""
                                One_Click_AutomationP.EncryptedPassword = ComputeABAsString(UP.User, UP.PasswordEncrypted)
                            End If
                        End If
                        ' AutomationType here is "OPC UA", with a space, unlike the "OPCUA" used
                        ' as the import type and driver type.
                        One_Click_AutomationP.AutomationType = "OPC UA"
                        One_Click_AutomationP.GroupToAddTo = StringToUse
                        One_Click_AutomationP.DataType = CType(frmBrowseMultipleOPCUAItems.ComboBoxGetPropertiesOPCDataType.SelectedItem, String)
                        One_Click_AutomationP.GetDataType = CType(frmBrowseMultipleOPCUAItems.CheckBoxGetPropertiesDataType.IsChecked, Boolean)

                        Dim Val1 As Double = 1
                        Try
                            Val1 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxGetPropertiesOPCUpdateRate.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.UpdateRate = Val1
                        One_Click_AutomationP.Description = frmBrowseMultipleOPCUAItems.TextBoxGetPropertiesDescription.Text
                        One_Click_AutomationP.GetDescription = CType(frmBrowseMultipleOPCUAItems.CheckBoxGetPropertiesDescription.IsChecked, Boolean)
                        One_Click_AutomationP.Units = frmBrowseMultipleOPCUAItems.TextBoxGetPropertiesUnits.Text
                        One_Click_AutomationP.TrendPoint = CType(frmBrowseMultipleOPCUAItems.CheckBoxTrendPoint.IsChecked, Boolean)
                        ' The server and endpoint names come from the dialog's label contents,
                        ' each with one leading underscore removed in the same way as the OPC
                        ' names.
                        Dim OPCUAServerName As String = CType(frmBrowseMultipleOPCUAItems.LabelOPCUAServer.Content, String)
                        If OPCUAServerName.StartsWith("_") Then OPCUAServerName = OPCUAServerName.Remove(0, 1)
                        Dim EndPointName As String = CType(frmBrowseMultipleOPCUAItems.LabelOPCUAEndPoint.Content, String)
                        If EndPointName.StartsWith("_") Then EndPointName = EndPointName.Remove(0, 1)
                        One_Click_AutomationP.OPCUAServerName = OPCUAServerName
                        One_Click_AutomationP.UseOPCUASecurity = frmBrowseMultipleOPCUAItems.m_UseOPCUASecurity
                        One_Click_AutomationP.DomainNameSecurityOverride = frmBrowseMultipleOPCUAItems.m_DomainNameSecurityOverride
                        One_Click_AutomationP.BaseNodeID = frmBrowseMultipleOPCUAItems.LastNodeID
                        One_Click_AutomationP.UseUsername = frmBrowseMultipleOPCUAItems.m_UseUsername
                        One_Click_AutomationP.OPCUAUsername = frmBrowseMultipleOPCUAItems.m_Username
                        One_Click_AutomationP.OPCUAPassword = frmBrowseMultipleOPCUAItems.m_Password
                        One_Click_AutomationP.DriverInterface = frmBrowseMultipleOPCUAItems.DriverInterface
                        One_Click_AutomationP.EndPoint = EndPointName
                        ' AllowInvalidCertificate is always sent as False. No GetUpdateRate or
                        ' GetUnits flag is set on this path, so those fields keep their defaults.
                        One_Click_AutomationP.AllowInvalidCertificate = False

                        Dim Val2 As Double = 100
                        Try
                            Val2 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxHighRange.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.HighRange = Val2

                        Dim Val3 As Double = 0
                        Try
                            Val3 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxLowRange.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.LowRange = Val3
                        One_Click_AutomationP.IsReadOnly = CType(frmBrowseMultipleOPCUAItems.CheckBoxReadOnly.IsChecked, Boolean)

                        Dim Val4 As Double = 1
                        Try
                            Val4 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxGain.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.Gain = Val4

                        Dim Val5 As Double = 0
                        Try
                            Val5 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxOffset.Text)
                        Catch

                        End Try
                        One_Click_AutomationP.Offset = Val5

                        Dim BA1() As Byte
                        Dim MS As New MemoryStream
                        Dim BA3() As Byte
                        Dim FENREVEL_Packet As New FENREVELPacket
                        Dim BA_FENREVEL_Packet() As Byte
                        Dim BA_FENREVEL_Packet2() As Byte
                        Dim MS1 As New MemoryStream

                        Serializer.Serialize(Of One_Click_Automation)(MS, One_Click_AutomationP)
                        BA1 = MS.ToArray
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            FENREVEL_Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            FENREVEL_Packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            FENREVEL_Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' The same command choice as the OPC request applies: 1291 with a
                        ' ConfigPack payload for a base node at version 311 or above, otherwise
                        ' 291.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                            If m_RemoteSCADAHostNameSelected = "" Then
                                FENREVEL_Packet.CommandNumber = 1291
                                BA1 = ConfigPack(ComputeABAsString(UP.User, UP.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), BA1)
                            Else
                                FENREVEL_Packet.CommandNumber = 291
                            End If
                        Else
                            FENREVEL_Packet.CommandNumber = 291
                        End If

                        FENREVEL_Packet.DataAsBytes = BA1

                        Serializer.Serialize(Of FENREVELPacket) _
                         (MS1, FENREVEL_Packet)
                        BA3 = MS1.ToArray

                        BA_FENREVEL_Packet = BA3

                        BA_FENREVEL_Packet2 = m_OPCWCF.SecureFENREVELProtobuf(BA_FENREVEL_Packet, UP_Base.User, UP_Base.PasswordEncrypted, If(m_RemoteSCADAHostNameSelected <> "", True, False))

                        Dim P1 As String() = Serializer.Deserialize(Of String()) _
                            (New MemoryStream(BA_FENREVEL_Packet2))
                        TK = P1
                    Else

                        ' The legacy OPC UA array has 32 slots. Slots 0 to 21 keep the OPC layout,
                        ' but slots 5, 6, 7, 11 and 15 are left Nothing. Slots 22 to 30 carry the
                        ' server, security, override, base node ID, username settings, driver
                        ' interface and endpoint, and slot 31 is False.
                        Dim OneClickArgs(31) As Object


                        OneClickArgs(0) = 1
                        OneClickArgs(1) = UP.User
                        OneClickArgs(2) = UP.PasswordEncrypted

                        OneClickArgs(3) = "OPC UA"
                        OneClickArgs(4) = StringToUse

                        OneClickArgs(8) = frmBrowseMultipleOPCUAItems.ComboBoxGetPropertiesOPCDataType.SelectedItem
                        OneClickArgs(9) = frmBrowseMultipleOPCUAItems.CheckBoxGetPropertiesDataType.IsChecked


                        Dim Val1 As Double = 1
                        Try
                            Val1 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxGetPropertiesOPCUpdateRate.Text)
                        Catch

                        End Try
                        OneClickArgs(10) = Val1

                        OneClickArgs(12) = frmBrowseMultipleOPCUAItems.TextBoxGetPropertiesDescription.Text
                        OneClickArgs(13) = frmBrowseMultipleOPCUAItems.CheckBoxGetPropertiesDescription.IsChecked
                        OneClickArgs(14) = frmBrowseMultipleOPCUAItems.TextBoxGetPropertiesUnits.Text

                        OneClickArgs(16) = frmBrowseMultipleOPCUAItems.CheckBoxTrendPoint.IsChecked

                        Dim OPCUAServerName As String = CType(frmBrowseMultipleOPCUAItems.LabelOPCUAServer.Content, String)
                        If OPCUAServerName.StartsWith("_") Then OPCUAServerName = OPCUAServerName.Remove(0, 1)
                        Dim EndPointName As String = CType(frmBrowseMultipleOPCUAItems.LabelOPCUAEndPoint.Content, String)
                        If EndPointName.StartsWith("_") Then EndPointName = EndPointName.Remove(0, 1)
                        OneClickArgs(22) = OPCUAServerName
                        OneClickArgs(23) = frmBrowseMultipleOPCUAItems.m_UseOPCUASecurity
                        OneClickArgs(24) = frmBrowseMultipleOPCUAItems.m_DomainNameSecurityOverride
                        OneClickArgs(25) = frmBrowseMultipleOPCUAItems.LastNodeID
                        OneClickArgs(26) = frmBrowseMultipleOPCUAItems.m_UseUsername
                        OneClickArgs(27) = frmBrowseMultipleOPCUAItems.m_Username
                        OneClickArgs(28) = frmBrowseMultipleOPCUAItems.m_Password
                        OneClickArgs(29) = frmBrowseMultipleOPCUAItems.DriverInterface
                        OneClickArgs(30) = EndPointName
                        OneClickArgs(31) = False
                        Dim Val2 As Double = 100
                        Try
                            Val2 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxHighRange.Text)
                        Catch

                        End Try
                        OneClickArgs(17) = Val2

                        Dim Val3 As Double = 0
                        Try
                            Val3 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxLowRange.Text)
                        Catch

                        End Try
                        OneClickArgs(18) = Val3
                        OneClickArgs(19) = frmBrowseMultipleOPCUAItems.CheckBoxReadOnly.IsChecked

                        Dim Val4 As Double = 1
                        Try
                            Val4 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxGain.Text)
                        Catch

                        End Try
                        OneClickArgs(20) = Val4

                        Dim Val5 As Double = 0
                        Try
                            Val5 = Convert.ToDouble(frmBrowseMultipleOPCUAItems.TextBoxOffset.Text)
                        Catch

                        End Try
                        OneClickArgs(21) = Val5

                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Dim cc(5) As Object
                            cc(0) = 2
                            cc(1) = 1
                            cc(2) = m_RemoteSCADAHostNameSelected
                            cc(3) = ""
                            cc(4) = "OneClickAutomation"
                            cc(5) = OneClickArgs
                            TK = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(cc))), String())
                        Else
                            Dim c1(2) As Object
                            c1(0) = 1
                            c1(1) = "OneClickAutomation"
                            c1(2) = OneClickArgs
                            TK = CType(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(c1))), String())
                        End If
                    End If

                Catch ex As Exception
                    ' A failure here marks the connection offline. TK was declared outside this
                    ' Try and starts as Nothing, so the check below still runs.
                    SetAsOffline()
                End Try


                ' Because TK stays Nothing after an exception, a failed request on this path also
                ' reports that no tags were added.
                If TK Is Nothing Then
                    MessageBox.Show("No Tags have been added", "No OPC Items have been accessed", MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    If TK(0) = "Success" Then

                        DialogResultNotCanceled = True
                        MessageBox.Show(TK(1), "Tags Successfully Added", MessageBoxButton.OK, MessageBoxImage.Information)
                    Else
                        MessageBox.Show(TK(1), "Error Adding Tags", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            End If


        End If
        ' Any successful add flags the project as having unsaved changes.
        If DialogResultNotCanceled = True Then
            PromptForSaveChanges = True
        End If
        ' When tags went into a non-root group, the selected item is collapsed and then expanded
        ' again, so it goes through both state changes.
        If HideGroupsOpen And DialogResultNotCanceled Then
            CType(TV.SelectedItem, TreeViewItem).IsExpanded = False
            CType(TV.SelectedItem, TreeViewItem).IsExpanded = True
        Else
            If DialogResultNotCanceled Then
                ' VB's Or does not short-circuit, but both operands are plain reads. A root target
                ' or an empty selection reloads the whole view, through SelectNetworkNode for the
                ' base node or SelectRemoteSCADAHost when a remote host is selected.
                If TV.SelectedItem Is Nothing Or AddToBase Then

                    If m_RemoteSCADAHostNameSelected = "" Then
                        SelectNetworkNode(False, False, "", "")
                    Else
                        SelectRemoteSCADAHost()
                    End If
                Else
                    ' Reached when the target was a group but HideGroupsOpen is False; the same
                    ' collapse and expand is applied to the selected item.
                    CType(TV.SelectedItem, TreeViewItem).IsExpanded = False
                    CType(TV.SelectedItem, TreeViewItem).IsExpanded = True
                End If

            End If
        End If
    End Sub

#End Region

End Class
