' Manages the tag browser window's link to the service and builds the tag text for direct OPC
' items. Service calls go through the proxy in m_OPCWCF in one of two forms. The first is a
' protobuf-serialized FENREVELPacket with a command number, used when the stored version is at
' least 300 and the proxy has UseProtobuf set. The second is a legacy SecureWelreZo call that
' carries an object array with a command name. CheckIfDifferentWelreZo and ReleaseOPCBrowseNodes
' use the shared version and last-used fields to send disconnect requests. GetParameterStrings
' fills ParameterTypesArray and takes the window offline on any error, and UpdateFinalTag rebuilds
' the DirectOPC tag string when the data type or update rate changes.
Imports Newtonsoft.Json
Imports System.Drawing.Text
Imports MahApps.Metro.Controls
Imports System.IO
Imports ProtoBuf
Imports System.Xml.Serialization
Imports System.Windows.Media
Partial Public Class TagBrowser
    Inherits MetroWindow

    ''' <summary>
    ''' Returns the window to its unconnected look and clears the connection state. The zeroed
    ''' version fields make the gates in GetParameterStrings (&gt;= 128) and ReleaseOPCBrowseNodes
    ''' (&gt; 1) skip their requests. Because m_OPCWCF becomes Nothing, a proxy has to be assigned
    ''' again before any further service call.
    ''' </summary>
    Private Sub SetAsOffline()
        ButtonSelectNode.Background = Brushes.Firebrick
        ButtonSelectRemoteSCADANode.Background = New SolidColorBrush(Color.FromArgb(255, 43, 43, 43))
        ButtonSelectRemoteSCADANode.Visibility = Windows.Visibility.Hidden
        ComboBoxRemoteSCADANodes.Visibility = Windows.Visibility.Hidden
        lblLDC.Visibility = Windows.Visibility.Hidden
        CheckBoxUseTCP.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
        CheckBoxUseBackup.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
        ' With the host name cleared, later requests take the base-node V1 packet and legacy
        ' paths.
        m_RemoteSCADAHostNameSelected = ""
        m_LastSelectedWelreZoVersion = 0
        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0
        m_OPCWCF = Nothing
    End Sub

    ''' <summary>
    ''' Maps index 1 and 2 to fixed key strings. Any other index, including 0 or a negative value,
    ''' yields an empty string.
    ''' </summary>
    Private Function GetKeyString(ByVal Index As Integer) As String

        Select Case Index
            Case 1
                Return "REPLACE_WITH_KEY_1"
            Case 2
                Return "REPLACE_WITH_KEY_2"
            Case Else
                Return ""
        End Select


    End Function
    ''' <summary>
    ''' Fills ParameterTypesArray with the parameter type names from the selected node or remote
    ''' host. Below version 128 nothing is requested and the array keeps its previous contents. For
    ''' example, version 250 takes the legacy SecureWelreZo call, while version 300 with UseProtobuf
    ''' set sends command 57 as a protobuf packet. Any exception from building, sending or decoding
    ''' lands in the Catch, which calls SetAsOffline.
    ''' </summary>
    Private Sub GetParameterStrings()
        Try
            Dim mClassUserAndPassword As ClassUserAndPassword = QuameFen.ModuleNetworkConnect.GetNetworkUserAndPassword(m_NetworkNode)
            ' m_OPCWCF must be set before this runs. VB's And evaluates both sides, so the next
            ' test reads m_OPCWCF.UseProtobuf even below version 300, and with no proxy that
            ' throws into the Catch.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                'Get Parameter Strings
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                    ' The parameter is the Short value 1 serialized on its own. It travels inside
                    ' the packet as DataAsBytes.
                    Dim output As New MemoryStream
                    Dim myNumberType As Short = 1
                    ProtoBuf.Serializer.Serialize(output, myNumberType)
                    Dim myParameter() As Byte = output.ToArray()
                    Dim output2 As New MemoryStream
                    Dim myFENREVELPacket As New FENREVELPacket
                    ' A selected remote host switches the packet to V2 with the host in LDCHost.
                    ' The last SecureFENREVELProtobuf argument must agree with that choice.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        myFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        myFENREVELPacket.LDCMode = OASSDCModeType.RemoteSCADAHost

                        myFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        ' V1 packets leave LDCMode and LDCHost unset.
                        myFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    myFENREVELPacket.CommandNumber = 57 'GetParameterTypeStrings()
                    myFENREVELPacket.DataAsBytes = myParameter
                    ProtoBuf.Serializer.Serialize(output2, myFENREVELPacket)
                    Dim thebuffer As Byte() = output2.ToArray()
                    Dim myresult As Byte() = m_OPCWCF.SecureFENREVELProtobuf(thebuffer, mClassUserAndPassword.User, mClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                    Dim output3 As New MemoryStream(myresult)
                    ' The whole reply stream is read as one String array, which replaces
                    ' ParameterTypesArray outright.
                    ParameterTypesArray = ProtoBuf.Serializer.Deserialize(Of String())(output3)
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' Legacy remote form: the packet version, mode, host name, an empty field
                        ' and the command name come before the argument array {1}.
                        ' ClassByteConvert.ToByte packs them all, and FromByte unpacks the reply.
                        ParameterTypesArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({FENREVELPacketVersion.V2_RemoteSCADAHostPlugin, OASSDCModeType.RemoteSCADAHost, m_RemoteSCADAHostNameSelected, "", "GetTag_ParameterType_Strings", New Object() {1}})))
                    Else
                        ' The legacy base form is shorter: the integer 1 stands where the packet
                        ' version goes, followed by the command name and the arguments.
                        ParameterTypesArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "GetTag_ParameterType_Strings", New Object() {1}})))
                    End If
                End If
                'End Get Parameter Strings
            End If
        Catch ex As Exception
            SetAsOffline()
        End Try
    End Sub

    ''' <summary>
    ''' Sets an empty array rather than Nothing, so readers of ParameterTypesArray see zero entries.
    ''' </summary>
    Private Sub ClearParameterStrings()
        ParameterTypesArray = {}
    End Sub

    ''' <summary>
    ''' Acts only when the node name or remote host differs from the pair last recorded. Before
    ''' switching, it asks the previous target, through the previous proxy, to disconnect this
    ''' instance, then records the current proxy and names as last used. On the first call
    ''' mLastUsedOPCWCF is Nothing, so nothing is released and the current target is simply
    ''' recorded. Errors from the previous target are swallowed, so a dead previous connection does
    ''' not block the switch.
    ''' </summary>
    Private Sub CheckIfDifferentWelreZo()
        Dim mClassUserAndPassword As ClassUserAndPassword = QuameFen.ModuleNetworkConnect.GetNetworkUserAndPassword(m_NetworkNode)

        ' Example: moving from node A with no host to node A with host H counts as a change,
        ' because the host names differ.
        If m_LastUsedNetworkNodeSelected <> m_NetworkNodeNameSelected Or m_LastUsedRemoteSCADAHostNameSelected <> m_RemoteSCADAHostNameSelected Then
            'Different node selected
            If mLastUsedOPCWCF IsNot Nothing Then
                ' The queries below read the previous target's version. The current target's
                ' values are put back once the release is done.
                Dim currentVersion As Integer = m_LastSelectedWelreZoVersion
                Dim currentVersionBaseOrRemoteSCADA As Integer = m_LastSelectedWelreZoVersionBaseOrRemoteSCADA
                'Get the version
                Try
                    ' mNewBool marks that the protobuf query gave no usable version, so the legacy
                    ' GetVersion call has to be tried.
                    Dim mNewBool As Boolean = False

                    ' Unlike ReleaseOPCBrowseNodes, this protobuf query is attempted without
                    ' checking the stored version or UseProtobuf. If it fails, control falls
                    ' through to the legacy call.
                    Try
                        Dim output As New MemoryStream
                        ' The value 6 is the sole parameter, and the reply is read back as
                        ' Response_GetVersion_6.
                        Dim versionReplyFormat As Integer = 6
                        ProtoBuf.Serializer.Serialize(output, versionReplyFormat)
                        Dim theparam As Byte() = output.ToArray


                        Dim output2 As New MemoryStream
                        Dim myFENREVELPacket As New FENREVELPacket
                        ' The packet is built for the last-used host and sent through
                        ' mLastUsedOPCWCF, because the version wanted is that of the target being
                        ' left.
                        If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                            myFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            myFENREVELPacket.LDCMode = OASSDCModeType.RemoteSCADAHost

                            myFENREVELPacket.LDCHost = m_LastUsedRemoteSCADAHostNameSelected
                        Else
                            myFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If

                        myFENREVELPacket.CommandNumber = 300 'GetVersion
                        myFENREVELPacket.DataAsBytes = theparam
                        ProtoBuf.Serializer.Serialize(output2, myFENREVELPacket)
                        Dim thebuffer As Byte() = output2.ToArray()
                        Dim myresult As Byte() = mLastUsedOPCWCF.SecureFENREVELProtobuf(thebuffer, mClassUserAndPassword.User, mClassUserAndPassword.PasswordEncrypted, m_LastUsedRemoteSCADAHostNameSelected <> "")
                        Dim output3 As New MemoryStream(myresult)
                        Dim mResponse_GetVersion_6 As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(output3)

                        ' A version below 1, such as 0, counts as no answer and triggers the
                        ' legacy query.
                        If mResponse_GetVersion_6.FENREVELVersion < 1 Then
                            mNewBool = True
                        Else
                            m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = mResponse_GetVersion_6.FENREVELVersion
                            ' Only a base node, with no remote host, also updates
                            ' m_LastSelectedWelreZoVersion. A remote host's version is kept
                            ' only in the BaseOrRemoteSCADA field.
                            If m_LastUsedRemoteSCADAHostNameSelected = "" Then
                                m_LastSelectedWelreZoVersion = m_LastSelectedWelreZoVersionBaseOrRemoteSCADA
                            End If
                        End If
                    Catch ex As Exception
                        mNewBool = True
                    End Try
                    ' Legacy fallback, taken both when the version was below 1 and when the
                    ' protobuf attempt threw.
                    If mNewBool = True Then
                        Dim myReturnData() As Object = {}
                        Dim myParamsData() As Object = {6}
                        If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                            myReturnData = ClassByteConvert.FromByte(mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte({FENREVELPacketVersion.V2_RemoteSCADAHostPlugin, OASSDCModeType.RemoteSCADAHost, m_LastUsedRemoteSCADAHostNameSelected, "", "GetVersion", myParamsData})))
                        Else
                            myReturnData = ClassByteConvert.FromByte(mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte({FENREVELPacketVersion.V1_MainFENREVELPlugin, "GetVersion", myParamsData})))
                        End If
                        ' The first element of the legacy reply is the version. An empty or
                        ' non-numeric reply throws here. The outer Catch then leaves the fields at
                        ' the current target's saved values, and those values decide whether the
                        ' disconnects are sent.
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = myReturnData(0)
                        If m_LastUsedRemoteSCADAHostNameSelected = "" Then
                            m_LastSelectedWelreZoVersion = m_LastSelectedWelreZoVersionBaseOrRemoteSCADA
                        End If
                    End If
                Catch ex As Exception

                End Try
                ' Only versions above 1 get disconnect requests. The two requests below differ
                ' only in the GUID prefix, "L" then "R". Each has its own Try, so a failure of the
                ' first still lets the second be sent.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA > 1 Then
                    Dim myGUIDString As String
                    ' Each disconnect names this instance by its GUID with a one-letter prefix.
                    myGUIDString = "L" & ModuleNetworkConnect.InstanceGUID
                    Try

                        ' The protobuf disconnect carries a Version_String holding version 1 and
                        ' the GUID string. Its reply bytes are not read.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And mLastUsedOPCWCF.UseProtobuf = True Then
                            Dim output As New MemoryStream
                            Dim myString As New Version_String
                            myString.Version = 1
                            myString.TheString = myGUIDString
                            ProtoBuf.Serializer.Serialize(output, myString)
                            Dim myParameter() As Byte = output.ToArray()
                            Dim output2 As New MemoryStream
                            Dim myFENREVELPacket As New FENREVELPacket
                            If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                                myFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                myFENREVELPacket.LDCMode = OASSDCModeType.RemoteSCADAHost

                                myFENREVELPacket.LDCHost = m_LastUsedRemoteSCADAHostNameSelected
                            Else
                                myFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If

                            myFENREVELPacket.CommandNumber = 280 'DisconnectFromServers()
                            myFENREVELPacket.DataAsBytes = myParameter
                            ProtoBuf.Serializer.Serialize(output2, myFENREVELPacket)
                            Dim thebuffer As Byte() = output2.ToArray()
                            Dim myresult As Byte() = mLastUsedOPCWCF.SecureFENREVELProtobuf(thebuffer, mClassUserAndPassword.User, mClassUserAndPassword.PasswordEncrypted, m_LastUsedRemoteSCADAHostNameSelected <> "")
                        Else
                            ' The legacy disconnect passes {1, GUID} as its arguments, in the
                            ' remote or base layout used for GetParameterStrings.
                            If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                                mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte({FENREVELPacketVersion.V2_RemoteSCADAHostPlugin, OASSDCModeType.RemoteSCADAHost, m_LastUsedRemoteSCADAHostNameSelected, "", "DisconnectFromServers", New Object() {1, myGUIDString}}))
                            Else
                                mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "DisconnectFromServers", New Object() {1, myGUIDString}}))
                            End If
                        End If

                    Catch ex As Exception

                    End Try
                    ' Same request with the "R" prefix, sent even if the "L" request failed.
                    myGUIDString = "R" & ModuleNetworkConnect.InstanceGUID
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And mLastUsedOPCWCF.UseProtobuf = True Then
                            Dim output As New MemoryStream
                            Dim myString As New Version_String
                            myString.Version = 1
                            myString.TheString = myGUIDString
                            ProtoBuf.Serializer.Serialize(output, myString)
                            Dim myParameter() As Byte = output.ToArray()
                            Dim output2 As New MemoryStream
                            Dim myFENREVELPacket As New FENREVELPacket
                            If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                                myFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                myFENREVELPacket.LDCMode = OASSDCModeType.RemoteSCADAHost

                                myFENREVELPacket.LDCHost = m_LastUsedRemoteSCADAHostNameSelected
                            Else
                                myFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            myFENREVELPacket.CommandNumber = 280 'DisconnectFromServers()
                            myFENREVELPacket.DataAsBytes = myParameter
                            ProtoBuf.Serializer.Serialize(output2, myFENREVELPacket)
                            Dim thebuffer As Byte() = output2.ToArray()
                            Dim myresult As Byte() = mLastUsedOPCWCF.SecureFENREVELProtobuf(thebuffer, mClassUserAndPassword.User, mClassUserAndPassword.PasswordEncrypted, m_LastUsedRemoteSCADAHostNameSelected <> "")
                        Else
                            If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                                mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte({FENREVELPacketVersion.V2_RemoteSCADAHostPlugin, OASSDCModeType.RemoteSCADAHost, m_LastUsedRemoteSCADAHostNameSelected, "", "DisconnectFromServers", New Object() {1, myGUIDString}}))
                            Else
                                mLastUsedOPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "DisconnectFromServers", New Object() {1, myGUIDString}}))
                            End If
                        End If

                    Catch ex As Exception

                    End Try
                End If
                m_LastSelectedWelreZoVersion = currentVersion
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = currentVersionBaseOrRemoteSCADA
                'Finnished releasing connection...
            End If
            ' From here on, the current proxy and names become the previous target for the next
            ' switch and for ReleaseOPCBrowseNodes.
            mLastUsedOPCWCF = m_OPCWCF

            m_LastUsedNetworkNodeSelected = m_NetworkNodeNameSelected
            m_LastUsedRemoteSCADAHostNameSelected = m_RemoteSCADAHostNameSelected

        End If
    End Sub

    ''' <summary>
    ''' Without a previous proxy there is nothing to release. The stored version is refreshed first,
    ''' then the same two "L"/"R" disconnects follow as in CheckIfDifferentWelreZo.
    ''' </summary>
    Friend Sub ReleaseOPCBrowseNodes()
        If mLastUsedOPCWCF Is Nothing Then
            Exit Sub
        End If
        Dim mClassUserAndPassword As ClassUserAndPassword = QuameFen.ModuleNetworkConnect.GetNetworkUserAndPassword(m_NetworkNode)
        Try
            Dim mNewBool As Boolean = False
            ' The protobuf query runs only when the stored version is at least 300 and UseProtobuf
            ' is set; otherwise mNewBool is set at once. The query goes through m_OPCWCF with the
            ' currently selected host. Only m_LastSelectedWelreZoVersionBaseOrRemoteSCADA is
            ' updated, and it is not restored afterwards.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                Try
                    Dim output As New MemoryStream
                    Dim versionReplyFormat As Integer = 6
                    ProtoBuf.Serializer.Serialize(output, versionReplyFormat)
                    Dim theparam As Byte() = output.ToArray
                    Dim output2 As New MemoryStream
                    Dim myFENREVELPacket As New FENREVELPacket
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        myFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        myFENREVELPacket.LDCMode = OASSDCModeType.RemoteSCADAHost

                        myFENREVELPacket.LDCHost = m_RemoteSCADAHostNameSelected
                    Else
                        myFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If

                    myFENREVELPacket.CommandNumber = 300 'GetVersion
                    myFENREVELPacket.DataAsBytes = theparam
                    ProtoBuf.Serializer.Serialize(output2, myFENREVELPacket)
                    Dim thebuffer As Byte() = output2.ToArray()
                    Dim myresult As Byte() = m_OPCWCF.SecureFENREVELProtobuf(thebuffer, mClassUserAndPassword.User, mClassUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                    Dim output3 As New MemoryStream(myresult)
                    Dim mResponse_GetVersion_6 As Response_GetVersion_6 = ProtoBuf.Serializer.Deserialize(Of Response_GetVersion_6)(output3)

                    If mResponse_GetVersion_6.FENREVELVersion < 1 Then
                        mNewBool = True
                    Else
                        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = mResponse_GetVersion_6.FENREVELVersion
                    End If
                Catch ex As Exception
                    mNewBool = True
                End Try
            Else
                mNewBool = True
            End If
            If mNewBool = True Then
                Dim myReturnData() As Object = {}
                Dim myParamsData() As Object = {6}
                If m_RemoteSCADAHostNameSelected <> "" Then
                    myReturnData = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({FENREVELPacketVersion.V2_RemoteSCADAHostPlugin, OASSDCModeType.RemoteSCADAHost, m_RemoteSCADAHostNameSelected, "", "GetVersion", myParamsData})))
                Else
                    myReturnData = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({FENREVELPacketVersion.V1_MainFENREVELPlugin, "GetVersion", myParamsData})))
                End If
                ' If this throws, the stored version stays as it was and still decides the
                ' disconnects below.
                m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = myReturnData(0)
            End If
        Catch ex As Exception

        End Try
        ' Example: a stored version of 350 with UseProtobuf set sends two command-280 packets, 150
        ' sends two legacy calls, and 0 or 1 sends none.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA > 1 Then
            Dim myGUIDString As String
            myGUIDString = "L" & ModuleNetworkConnect.GetInstanceGUID
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                    Dim output As New MemoryStream
                    Dim myString As New Version_String
                    myString.Version = 1
                    myString.TheString = myGUIDString
                    ProtoBuf.Serializer.Serialize(output, myString)
                    Dim myParameter() As Byte = output.ToArray()
                    Dim output2 As New MemoryStream
                    Dim myFENREVELPacket As New FENREVELPacket
                    ' The protobuf packets take their host from
                    ' m_LastUsedRemoteSCADAHostNameSelected, while the legacy calls use
                    ' m_RemoteSCADAHostNameSelected. The two agree once CheckIfDifferentWelreZo
                    ' has recorded the current selection.
                    If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                        myFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        myFENREVELPacket.LDCMode = OASSDCModeType.RemoteSCADAHost

                        myFENREVELPacket.LDCHost = m_LastUsedRemoteSCADAHostNameSelected
                    Else
                        myFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    myFENREVELPacket.CommandNumber = 280 'DisconnectFromServers()
                    myFENREVELPacket.DataAsBytes = myParameter
                    ProtoBuf.Serializer.Serialize(output2, myFENREVELPacket)
                    Dim thebuffer As Byte() = output2.ToArray()
                    Dim myresult As Byte() = m_OPCWCF.SecureFENREVELProtobuf(thebuffer, mClassUserAndPassword.User, mClassUserAndPassword.PasswordEncrypted, m_LastUsedRemoteSCADAHostNameSelected <> "")
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({FENREVELPacketVersion.V2_RemoteSCADAHostPlugin, OASSDCModeType.RemoteSCADAHost, m_RemoteSCADAHostNameSelected, "", "DisconnectFromServers", New Object() {1, myGUIDString}}))
                    Else
                        m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "DisconnectFromServers", New Object() {1, myGUIDString}}))
                    End If
                End If
            Catch ex As Exception

            End Try
            ' Second request, with the "R" prefix, sent even when the first failed.
            myGUIDString = "R" & ModuleNetworkConnect.GetInstanceGUID
            Try
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf = True Then
                    Dim output As New MemoryStream
                    Dim myString As New Version_String
                    myString.Version = 1
                    myString.TheString = myGUIDString
                    ProtoBuf.Serializer.Serialize(output, myString)
                    Dim myParameter() As Byte = output.ToArray()
                    Dim output2 As New MemoryStream
                    Dim myFENREVELPacket As New FENREVELPacket
                    If m_LastUsedRemoteSCADAHostNameSelected <> "" Then
                        myFENREVELPacket.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                        myFENREVELPacket.LDCMode = OASSDCModeType.RemoteSCADAHost

                        myFENREVELPacket.LDCHost = m_LastUsedRemoteSCADAHostNameSelected
                    Else
                        myFENREVELPacket.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                    End If
                    myFENREVELPacket.CommandNumber = 280 'DisconnectFromServers()
                    myFENREVELPacket.DataAsBytes = myParameter
                    ProtoBuf.Serializer.Serialize(output2, myFENREVELPacket)
                    Dim thebuffer As Byte() = output2.ToArray()
                    Dim myresult As Byte() = m_OPCWCF.SecureFENREVELProtobuf(thebuffer, mClassUserAndPassword.User, mClassUserAndPassword.PasswordEncrypted, m_LastUsedRemoteSCADAHostNameSelected <> "")
                Else
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({FENREVELPacketVersion.V2_RemoteSCADAHostPlugin, OASSDCModeType.RemoteSCADAHost, m_RemoteSCADAHostNameSelected, "", "DisconnectFromServers", New Object() {1, myGUIDString}}))
                    Else
                        m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "DisconnectFromServers", New Object() {1, myGUIDString}}))
                    End If
                End If
            Catch ex As Exception

            End Try
        End If


    End Sub


