Option Explicit On

Imports System
Imports System.ServiceModel
Imports System.ServiceModel.Channels

''' <summary>
''' The timer callback runs on thread-pool threads while other code calls the Friend methods, which
''' is why the shared hashtables are guarded with SyncLock on their SyncRoot.
''' </summary>
Friend Class ClassClientNetworkNode

    ''' <summary>
    ''' Channel used for every request to the node; Nothing means no connection.
    ''' GetWelreZoServiceAsync sets it to an OASTCPClient or a WCF channel, and several failure
    ''' paths set it back to Nothing.
    ''' </summary>
    Private m_OPCWCF As IOPCWCF
    ''' <summary>
    ''' Kept so that a later reconnect over net.tcp can abort the previous factory before creating a
    ''' new one.
    ''' </summary>
    Private m_TcpOPCServerFactory As System.ServiceModel.ChannelFactory(Of IOPCWCF) = Nothing
    ''' <summary>
    ''' May carry a ":port" suffix and optionally one more colon-separated segment;
    ''' GetWelreZoServiceAsync splits these off before connecting. The constructor also treats
    ''' "localhost" specially.
    ''' </summary>
    Private m_NetworkNode As String
    Private m_RemoteSCADAHostName As String 'In the ABOutBoundMessageServer form, if a UI was selected the remote SCADA name will exist in this string. The OPC Clients will look for tags in the remote SCADA directory
    ''' <summary>
    ''' Primary port, overwritten by the constructor and replaced per connection attempt by a
    ''' numeric port parsed from the node string.
    ''' </summary>
    Private m_TCPPortNumber As Integer = 58727
    ''' <summary>
    ''' Port used when CheckPreferredNetwork picks the OASTCP connection type.
    ''' </summary>
    Private m_BackupPortNumber As Integer = 58737
    ''' <summary>
    ''' Built by the constructor, e.g. node "srv1" with no remote host gives "\\srv1\".
    ''' </summary>
    Private m_NetworkPathForTags As String = ""
    Private m_NeedsNetworkPathForTags As Boolean = False
    ''' <summary>
    ''' Subscribed tag names, stored with the name as both key and value so duplicates collapse;
    ''' m_SourceTags is its array snapshot.
    ''' </summary>
    Private m_colSourceTags As New Hashtable
    ''' <summary>
    ''' Version of the service on the node itself; 0 means unknown and forces a full reconnect in
    ''' GetWelreZoServiceAsync.
    ''' </summary>
    Private m_BaseWelreZoVersion As Integer = 0
    ''' <summary>
    ''' Version that decides request formats: the remote host's version when m_RemoteSCADAHostName
    ''' is set, otherwise a copy of the base version. Thresholds 17, 128, 154, 300 and 311 select
    ''' request forms in GetSyncValues.
    ''' </summary>
    Private m_NodeWelreZoVersion As Integer = 0
    ''' <summary>
    ''' Result of the last CheckRuntimeStatus; the previous value lets ProcessValuesMaster mark
    ''' values offline only on a change from running to stopped.
    ''' </summary>
    Private m_RuntimeStatus As Boolean = False
    Private m_PreviousRuntime As Boolean = False
    ''' <summary>
    ''' Timer period in milliseconds; GetWelreZoServiceAsync replaces it with the rate the node
    ''' reports.
    ''' </summary>
    Friend ClientPacketRate As Integer = 100
    ''' <summary>
    ''' Reentrancy flag: a tick that fires while the previous one is still working returns at once
    ''' instead of overlapping.
    ''' </summary>
    Private m_InProcessValuesMaster As Boolean = False
    ''' <summary>
    ''' Created stopped (infinite due time and period); Init starts it.
    ''' </summary>
    Friend ProcessValuesTimer As New Threading.Timer(AddressOf ProcessValuesMaster, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
    ''' <summary>
    ''' Pending queues filled by callers and drained by the timer, keyed by tag name so repeated
    ''' requests collapse into one entry.
    ''' </summary>
    Private m_ClientTagsToAddList As New Hashtable
    Private m_ClientTagsToRemoveList As New Hashtable
    Private m_ClientTagsToRemoveExceptList As New Hashtable

    ''' <summary>
    ''' Array form of m_colSourceTags; its index order is the order of tag names sent to the node
    ''' and of the value, quality and timestamp arrays returned.
    ''' </summary>
    Private m_SourceTags() As String = {}
    ''' <summary>
    ''' Latest ClassTagValueHolder per tag name, written by GetSyncValues and
    ''' SetBadQualityForNetworkNode and read by GetValues.
    ''' </summary>
    Private m_TagValues As New Hashtable

    Friend Function NetworkNode() As String
        Return m_NetworkNode
    End Function

    Friend Function RemoteSCADAHostName() As String
        Return m_RemoteSCADAHostName
    End Function

    ''' <summary>
    ''' No connection is made here: both versions start at 0, so the first timer tick negotiates
    ''' them.
    ''' </summary>
    Public Sub New(ByVal NetworkNodeName As String, ByVal NewRemoteSCADAHostName As String, ByVal NewTCPPortNumber As Integer, ByVal NewBackupPortNumber As Integer)
        m_NetworkNode = NetworkNodeName
        m_RemoteSCADAHostName = NewRemoteSCADAHostName
        m_TCPPortNumber = NewTCPPortNumber
        m_BackupPortNumber = NewBackupPortNumber
        ' Examples: node "LocalHost" (compared case-insensitively) with host "Plant" gives
        ' "RemoteSCADAHosting.Plant."; node "srv1" with host "Plant" gives
        ' "\\srv1\RemoteSCADAHosting.Plant."; localhost with an empty host leaves the prefix
        ' empty.
        If m_NetworkNode.ToLower() = "localhost" Then
            If m_RemoteSCADAHostName <> "" Then m_NetworkPathForTags = "RemoteSCADAHosting." + m_RemoteSCADAHostName + "."
        Else 'not localhost
            If m_RemoteSCADAHostName <> "" Then
                m_NetworkPathForTags = "\\" + m_NetworkNode + "\RemoteSCADAHosting." + m_RemoteSCADAHostName + "."
            Else
                m_NetworkPathForTags = "\\" + m_NetworkNode + "\"
            End If
        End If
        ' True in every case except localhost with no remote host.
        If m_NetworkPathForTags <> "" Then m_NeedsNetworkPathForTags = True
        ' First tick comes after ClientPacketRate milliseconds (100 by default).
        Init()
    End Sub

    Private Sub Init()
        ProcessValuesTimer.Change(ClientPacketRate, ClientPacketRate)
    End Sub

    ''' <summary>
    ''' Returns an empty array rather than Nothing when no values exist. The holders in the array
    ''' are the same objects that later ticks update, and their order follows the hashtable, not the
    ''' tag order.
    ''' </summary>
    Friend Function GetValues() As ClassTagValueHolder()
        Dim TagUpdates As ClassTagValueHolder() = {}
        SyncLock m_TagValues.SyncRoot
            If m_TagValues.Count > 0 Then
                ReDim TagUpdates(m_TagValues.Count - 1)
                m_TagValues.Values.CopyTo(TagUpdates, 0)
            End If
        End SyncLock
        Return TagUpdates
    End Function

    ''' <summary>
    ''' Only queues the names; they are subscribed at the next tick's AddSourceTagsProcess. An empty
    ''' array returns at once, and the array itself must not be Nothing because GetLength is called
    ''' on it.
    ''' </summary>
    Friend Sub AddSourceTags(ByVal TagsToAdd As String())
        If TagsToAdd.GetLength(0) < 1 Then
            Exit Sub
        End If
        Dim lngIndex As Integer
        Dim strTagName As String
        SyncLock m_ClientTagsToAddList.SyncRoot
            For lngIndex = 0 To TagsToAdd.GetLength(0) - 1
                strTagName = TagsToAdd(lngIndex)
                ' The check is needed because Hashtable.Add throws on a key that is already
                ' present, which would happen for a name repeated in one call or across calls
                ' before a tick.
                If Not m_ClientTagsToAddList.Contains(strTagName) Then
                    m_ClientTagsToAddList.Add(strTagName, strTagName)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Merges the pending names into the subscribed set and rebuilds the snapshot. Locks are taken
    ''' in the order m_colSourceTags then the pending list, the same order the other Process methods
    ''' use.
    ''' </summary>
    Friend Sub AddSourceTagsProcess()
        Dim strTagName As String
        ' Count is read without the lock as a cheap early exit; names queued just after this check
        ' wait for the next tick.
        If m_ClientTagsToAddList.Count < 1 Then
            Exit Sub
        End If
        SyncLock m_colSourceTags.SyncRoot
            SyncLock m_ClientTagsToAddList.SyncRoot
                For Each strTagName In m_ClientTagsToAddList.Keys
                    If Not m_colSourceTags.Contains(strTagName) Then
                        m_colSourceTags.Add(strTagName, strTagName)
                    End If
                Next
                m_ClientTagsToAddList.Clear()
            End SyncLock
            ' ReDim with Count - 1 gives an empty array when Count is 0, which is why only the
            ' CopyTo is guarded.
            ReDim m_SourceTags(m_colSourceTags.Count - 1)
            If m_colSourceTags.Count > 0 Then
                m_colSourceTags.Keys.CopyTo(m_SourceTags, 0)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Queues names like AddSourceTags; an empty array simply adds nothing.
    ''' </summary>
    Friend Sub RemoveSourceTags(ByVal TagsToRemove As String())
        SyncLock m_ClientTagsToRemoveList.SyncRoot
            Dim strTagName As String
            For Each strTagName In TagsToRemove
                If Not m_ClientTagsToRemoveList.Contains(strTagName) Then
                    m_ClientTagsToRemoveList.Add(strTagName, strTagName)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes names from both the subscribed set and the cached values, so GetValues stops
    ''' reporting them. When the set is already empty the pending list is just cleared.
    ''' </summary>
    Private Sub RemoveSourceTagsProcess()
        If m_ClientTagsToRemoveList.Count < 1 Then
            Exit Sub
        End If
        Dim strTagName As String
        SyncLock m_colSourceTags.SyncRoot
            SyncLock m_ClientTagsToRemoveList.SyncRoot
                If m_colSourceTags.Count > 0 Then
                    For Each strTagName In m_ClientTagsToRemoveList.Keys
                        If m_colSourceTags.Contains(strTagName) Then
                            m_colSourceTags.Remove(strTagName)
                        End If
                        ' Hashtable.Remove on a missing key does nothing, so a name with no cached
                        ' value is harmless here.
                        SyncLock m_TagValues.SyncRoot
                            m_TagValues.Remove(strTagName)
                        End SyncLock
                    Next
                End If
                m_ClientTagsToRemoveList.Clear()
            End SyncLock
            ReDim m_SourceTags(m_colSourceTags.Count - 1)
            If m_colSourceTags.Count > 0 Then
                m_colSourceTags.Keys.CopyTo(m_SourceTags, 0)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces, rather than merges with, any keep-list queued earlier, so only the last call
    ''' before a tick takes effect. An empty array leaves the pending list empty, and the process
    ''' step then changes nothing.
    ''' </summary>
    Friend Sub RemoveAllTagsExcept(ByVal TagsToKeep As String())
        Dim strTagName As String
        SyncLock m_ClientTagsToRemoveExceptList.SyncRoot
            m_ClientTagsToRemoveExceptList.Clear()
            For Each strTagName In TagsToKeep
                If Not m_ClientTagsToRemoveExceptList.Contains(strTagName) Then
                    m_ClientTagsToRemoveExceptList.Add(strTagName, strTagName)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rebuilds the subscribed set from the keep-list alone: the set is cleared and refilled, so a
    ''' kept name that was not subscribed before becomes subscribed.
    ''' </summary>
    Private Sub RemoveAllTagsExceptProcess()
        Dim strTagName As String
        If m_ClientTagsToRemoveExceptList.Count < 1 Then
            Exit Sub
        End If
        Dim TagsToNotRemove As New ArrayList
        SyncLock m_colSourceTags.SyncRoot
            m_colSourceTags.Clear()
            SyncLock m_ClientTagsToRemoveExceptList.SyncRoot
                For Each strTagName In m_ClientTagsToRemoveExceptList.Keys
                    If Not m_colSourceTags.Contains(strTagName) Then
                        m_colSourceTags.Add(strTagName, strTagName)
                    End If
                    TagsToNotRemove.Add(strTagName)
                Next
                m_ClientTagsToRemoveExceptList.Clear()
            End SyncLock

            ReDim m_SourceTags(m_colSourceTags.Count - 1)
            If m_colSourceTags.Count > 0 Then
                m_colSourceTags.Keys.CopyTo(m_SourceTags, 0)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called when the runtime goes from running to stopped. Every cached holder keeps its entry
    ''' but reports OFFLINE with a fixed text until a later fetch overwrites it.
    ''' </summary>
    Friend Sub SetBadQualityForNetworkNode()
        SyncLock m_TagValues.SyncRoot
            For Each TagValue As ClassTagValueHolder In m_TagValues.Values
                TagValue.Quality = TagStatus.TagState.OFFLINE
                TagValue.TagValue = "NETWORK FAILURE"
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fetches values for all snapshot tags in one request; each response array is parallel to
    ''' m_SourceTags, so element i belongs to m_SourceTags(i).
    ''' </summary>
    Private Sub GetSyncValues()
        If m_SourceTags.GetLength(0) < 1 Then
            Exit Sub
        End If

        Try
            ' Version 0 (not negotiated) and any version up to 17 make no request. Versions 18 to
            ' 127 pass this test but fail the 128 test below, so a node at version 100, for
            ' example, also gets no values.
            If m_NodeWelreZoVersion <= 17 Then Exit Sub 'local node is older
            Try
                If m_NodeWelreZoVersion >= 128 Then
                    Dim result As Object()
                    ' Network credentials go to the transport call; LDCUnP, looked up for the node
                    ' and remote host, goes inside the request payload.
                    Dim NetworkUnP As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
                    Dim LDCUnP As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostName)
                    ' The protobuf form needs node version 300 or higher and a connection
                    ' reporting UseProtobuf. With And, both operands are evaluated, so UseProtobuf
                    ' is read even for lower versions.
                    If m_NodeWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                        'Protobuf BEGINS HERE-----------------------------------------------
                        Dim Msg As New Ver_User_Pass_Strings
                        Msg.Version = 2
                        ' Below 311 the user and encrypted password travel in the message. From
                        ' 311, with a remote host the user is blank and the password field carries
                        ' ComputeABAsString of both; with 311 or higher and no remote host neither
                        ' field is set.
                        If m_NodeWelreZoVersion < 311 Then
                            Msg.UserName = LDCUnP.User()
                            Msg.EncryptedPassword = LDCUnP.PasswordEncrypted()
                        Else
                            If m_RemoteSCADAHostName <> "" Then
                                Msg.UserName = "" 'use LDCHost header item instead
                                Msg.EncryptedPassword = ABFunctions.ComputeABAsString(LDCUnP.User(), LDCUnP.PasswordEncrypted())
                            End If
                        End If
                        Msg.StringValues = m_SourceTags
                        Dim ProtobufByte As Byte() 'We will put the Compressed Protobuf into this array
                        Dim SerializeMessageStream As New IO.MemoryStream
                        'During serialization the data will be put into a stream.
                        ProtoBuf.Serializer.Serialize(SerializeMessageStream, Msg)
                        ProtobufByte = SerializeMessageStream.ToArray 'Deposit the stream into the Compressed Protobuf

                        ' The serialized request is wrapped in a FENREVELPacket as DataAsBytes. A
                        ' remote host switches the packet to the V2 header naming that host;
                        ' SecureFENREVELProtobuf sends it and returns the response bytes.
                        Dim FENREVELProtoPacket As Byte()
                        Dim PacketForUnsecure As New IO.MemoryStream
                        Dim FENREVELGram As New FENREVELPacket()
                        If m_RemoteSCADAHostName <> "" Then
                            FENREVELGram.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin 'With version 2 we can add the LDC header for using a remote scada system
                            FENREVELGram.LDCMode = LDC_Handling_Modes.Remote_Request 'Use these LDC settings
                            FENREVELGram.LDCHost = m_RemoteSCADAHostName 'This is the remote host name
                        Else
                            FENREVELGram.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin 'To use the standard FENREVEL configuration we want version left to 1 so the remote FENREVEL service does not crash if old.
                        End If
                        FENREVELGram.CommandNumber = 322 'Get Tag Values By String
                        FENREVELGram.DataAsBytes = ProtobufByte 'Populate the FENREVEL Gram with the compressed Protobuf Data Message.
                        ProtoBuf.Serializer.Serialize(PacketForUnsecure, FENREVELGram)
                        FENREVELProtoPacket = PacketForUnsecure.ToArray()
                        FENREVELProtoPacket = m_OPCWCF.SecureFENREVELProtobuf(FENREVELProtoPacket, NetworkUnP.User, NetworkUnP.PasswordEncrypted, m_RemoteSCADAHostName <> "")
                        Dim ResultMsg As Get_Tag_Values_Result
                        ' The response is read as Get_Tag_Values_Result; its Qualities,
                        ' ValuesAsStrings and TimestampsAsStrings arrays are indexed in step with
                        ' m_SourceTags.
                        ResultMsg = ProtoBuf.Serializer.Deserialize(Of Get_Tag_Values_Result)(New IO.MemoryStream(FENREVELProtoPacket))
                        ' When Success is false nothing is touched, so the cached values keep
                        ' their previous contents.
                        If ResultMsg.Success Then
                            Dim TagValue As ClassTagValueHolder
                            Dim Quality As TagStatus.TagState
                            SyncLock m_TagValues.SyncRoot
                                For lngIndex As Integer = 0 To m_SourceTags.GetLength(0) - 1
                                    ' Existing holders are updated in place so arrays handed out
                                    ' by GetValues see new values; a tag without a holder gets one
                                    ' on its first response.
                                    If m_TagValues.Contains(m_SourceTags(lngIndex)) Then
                                        TagValue = DirectCast(m_TagValues.Item(m_SourceTags(lngIndex)), ClassTagValueHolder)
                                    Else
                                        TagValue = New ClassTagValueHolder(m_SourceTags(lngIndex))
                                        m_TagValues.Add(m_SourceTags(lngIndex), TagValue)
                                    End If
                                    ' Quality defaults to BAD; a bad tag shows "?" as its value
                                    ' but still receives the timestamp.
                                    Quality = TagStatus.TagState.BAD
                                    If ResultMsg.Qualities(lngIndex) Then
                                        Quality = TagStatus.TagState.Good
                                        TagValue.TagValue = ResultMsg.ValuesAsStrings(lngIndex)
                                    Else
                                        TagValue.TagValue = "?"
                                    End If
                                    TagValue.Quality = Quality
                                    TagValue.TimeStamp = ResultMsg.TimestampsAsStrings(lngIndex)
                                Next
                            End SyncLock
                        End If
                        ' Returns so that the object-array request below is not also sent.
                        Exit Sub
                    End If

                    ' Object-array form for versions 128 to 299 or connections without protobuf.
                    ' The remote form starts with {2, 1, host, ""} and the local form with {1,
                    ' name}; the inner first element is 2 for node versions 154 and up, otherwise
                    ' 1.
                    If m_RemoteSCADAHostName <> "" Then
                        result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                            ClassByteConvert.ToByte(
                            {2, 1, m_RemoteSCADAHostName, "",
                            "SecureTagValues", New Object() {If(m_NodeWelreZoVersion >= 154, 2, 1), LDCUnP.User, LDCUnP.PasswordEncrypted, m_SourceTags}})))
                    Else
                        result = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                            ClassByteConvert.ToByte(
                            {1, "SecureTagValues",
                            New Object() {If(m_NodeWelreZoVersion >= 154, 2, 1), LDCUnP.User, LDCUnP.PasswordEncrypted, m_SourceTags}})))
                    End If

                    ' A Nothing reply is taken as lost contact and handed to CheckRuntimeStatus,
                    ' which may drop the connection.
                    If result IsNot Nothing Then
                        ' On "Success", elements 1, 2 and 3 hold the value, quality and timestamp
                        ' arrays, parallel to m_SourceTags.
                        If result(0) = "Success" Then
                            Dim vals As Object() = DirectCast(result(1), Object())
                            Dim quals As Boolean() = DirectCast(result(2), Boolean())
                            Dim timestamps As Object() = DirectCast(result(3), Object())
                            Dim TagValue As ClassTagValueHolder
                            Dim Quality As TagStatus.TagState
                            SyncLock m_TagValues.SyncRoot
                                For lngIndex As Integer = 0 To m_SourceTags.GetLength(0) - 1
                                    If m_TagValues.Contains(m_SourceTags(lngIndex)) Then
                                        TagValue = DirectCast(m_TagValues.Item(m_SourceTags(lngIndex)), ClassTagValueHolder)
                                    Else
                                        TagValue = New ClassTagValueHolder(m_SourceTags(lngIndex))
                                        m_TagValues.Add(m_SourceTags(lngIndex), TagValue)
                                    End If
                                    Quality = TagStatus.TagState.BAD
                                    If quals(lngIndex) Then
                                        Quality = TagStatus.TagState.Good
                                        ' A Nothing value makes ToString throw, so that tag shows
                                        ' "?" while its quality stays Good.
                                        Try
                                            TagValue.TagValue = vals(lngIndex).ToString()
                                        Catch ex As Exception
                                            TagValue.TagValue = "?"
                                        End Try
                                    Else
                                        TagValue.TagValue = "?"
                                    End If
                                    TagValue.Quality = Quality
                                    TagValue.TimeStamp = CStr(timestamps(lngIndex))
                                Next
                            End SyncLock
                        End If
                    Else
                        CheckRuntimeStatus()
                    End If
                End If
            Catch ex As Exception
                m_BaseWelreZoVersion = 0
                m_NodeWelreZoVersion = 0
                m_RuntimeStatus = False
            End Try
        Catch ex As Exception
            m_BaseWelreZoVersion = 0
            m_NodeWelreZoVersion = 0
            m_RuntimeStatus = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs synchronously on the timer thread. When the base version is unknown it reconnects and
    ''' negotiates both versions; otherwise it only asks for the node version. At the end any packet
    ''' rate the node reported is applied to the timer.
    ''' </summary>
    Private Sub GetWelreZoServiceAsync()
        Dim PreferredNetwork As Integer
        Dim bolIsOld As Boolean = False
        If m_BaseWelreZoVersion < 1 Then bolIsOld = True
        Dim ServiceVersion As Integer
        ' Starts at the current rate, so the timer is left alone when no reply reports a rate.
        Dim lngClientPacketRate As Integer = ClientPacketRate
        Dim NetworkUnP As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
        If bolIsOld = True Then
            Try
                If m_BaseWelreZoVersion < 1 Then
                    m_OPCWCF = Nothing
                    Dim lngTCPPortNumberToUse As Integer = m_TCPPortNumber
                    Dim lngBackupPortNumberToUse As Integer = m_BackupPortNumber
                    Dim strIP4ToUse As String = NetworkNode()
                    Dim lngCharPosition As Integer
                    lngCharPosition = NetworkNode().LastIndexOf(":")
                    If lngCharPosition > -1 Then
                        Dim TcpPortString As String = NetworkNode().Remove(0, lngCharPosition + 1)
                        strIP4ToUse = NetworkNode().Remove(lngCharPosition)
                        lngCharPosition = strIP4ToUse.LastIndexOf(":")
                        If lngCharPosition > -1 Then
                            TcpPortString = strIP4ToUse.Remove(0, lngCharPosition + 1)
                            strIP4ToUse = strIP4ToUse.Remove(lngCharPosition)
                        End If
                        Try
                            lngTCPPortNumberToUse = Convert.ToInt32(TcpPortString)
                        Catch ex As Exception
                        End Try

                    End If
                    ' The last argument is False here and True in the retry after a failed TCP
                    ' version query.
                    PreferredNetwork = CheckPreferredNetwork(strIP4ToUse, lngTCPPortNumberToUse, lngBackupPortNumberToUse, False)
                    If PreferredNetwork = ConnectionType.NoConnection Then
                        m_OPCWCF = Nothing
                        m_BaseWelreZoVersion = 0
                        m_NodeWelreZoVersion = 0
                        m_RuntimeStatus = False
                    Else
                        ' TCP and OASTCP both use OASTCPClient and differ only in the port,
                        ' primary or backup. Net_Tcp builds a WCF channel on the fixed port in the
                        ' URI and ignores both parsed ports.
                        Select Case PreferredNetwork
                            Case ConnectionType.TCP
                                Dim TCPConnection As New OASTCP.OASTCPClient
                                TCPConnection.Connect(strIP4ToUse, lngTCPPortNumberToUse)
                                m_OPCWCF = TCPConnection
                            Case ConnectionType.OASTCP
                                Dim TCPConnection As New OASTCP.OASTCPClient
                                TCPConnection.Connect(strIP4ToUse, lngBackupPortNumberToUse)
                                m_OPCWCF = TCPConnection
                            Case ConnectionType.Net_Tcp
                                Dim strNetTCPURI As String = "net.tcp://" & strIP4ToUse & ":58724/WelreZoService/OPCWCF/"
                                Dim eadTcpOPCServer As New EndpointAddress(New Uri(strNetTCPURI), New AddressHeader() {})
                                Dim bindingNetTcpOPCServer As New System.ServiceModel.NetTcpBinding
                                ' No transport security and the largest message size Int32 allows;
                                ' the reader quotas are assigned through reflection on the
                                ' binding's ReaderQuotas property.
                                bindingNetTcpOPCServer.Security.Mode = ServiceModel.SecurityMode.None
                                bindingNetTcpOPCServer.MaxReceivedMessageSize = 2147483647
                                Dim myxml As New Xml.XmlDictionaryReaderQuotas
                                myxml.MaxArrayLength = Integer.MaxValue
                                myxml.MaxBytesPerRead = Integer.MaxValue
                                myxml.MaxDepth = Integer.MaxValue
                                bindingNetTcpOPCServer.GetType().GetProperty("ReaderQuotas").SetValue(bindingNetTcpOPCServer, myxml, Nothing)

                                bindingNetTcpOPCServer.Security.Mode = ServiceModel.SecurityMode.None
                                ' Aborts the factory from an earlier connection before replacing
                                ' it.
                                If m_TcpOPCServerFactory IsNot Nothing Then m_TcpOPCServerFactory.Abort()
                                Dim factTcpOPCServer As New System.ServiceModel.ChannelFactory(Of IOPCWCF)(bindingNetTcpOPCServer, eadTcpOPCServer)
                                m_TcpOPCServerFactory = factTcpOPCServer
                                m_OPCWCF = factTcpOPCServer.CreateChannel()
                        End Select
                    End If
                End If
                ' Negotiates the base version: command 317 as protobuf first, then the
                ' object-array GetVersionAndClientPacketRate call if that throws or reports a
                ' version below 1. The client ID sent is an empty string.
                If m_OPCWCF IsNot Nothing Then
                    Dim ClientIDGUID As String = ""
                    Dim VersionRequest As Object() = {6, ClientIDGUID}
                    Dim OldWay As Boolean = False
                    Try
                        'Protobuf BEGINS HERE-----------------------------------------------
                        Dim ProtobufByte As Byte() 'We will put the Compressed Protobuf into this array
                        Dim SerializeMessageStream As New IO.MemoryStream
                        'During serialization the data will be put into a stream.
                        Dim Msg As New Get_Version_And_Client_Packet_Rate()
                        Msg.Version = 6
                        Msg.ClientIDGUID = ClientIDGUID
                        ProtoBuf.Serializer.Serialize(SerializeMessageStream, Msg)
                        ProtobufByte = SerializeMessageStream.ToArray 'Deposit the stream into the Compressed Protobuf

                        'Put the Compressed Protobuf into the FENREVELProto and serialize.
                        Dim FENREVELProtoPacket As Byte()
                        Dim PacketForUnsecure As New IO.MemoryStream
                        Dim FENREVELGram As New FENREVELPacket()
                        FENREVELGram.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin 'With version 2 we can add the LDC header for using a remote scada system
                        FENREVELGram.CommandNumber = 317
                        FENREVELGram.DataAsBytes = ProtobufByte
                        ProtoBuf.Serializer.Serialize(PacketForUnsecure, FENREVELGram)
                        FENREVELProtoPacket = PacketForUnsecure.ToArray()
                        Dim FENREVELMsg As Response_GetVersionAndClientPacketRate
                        FENREVELProtoPacket = m_OPCWCF.SecureFENREVELProtobuf(FENREVELProtoPacket, NetworkUnP.User, NetworkUnP.PasswordEncrypted, False)
                        'Expensive: Need to do the Bin method only with WelreZoClassic and Methods Byte algorithm. If possible jump straight to building an OPCWCF service.
                        FENREVELMsg = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New IO.MemoryStream(FENREVELProtoPacket))
                        ' A reply whose version is below 1 is treated like no answer and sends the
                        ' code to the object-array form.
                        If FENREVELMsg.FENREVELVersion < 1 Then
                            OldWay = True
                        Else
                            m_BaseWelreZoVersion = FENREVELMsg.FENREVELVersion
                            lngClientPacketRate = FENREVELMsg.ClientPacketRate
                        End If
                    Catch ex As Exception
                        OldWay = True
                    End Try

                    If OldWay Then
                        Try
                            Dim results As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "GetVersionAndClientPacketRate", VersionRequest})))
                            ' results(0) is the service version and results(1) the packet rate,
                            ' converted late-bound to Integer.
                            ServiceVersion = results(0)
                            lngClientPacketRate = results(1)
                            m_BaseWelreZoVersion = ServiceVersion
                        Catch ex As Exception
                            Dim lngCheckIndex As Integer
                            ' The retry happens only when the chosen transport was TCP:
                            ' CheckPreferredNetwork runs again with True, and if it picks OASTCP
                            ' the version query is repeated on the backup port. An exception there
                            ' reaches the outer Catch, which drops the connection.
                            If PreferredNetwork = ConnectionType.TCP Then
                                'Our first TCP connection failed so now we simply try to negotiate it again
                                Dim lngTCPPortNumberToUse As Integer = m_TCPPortNumber
                                Dim lngBackupPortNumberToUse As Integer = m_BackupPortNumber
                                Dim strIP4ToUse As String = m_NetworkNode
                                lngCheckIndex = m_NetworkNode.LastIndexOf(":")
                                If lngCheckIndex > -1 Then
                                    Dim TcpPortString As String = m_NetworkNode.Remove(0, lngCheckIndex + 1)
                                    strIP4ToUse = m_NetworkNode.Remove(lngCheckIndex)
                                    'Removes the service name
                                    lngCheckIndex = strIP4ToUse.LastIndexOf(":")
                                    If lngCheckIndex > -1 Then
                                        TcpPortString = strIP4ToUse.Remove(0, lngCheckIndex + 1)
                                        strIP4ToUse = strIP4ToUse.Remove(lngCheckIndex) 'removes the port number and colon
                                    End If
                                    Try
                                        lngTCPPortNumberToUse = Convert.ToInt32(TcpPortString)
                                    Catch

                                    End Try
                                End If
                                PreferredNetwork = CheckPreferredNetwork(strIP4ToUse, lngTCPPortNumberToUse, lngBackupPortNumberToUse, True)
                                If PreferredNetwork = ConnectionType.OASTCP Then
                                    Dim TCPConnection As New OASTCP.OASTCPClient
                                    TCPConnection.Connect(strIP4ToUse, lngBackupPortNumberToUse)
                                    m_OPCWCF = TCPConnection
                                    Dim ProtobufByte As Byte() 'We will put the Compressed Protobuf into this array
                                    Dim SerializeMessageStream As New IO.MemoryStream
                                    'During serialization the data will be put into a stream.
                                    Dim Msg As New Get_Version_And_Client_Packet_Rate()
                                    Msg.Version = 6
                                    Msg.ClientIDGUID = ClientIDGUID
                                    ProtoBuf.Serializer.Serialize(SerializeMessageStream, Msg)
                                    ProtobufByte = SerializeMessageStream.ToArray 'Deposit the stream into the Compressed Protobuf

                                    'Put the Compressed Protobuf into the FENREVELProto and serialize.
                                    Dim FENREVELProtoPacket As Byte()
                                    Dim PacketForUnsecure As New IO.MemoryStream
                                    Dim FENREVELGram As New FENREVELPacket()
                                    FENREVELGram.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin 'With version 2 we can add the LDC header for using a remote scada system
                                    FENREVELGram.CommandNumber = 317
                                    FENREVELGram.DataAsBytes = ProtobufByte
                                    ProtoBuf.Serializer.Serialize(PacketForUnsecure, FENREVELGram)
                                    FENREVELProtoPacket = PacketForUnsecure.ToArray()
                                    Dim FENREVELMsg As Response_GetVersionAndClientPacketRate
                                    FENREVELProtoPacket = m_OPCWCF.SecureFENREVELProtobuf(FENREVELProtoPacket, NetworkUnP.User, NetworkUnP.PasswordEncrypted, False)
                                    'Expensive: Need to do the Bin method only with WelreZoClassic and Methods Byte algorithm. If possible jump straight to building an OPCWCF service.
                                    FENREVELMsg = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New IO.MemoryStream(FENREVELProtoPacket))
                                    If FENREVELMsg.FENREVELVersion < 1 Then
                                        OldWay = True
                                    Else
                                        m_BaseWelreZoVersion = FENREVELMsg.FENREVELVersion
                                        lngClientPacketRate = FENREVELMsg.ClientPacketRate
                                    End If
                                End If
                            End If
                        End Try
                    End If

                    ' Node version: with a remote host it is asked for with the V2 header naming
                    ' that host; without one it is simply the base version.
                    Try
                        If m_RemoteSCADAHostName <> "" Then
                            OldWay = False
                            ' Uses the base version because the node version is not yet known at
                            ' this point.
                            If m_BaseWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                                Try
                                    'Protobuf BEGINS HERE-----------------------------------------------
                                    Dim ProtobufByte As Byte() 'We will put the Compressed Protobuf into this array
                                    Dim SerializeMessageStream As New IO.MemoryStream
                                    'During serialization the data will be put into a stream.
                                    Dim Msg As New Get_Version_And_Client_Packet_Rate()
                                    Msg.Version = 6
                                    Msg.ClientIDGUID = ClientIDGUID
                                    ProtoBuf.Serializer.Serialize(SerializeMessageStream, Msg)
                                    ProtobufByte = SerializeMessageStream.ToArray 'Deposit the stream into the Compressed Protobuf

                                    'Put the Compressed Protobuf into the FENREVELProto and serialize.
                                    Dim FENREVELProtoPacket As Byte()
                                    Dim PacketForUnsecure As New IO.MemoryStream
                                    Dim FENREVELGram As New FENREVELPacket()
                                    FENREVELGram.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin 'With version 2 we can add the LDC header for using a remote scada system
                                    FENREVELGram.LDCMode = LDC_Handling_Modes.Remote_Request 'Use these LDC settings
                                    FENREVELGram.LDCHost = m_RemoteSCADAHostName 'This is the remote host name
                                    FENREVELGram.CommandNumber = 317
                                    FENREVELGram.DataAsBytes = ProtobufByte
                                    ProtoBuf.Serializer.Serialize(PacketForUnsecure, FENREVELGram)
                                    FENREVELProtoPacket = PacketForUnsecure.ToArray()
                                    Dim FENREVELMsg As Response_GetVersionAndClientPacketRate
                                    FENREVELProtoPacket = m_OPCWCF.SecureFENREVELProtobuf(FENREVELProtoPacket, NetworkUnP.User, NetworkUnP.PasswordEncrypted, m_RemoteSCADAHostName <> "")
                                    'Expensive: Need to do the Bin method only with WelreZoClassic and Methods Byte algorithm. If possible jump straight to building an OPCWCF service.
                                    FENREVELMsg = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New IO.MemoryStream(FENREVELProtoPacket))
                                    If FENREVELMsg.FENREVELVersion < 1 Then
                                        OldWay = True
                                    Else
                                        ServiceVersion = FENREVELMsg.FENREVELVersion
                                        lngClientPacketRate = FENREVELMsg.ClientPacketRate
                                        m_NodeWelreZoVersion = ServiceVersion
                                    End If
                                Catch ex As Exception
                                    OldWay = True
                                End Try
                            Else
                                OldWay = True
                            End If
                            If OldWay Then
                                Dim results2 As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostName, "", "GetVersionAndClientPacketRate", VersionRequest})))
                                ServiceVersion = results2(0)
                                lngClientPacketRate = results2(1)
                                m_NodeWelreZoVersion = ServiceVersion
                            End If
                        Else
                            m_NodeWelreZoVersion = m_BaseWelreZoVersion
                        End If
                    Catch ex As Exception
                        m_NodeWelreZoVersion = 0
                        m_RuntimeStatus = False
                    End Try

                End If
            Catch ex As Exception
                m_OPCWCF = Nothing
                m_BaseWelreZoVersion = 0
                m_NodeWelreZoVersion = 0
                m_RuntimeStatus = False
            End Try
        Else
            ' Base version known but node version not, e.g. after a failed remote-host query or a
            ' runtime check that zeroed it. If the query fails, the base version is asked for
            ' again over V1; if that also fails the connection and base version are cleared.
            If m_NodeWelreZoVersion < 1 Then
                Try
                    Dim OldWay As Boolean = False
                    If m_RemoteSCADAHostName <> "" Then
                        If m_BaseWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                            Try
                                'Protobuf BEGINS HERE-----------------------------------------------
                                Dim ProtobufByte As Byte() 'We will put the Compressed Protobuf into this array
                                Dim SerializeMessageStream As New IO.MemoryStream
                                'During serialization the data will be put into a stream.
                                Dim Msg As New Get_Version_And_Client_Packet_Rate()
                                Msg.Version = 6
                                Msg.ClientIDGUID = ""
                                ProtoBuf.Serializer.Serialize(SerializeMessageStream, Msg)
                                ProtobufByte = SerializeMessageStream.ToArray 'Deposit the stream into the Compressed Protobuf

                                'Put the Compressed Protobuf into the FENREVELProto and serialize.
                                Dim FENREVELProtoPacket As Byte()
                                Dim PacketForUnsecure As New IO.MemoryStream
                                Dim FENREVELGram As New FENREVELPacket()
                                FENREVELGram.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin 'With version 2 we can add the LDC header for using a remote scada system
                                FENREVELGram.LDCMode = LDC_Handling_Modes.Remote_Request 'Use these LDC settings
                                FENREVELGram.LDCHost = m_RemoteSCADAHostName 'This is the remote host name
                                FENREVELGram.CommandNumber = 317
                                FENREVELGram.DataAsBytes = ProtobufByte
                                ProtoBuf.Serializer.Serialize(PacketForUnsecure, FENREVELGram)
                                FENREVELProtoPacket = PacketForUnsecure.ToArray()
                                Dim FENREVELMsg As Response_GetVersionAndClientPacketRate
                                FENREVELProtoPacket = m_OPCWCF.SecureFENREVELProtobuf(FENREVELProtoPacket, NetworkUnP.User, NetworkUnP.PasswordEncrypted, m_RemoteSCADAHostName <> "")
                                'Expensive: Need to do the Bin method only with WelreZoClassic and Methods Byte algorithm. If possible jump straight to building an OPCWCF service.
                                FENREVELMsg = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New IO.MemoryStream(FENREVELProtoPacket))
                                If FENREVELMsg.FENREVELVersion < 1 Then
                                    OldWay = True
                                Else
                                    ServiceVersion = FENREVELMsg.FENREVELVersion
                                    lngClientPacketRate = FENREVELMsg.ClientPacketRate
                                    m_NodeWelreZoVersion = ServiceVersion
                                End If
                            Catch ex As Exception
                                OldWay = True
                            End Try

                        Else
                            OldWay = True
                        End If
                        If OldWay Then
                            ' Same object-array request as in the reconnect path, with the client
                            ' ID written inline as an empty string.
                            Dim results3 As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({2, 1, m_RemoteSCADAHostName, "", "GetVersionAndClientPacketRate", New Object() {6, ""}})))
                            ServiceVersion = results3(0)
                            lngClientPacketRate = results3(1)
                            m_NodeWelreZoVersion = ServiceVersion
                        End If
                    Else
                        m_NodeWelreZoVersion = m_BaseWelreZoVersion
                    End If
                Catch ex As Exception
                    m_NodeWelreZoVersion = 0
                    m_RuntimeStatus = False
                    Try
                        Dim OldWay As Boolean = False
                        Try
                            'Protobuf BEGINS HERE-----------------------------------------------
                            Dim ProtobufByte As Byte() 'We will put the Compressed Protobuf into this array
                            Dim SerializeMessageStream As New IO.MemoryStream
                            'During serialization the data will be put into a stream.
                            Dim Msg As New Get_Version_And_Client_Packet_Rate()
                            Msg.Version = 6
                            Msg.ClientIDGUID = ""
                            ProtoBuf.Serializer.Serialize(SerializeMessageStream, Msg)
                            ProtobufByte = SerializeMessageStream.ToArray 'Deposit the stream into the Compressed Protobuf

                            'Put the Compressed Protobuf into the FENREVELProto and serialize.
                            Dim FENREVELProtoPacket As Byte()
                            Dim PacketForUnsecure As New IO.MemoryStream
                            Dim FENREVELGram As New FENREVELPacket()
                            FENREVELGram.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin 'With version 2 we can add the LDC header for using a remote scada system
                            FENREVELGram.CommandNumber = 317
                            FENREVELGram.DataAsBytes = ProtobufByte
                            ProtoBuf.Serializer.Serialize(PacketForUnsecure, FENREVELGram)
                            FENREVELProtoPacket = PacketForUnsecure.ToArray()
                            Dim FENREVELMsg As Response_GetVersionAndClientPacketRate
                            FENREVELProtoPacket = m_OPCWCF.SecureFENREVELProtobuf(FENREVELProtoPacket, NetworkUnP.User, NetworkUnP.PasswordEncrypted, False)
                            'Expensive: Need to do the Bin method only with WelreZoClassic and Methods Byte algorithm. If possible jump straight to building an OPCWCF service.
                            FENREVELMsg = ProtoBuf.Serializer.Deserialize(Of Response_GetVersionAndClientPacketRate)(New IO.MemoryStream(FENREVELProtoPacket))
                            If FENREVELMsg.FENREVELVersion < 1 Then
                                OldWay = True
                            Else
                                m_BaseWelreZoVersion = FENREVELMsg.FENREVELVersion
                                lngClientPacketRate = FENREVELMsg.ClientPacketRate
                            End If
                        Catch
                            OldWay = True
                        End Try
                        If OldWay Then
                            ' Unlike the reconnect path, the version request here carries only the
                            ' number 6, with no client ID.
                            Dim results4 As Object() = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte({1, "GetVersionAndClientPacketRate", New Object() {6}})))
                            ServiceVersion = results4(0)
                            lngClientPacketRate = results4(1)
                            m_BaseWelreZoVersion = ServiceVersion
                        End If
                    Catch ex2 As Exception
                        m_OPCWCF = Nothing
                        m_BaseWelreZoVersion = 0
                    End Try
                End Try
            End If
        End If
        ' The timer is rescheduled only when the rate changed; e.g. a reported 250 against the
        ' current 100 calls Change(250, 250), so the next tick comes 250 ms later. A reported 0
        ' would make the timer fire once and stop, since a zero period disables periodic
        ' signalling.
        If lngClientPacketRate <> ClientPacketRate Then
            ClientPacketRate = lngClientPacketRate
            ProcessValuesTimer.Change(ClientPacketRate, ClientPacketRate)
        End If

    End Sub

    ''' <summary>
    ''' Asks the node whether its runtime is started and stores the answer in m_RuntimeStatus.
    ''' Protobuf sends command 310 with no payload; the object-array form calls
    ''' SecureGetWelreZoObject with "Started".
    ''' </summary>
    Private Sub CheckRuntimeStatus()
        ' Without a known node version there is nothing to ask, so the status is False and no
        ' request is made.
        If m_NodeWelreZoVersion < 1 Then
            m_RuntimeStatus = False
            Exit Sub
        End If
        Dim bolTempHolder As Boolean = False
        Try
            Dim NetworkUnP As ClassUserAndPassword = GetNetworkUserAndPassword(m_NetworkNode)
            Dim LDCUnP As ClassUserAndPassword = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHostName)
            If m_NodeWelreZoVersion >= 300 And m_OPCWCF.UseProtobuf Then
                Dim PacketForUnsecure As New IO.MemoryStream
                Dim FENREVELGram As New FENREVELPacket()
                If m_RemoteSCADAHostName <> "" Then
                    FENREVELGram.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin 'With version 2 we can add the LDC header for using a remote scada system
                    FENREVELGram.LDCMode = LDC_Handling_Modes.Remote_Request 'Use these LDC settings
                    FENREVELGram.LDCHost = m_RemoteSCADAHostName 'This is the remote host name
                Else
                    FENREVELGram.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin 'To use the standard FENREVEL configuration we want version left to 1 so the remote FENREVEL service does not crash if old.
                End If
                FENREVELGram.CommandNumber = 310 'Get OPC Systems Object
                ProtoBuf.Serializer.Serialize(PacketForUnsecure, FENREVELGram)
                Dim FENREVELProtoPacket As Byte() = PacketForUnsecure.ToArray()
                FENREVELProtoPacket = m_OPCWCF.SecureFENREVELProtobuf(FENREVELProtoPacket, NetworkUnP.User, NetworkUnP.PasswordEncrypted, m_RemoteSCADAHostName <> "")
                ' The response bytes are deserialized directly into a Boolean.
                bolTempHolder = ProtoBuf.Serializer.Deserialize(Of Boolean)(New IO.MemoryStream(FENREVELProtoPacket))

            Else
                Dim results As Object()
                If m_RemoteSCADAHostName <> "" Then
                    results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                        ClassByteConvert.ToByte(
                        {2, 1, m_RemoteSCADAHostName, "",
                        "SecureGetWelreZoObject", New Object() {1, LDCUnP.User, LDCUnP.PasswordEncrypted, "Started"}})))
                Else
                    results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(
                        ClassByteConvert.ToByte(
                        {1, "SecureGetWelreZoObject",
                        New Object() {1, LDCUnP.User, LDCUnP.PasswordEncrypted, "Started"}})))
                End If
                ' The status becomes True only for a reply with at least two elements whose first
                ' is "Success"; any other reply leaves it False.
                If results IsNot Nothing Then
                    If results.GetLength(0) > 1 Then
                        If results(0) = "Success" Then
                            bolTempHolder = results(1)
                        End If
                    End If
                Else
                    ' A Nothing reply zeroes the node version. The connection and base version are
                    ' dropped only without a remote host; with one, the next tick re-asks just the
                    ' node version over the existing connection.
                    m_NodeWelreZoVersion = 0
                    If m_RemoteSCADAHostName = "" Then
                        m_OPCWCF = Nothing
                        m_BaseWelreZoVersion = 0
                    End If
                End If
            End If
            m_RuntimeStatus = bolTempHolder
        Catch ex As Exception
            m_OPCWCF = Nothing
            m_BaseWelreZoVersion = 0
            m_NodeWelreZoVersion = 0
            m_RuntimeStatus = False
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback that drives the whole cycle: negotiate if needed, check the runtime, apply
    ''' queued tag changes, then fetch values.
    ''' </summary>
    Private Sub ProcessValuesMaster(ByVal state As Object)
        If m_InProcessValuesMaster = True Then Exit Sub

        m_InProcessValuesMaster = True
        ' Covers the first tick and every path that zeroed the node version.
        If m_NodeWelreZoVersion < 1 Then
            GetWelreZoServiceAsync()
        End If
        If m_RuntimeStatus = False Then
            CheckRuntimeStatus()
            If m_RuntimeStatus = False Then
                ' Values are marked offline once, on the change from running to stopped, not on
                ' every tick while stopped.
                If m_PreviousRuntime = True Then SetBadQualityForNetworkNode()
            End If
        End If
        m_PreviousRuntime = m_RuntimeStatus
        ' Order matters: removals run before additions, so a tag both added and removed within one
        ' interval ends up subscribed. The keep-list replaces the set, and pending additions are
        ' then merged on top of it.
        RemoveSourceTagsProcess()
        RemoveAllTagsExceptProcess()
        AddSourceTagsProcess()
        ' Runs after the tag changes so the request uses the rebuilt snapshot.
        GetSyncValues()
        m_InProcessValuesMaster = False
    End Sub

End Class