#Region "Direct OPC"
    ''' <summary>
    ''' Switches the input area between direct OPC entry and normal tag entry. When checked, it
    ''' shows the OPC item box with its access path, update rate, data type and keep-on-scan fields,
    ''' and hides the tag box and array message. When unchecked, it does the reverse. Hidden, unlike
    ''' Collapsed, keeps each control's space in the layout.
    ''' </summary>
    Private Sub cb_DirectOPCItenChanged()
        If CheckBoxDirectOPC.IsChecked Then
            LabelTag.Content = "OPC Item"

            LabelDirectOPCAccessPath.Visibility = Windows.Visibility.Visible
            TextBoxDirectOPCAccessPath.Visibility = Windows.Visibility.Visible

            LabelDirectOPCUpdateRate.Visibility = Windows.Visibility.Visible
            TextBoxDirectOPCUpdateRate.Visibility = Windows.Visibility.Visible
            LabelDirectOPCUpdateRateSeconds.Visibility = Windows.Visibility.Visible
            LabelDirectOPCDataType.Visibility = Windows.Visibility.Visible
            ComboBoxDirectOPCDataType.Visibility = Windows.Visibility.Visible
            CheckBoxKeepOnScan.Visibility = Windows.Visibility.Visible

            LabelArrayMessage.Visibility = Windows.Visibility.Hidden
            TextBoxTag.Visibility = Windows.Visibility.Hidden
            TextBoxOPCItem.Visibility = Windows.Visibility.Visible
        Else
            LabelTag.Content = "Tag"

            LabelDirectOPCAccessPath.Visibility = Windows.Visibility.Hidden
            TextBoxDirectOPCAccessPath.Visibility = Windows.Visibility.Hidden

            LabelDirectOPCUpdateRate.Visibility = Windows.Visibility.Hidden
            TextBoxDirectOPCUpdateRate.Visibility = Windows.Visibility.Hidden
            LabelDirectOPCUpdateRateSeconds.Visibility = Windows.Visibility.Hidden
            LabelDirectOPCDataType.Visibility = Windows.Visibility.Hidden
            ComboBoxDirectOPCDataType.Visibility = Windows.Visibility.Hidden
            CheckBoxKeepOnScan.Visibility = Windows.Visibility.Hidden

            LabelArrayMessage.Visibility = Windows.Visibility.Visible
            TextBoxTag.Visibility = Windows.Visibility.Visible
            TextBoxOPCItem.Visibility = Windows.Visibility.Hidden

        End If
    End Sub
    ''' <summary>
    ''' Shows the element count fields only for an array reference, meaning text that contains
    ''' "Value[" and ends with "]". For example, "Pump.Value[4]" shows them and "Pump.Value" hides
    ''' them. A direct OPC tag written by UpdateFinalTag ends in True or False, so it hides them.
    ''' </summary>
    Private Sub TextBoxTag_TextChanged(sender As Object, e As EventArgs) Handles TextBoxTag.TextChanged
        Dim mVisible As Boolean = False

        If TextBoxTag.Text.EndsWith("]") = True AndAlso TextBoxTag.Text.Contains("Value[") = True Then
            mVisible = True
        End If

        If mVisible = True Then
            LabelNumberOfElements.Visibility = Windows.Visibility.Visible
            TextBoxNumberOfElements.Visibility = Windows.Visibility.Visible
        Else
            LabelNumberOfElements.Visibility = Windows.Visibility.Hidden
            TextBoxNumberOfElements.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    ''' <summary>
    ''' A new data type selection rebuilds the tag at once.
    ''' </summary>
    Private Sub ComboBoxDirectOPCDataType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBoxDirectOPCDataType.SelectionChanged
        UpdateFinalTag()
    End Sub

    ''' <summary>
    ''' Builds the direct OPC tag string and writes it into TextBoxTag, and also into TextBoxAlias
    ''' unless ForKeysAndTags is set. Without direct OPC, it only copies the tag text into the
    ''' alias, trimmed to the last 254 characters. Any exception is swallowed, and both boxes keep
    ''' their previous text.
    ''' </summary>
    Private Sub UpdateFinalTag()
        Try
            If CheckBoxDirectOPC.IsChecked Then
                Dim myFinalTag As String = ""
                ' When the engine's node is the service node, the prefix can be local or a
                ' remote-hosting path. Otherwise the full \\node\ path is always used.
                If FENREVELEngineNetworkNode = LastServiceNodeForDirectOPCTextUpdate Then
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        ' The selected host matches the engine's own, so the item is addressed
                        ' directly.
                        If FENREVELEngineRemoteSCADAHost = m_RemoteSCADAHostNameSelected Then
                            myFinalTag = "DirectOPC:" & TextBoxOPCItem.Text
                        ElseIf FENREVELEngineRemoteSCADAHost = "" Then
                            ' The path uses the last-used host name. It equals the selected host
                            ' only after CheckIfDifferentWelreZo has recorded it.
                            myFinalTag = "RemoteSCADAHosting." & m_LastUsedRemoteSCADAHostNameSelected & "." & "DirectOPC:" & TextBoxOPCItem.Text
                        Else
                            ' The engine is on a different remote host. For example, node "Srv1"
                            ' and host "H2" give "\\Srv1\RemoteSCADAHosting.H2.DirectOPC:"
                            ' followed by the item.
                            myFinalTag = "\\" & LastServiceNodeForDirectOPCTextUpdate & "\" & "RemoteSCADAHosting." & m_LastUsedRemoteSCADAHostNameSelected & "." & "DirectOPC:" & TextBoxOPCItem.Text
                        End If
                    Else
                        ' With no host selected, this equality holds only when the engine's remote
                        ' host is empty too.
                        If FENREVELEngineRemoteSCADAHost = m_RemoteSCADAHostNameSelected Then
                            myFinalTag = "DirectOPC:" & TextBoxOPCItem.Text
                        ElseIf LastServiceNodeForDirectOPCTextUpdate = "localhost" Then
                            ' No network path is built for "localhost". The tag becomes this
                            ' marker, and the suffixes below are still appended to it.
                            myFinalTag = "Invalid Network Path"
                        Else
                            myFinalTag = "\\" & LastServiceNodeForDirectOPCTextUpdate & "\" & "DirectOPC:" & TextBoxOPCItem.Text
                        End If
                    End If

                Else
                    ' A different node always gets the \\node\ prefix, plus the remote-hosting
                    ' segment when a host is selected.
                    If m_RemoteSCADAHostNameSelected <> "" Then
                        myFinalTag = "\\" & LastServiceNodeForDirectOPCTextUpdate & "\" & "RemoteSCADAHosting." & m_LastUsedRemoteSCADAHostNameSelected & "." & "DirectOPC:" & TextBoxOPCItem.Text
                    Else
                        myFinalTag = "\\" & LastServiceNodeForDirectOPCTextUpdate & "\" & "DirectOPC:" & TextBoxOPCItem.Text
                    End If


                End If
                Dim mUpdateRate As Double
                Try
                    mUpdateRate = Convert.ToDouble(TextBoxDirectOPCUpdateRate.Text)
                Catch ex As Exception
                    mUpdateRate = 1
                End Try
                myFinalTag &= ":DirectOPCUpdateRate:" & mUpdateRate.ToString
                Dim mDataType As String = ""
                Try
                    ' With no selection, SelectedItem is Nothing and ToString throws, so the type
                    ' falls back to "Object Type". An empty string gets the same fallback on the
                    ' next check.
                    mDataType = ComboBoxDirectOPCDataType.SelectedItem.ToString
                Catch ex As Exception
                    mDataType = "Object Type"
                End Try
                If mDataType = "" Then mDataType = "Object Type"
                myFinalTag &= ":DirectOPCDataType:" & mDataType

                Dim mAccessPath As String = ""
                ' The access path is appended as typed. Empty text leaves "::" before the next
                ' key.
                mAccessPath = TextBoxDirectOPCAccessPath.Text
                myFinalTag &= ":DirectOPCAccessPath:" & mAccessPath

                ' IsChecked is a nullable Boolean. If it is Nothing, .Value throws and the outer
                ' Catch leaves the text boxes unchanged.
                If CheckBoxKeepOnScan.IsChecked.Value Then
                    myFinalTag &= ":DirectOPCKeepOPCItemOnScan:True"
                Else
                    myFinalTag &= ":DirectOPCKeepOPCItemOnScan:False"
                End If

                ' Example: same node, no host on either side, item "Ch1.Dev1.T1", rate "2", data
                ' type item showing Double, empty access path and keep on scan checked. This gives
                ' "DirectOPC:Ch1.Dev1.T1:DirectOPCUpdateRate:2:DirectOPCDataType:Double:DirectOPCAccessPath::DirectOPCKeepOPCItemOnScan:True".
                ' Setting the text also raises TextBoxTag_TextChanged.
                TextBoxTag.Text = myFinalTag
                If ForKeysAndTags = False Then
                    TextBoxAlias.Text = myFinalTag
                End If
            Else
                If ForKeysAndTags = False Then
                    Dim myAlias As String = TextBoxTag.Text
                    ' Keeps the last 254 characters. A 300-character tag gives Substring(46, 254),
                    ' which drops the first 46.
                    If myAlias.Length > (254) Then
                        myAlias = myAlias.Substring(myAlias.Length - (254), 254)
                    End If
                    TextBoxAlias.Text = myAlias
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Each edit rebuilds the tag at once, so a value still being typed can fall back to rate 1
    ''' until it parses.
    ''' </summary>
    Private Sub TextBoxDirectOPCUpdateRate_TextChanged(sender As Object, e As EventArgs) Handles TextBoxDirectOPCUpdateRate.TextChanged
        UpdateFinalTag()
    End Sub
#End Region


End Class
