' Shows the One Click Data Logging property editor and sends the edited properties to the server
' in a single SetProperties request. On Loaded, the shared Props list goes into a hosted
' OneClickDataLog control. On OK, the props and editor controls come back from that control before
' SetOneClickDBProperties runs. That method flattens the props into parallel name and value
' arrays. It then sends them either as nested protobuf messages inside a FENREVELPacket, or as
' nested object arrays through SecureWelreZo, depending on the selected server version and
' m_OPCWCF.UseProtobuf. The caller must set m_OPCWCF, m_NetworkNode, m_RemoteSCADAHost, the
' version and the port before OK is pressed.
Imports ProtoBuf
Imports System.IO
Imports System.Windows

Public Class WindowOneClickDataLogging
    Private m_Props As List(Of FENREVEL_DriverLibrary.ClassProperty)

    Dim OneClickDB As New OneClickDataLog
    Private m_ApplyChanges As Boolean
    ''' <summary>
    ''' Maps property names to their editor elements; replaced by the hosted control's map on OK,
    ''' and indexed by PropName when the values are built.
    ''' </summary>
    Dim m_controls = New Dictionary(Of String, FrameworkElement)

    Friend m_OPCWCF As IOPCWCF
    Friend m_NetworkNode As String = ""
    Friend m_RemoteSCADAHost As String = ""
    ''' <summary>
    ''' Compared against 300 and 311 to choose the message format and how credentials are packed.
    ''' </summary>
    Friend m_LastSelectedWelreZoVersionBaseOrRemoteSCADA As Integer
    Friend m_PortNumber As String

    ''' <summary>
    ''' The editor control is created with the window, but it only receives m_Props here, so Props
    ''' must be assigned before the window loads.
    ''' </summary>
    Private Sub WindowOneClickDataLogging_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        OneClickDB.Background = System.Windows.Application.Current.MainWindow.FindResource("ToolBarBackgroundColor")
        MainGrid.Children.Add(OneClickDB)
        OneClickDB.Props = m_Props
    End Sub
    Public Property Props As List(Of FENREVEL_DriverLibrary.ClassProperty)
        Get
            Return m_Props
        End Get
        Set(value As List(Of FENREVEL_DriverLibrary.ClassProperty))
            m_Props = value
        End Set
    End Property

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' The control's props and controls are copied back before sending, and DialogResult
        ' becomes True even when the send reports an error.
        m_Props = OneClickDB.Props
        m_controls = OneClickDB.m_controls
        SetOneClickDBProperties()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub SetOneClickDBProperties()
        Dim serializeData() As Object
        Dim BaseGroup As String

        ' Legacy layout: the remote form has host fields, so the payload goes in slot 5; the local
        ' form uses slot 2.
        Dim wrapper(5) As Object
        If m_RemoteSCADAHost <> "" Then
            wrapper(0) = 2 'SCADAVersion
            wrapper(1) = 1 'LDCMode
            wrapper(2) = m_RemoteSCADAHost
            wrapper(3) = ""
            wrapper(4) = "SecureConfigValues"
        Else
            wrapper(0) = 1 'SCADAVersion
            wrapper(1) = "SecureConfigValues"
        End If

        Dim userP = GetUserAndPassword(m_NetworkNode, m_RemoteSCADAHost) 'ModuleNetworkConnect
        Dim pack(4) As Object
        pack(0) = 1
        pack(1) = userP.User
        pack(2) = userP.PasswordEncrypted
        pack(3) = "One Click Data Logging"


        Dim innerWrapper(2) As Object
        innerWrapper(0) = 1
        innerWrapper(1) = "SetProperties"
        Dim inner2Wrapper(2) As Object
        ' Both arrays are sized by the number of editor controls, so there must be one control per
        ' non-tab property.
        Dim Names(m_controls.Count - 1) As String
        Dim vals(m_controls.Count - 1) As Object

        'Build a list of properties without 'tabs'
        Dim newProps = New List(Of FENREVEL_DriverLibrary.ClassProperty)
        Dim i As Int16 = 0
        For Each p As FENREVEL_DriverLibrary.ClassProperty In m_Props
            ' Props whose names hold "<TAB>" or "</TAB>" only group the editor's tabs and are not
            ' sent; the DBBaseGroupName value is kept for slot 0 of the values.
            If Not p.PropName.ToUpper.Contains("<TAB>") And Not p.PropName.ToUpper.Contains("</TAB>") Then
                newProps.Add(p)
                If p.PropName = "DBBaseGroupName" Then
                    BaseGroup = p.PropValue
                End If
            End If
        Next


        i = 0
        Dim name As String
        Dim choices() As String
        For Each p In newProps
            Try
                name = p.PropName
                Names(i) = name
                ' A changed control supplies a fresh prop and has its flag reset. Otherwise a
                ' choice-list value is reduced to the entry that is flagged as selected.
                If m_controls(name).HasChanged Then
                    p = m_controls(name).GetProp
                    m_controls(name).HasChanged = False
                ElseIf p.PropType Is GetType(System.Linq.Enumerable) Then
                    If p.PropValue.GetType.IsArray = True Then
                        choices = p.PropValue
                    ElseIf p.PropValue.GetType Is GetType(String) Then
                        choices = {"0", p.PropValue, "1"}
                    End If

                    ' Choices come in triples whose middle item is the value and whose last item
                    ' is 1 when selected. For {"0","A","0","1","B","1"}, j=0 sees "0", and j=3
                    ' sees "1" and picks "B". A plain string is wrapped as {"0",value,"1"}, so it
                    ' is kept as is.
                    For j As Integer = 0 To choices.Count - 1 Step 3
                        If CDbl(choices(j + 2)) = 1 Then
                            p.PropValue = choices(j + 1)
                            Exit For
                        End If
                    Next
                End If

                vals(i) = p.PropValue
                i = i + 1
            Catch ex As Exception
                Xceed.Wpf.Toolkit.MessageBox.Show("Error: " & p.PropName & ex.Message, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Next

        ' The first value sent is always the base group name, whatever the first prop held.
        vals(0) = BaseGroup
        Try
            If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And Me.m_OPCWCF.UseProtobuf Then
                Dim values As New Config_Values()
                values.Version = 1
                ' Below 311 the plain user and encrypted password travel in the message. From 311
                ' on, only a remote request carries credentials, as a computed AB string with an
                ' empty user name.
                If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                    values.UserName = userP.User
                    values.EncryptedPassword = userP.passwordEncrypted
                Else
                    If m_RemoteSCADAHost <> "" Then
                        values.UserName = ""
                        values.EncryptedPassword = ABFunctions.ComputeABAsString(userP.User, userP.passwordEncrypted)
                    End If
                End If
                values.ConvertPropertiesVersion = 1
                values.FromConfigApp = True
                values.ConfigType = "One Click Data Logging"

                Dim serializedValue As Config_Sub_Values = New Config_Sub_Values()
                serializedValue.Version = 1
                serializedValue.MethodName = "SetProperties"

                ' Three levels of nesting: the names and values are serialized into
                ' Config_SubValues, which is serialized into Config_Values, which becomes the
                ' packet's data.
                Dim serializeValue1 As Config_SetProperties = New Config_SetProperties
                serializeValue1.ItemNames = Names
                Dim fenrevelValues(vals.Length - 1) As FENREVEL_Value
                For i1 = 0 To vals.Length - 1
                    fenrevelValues(i1) = New FENREVEL_Value(vals(i1))
                Next
                serializeValue1.FENREVELValues = fenrevelValues
                Dim m1 = New MemoryStream()
                Serializer.Serialize(m1, serializeValue1)
                Dim serializedValues1 As Byte() = m1.ToArray()
                serializedValue.PackedValueFromRequest = serializedValues1

                Dim m = New MemoryStream()

                Serializer.Serialize(m, serializedValue)
                Dim serializedValues As Byte() = m.ToArray()
                values.PackedValueFromRequest = serializedValues

                m = New MemoryStream()
                Serializer.Serialize(m, values)
                serializedValues = m.ToArray()

                m = New MemoryStream()
                Dim p0 As New FENREVELPacket
                If m_RemoteSCADAHost <> "" Then
                    p0.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                    p0.LDCMode = LDC_Handling_Modes.Remote_Request
                    p0.LDCHost = m_RemoteSCADAHost
                Else
                    p0.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                End If
                ' From 311 on, a local request uses command 1065, and its payload is wrapped by
                ' ConfigPack with the AB string and the base instance ID; the reply is unwrapped
                ' with the same pair below.
                If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHost = "" Then
                    p0.CommandNumber = 1065
                    Dim paramString = ABFunctions.ComputeABAsString(userP.User, userP.passwordEncrypted)
                    serializedValues = ABFunctions.ConfigPack(paramString, Me.m_OPCWCF.BaseInstanceID, serializedValues)
                Else
                    p0.CommandNumber = FENREVELCommands.ConfigValues
                End If
                p0.DataAsBytes = serializedValues
                p0.DataAsBytes = serializedValues
                Serializer.Serialize(m, p0)
                Dim serializedData As Byte() = m.ToArray
                ' The network-node credentials used for transport are separate from the SCADA user
                ' placed inside the message.
                Dim up = ModuleNetworkConnect.GetNetworkUserAndPassword(Me.m_NetworkNode)

                Dim returnvalues = Me.m_OPCWCF.SecureFENREVELProtobuf(serializedData, up.User, up.PasswordEncrypted, m_RemoteSCADAHost <> "")
                Dim failedConfig As Boolean = False
                If Me.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                    Dim paramString = ""
                    If m_RemoteSCADAHost <> "" Then
                        paramString = ABFunctions.ComputeABAsString(userP.User, userP.passwordEncrypted)
                    Else
                        paramString = Me.m_OPCWCF.BaseInstanceID
                    End If
                    ' If the reply cannot be unpacked, a network error is shown and the reply is
                    ' not deserialized.
                    Try
                        returnvalues = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(userP.User, userP.passwordEncrypted), paramString, returnvalues)
                    Catch ex As Exception
                        Xceed.Wpf.Toolkit.MessageBox.Show("Network Error", "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                        failedConfig = True
                    End Try
                End If

                If failedConfig = False Then
                    Dim myFENREVELReturnValue = Serializer.Deserialize(Of Config_Values_Result)(New MemoryStream(returnvalues))
                    If myFENREVELReturnValue.Success = False Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error " & myFENREVELReturnValue.ErrorString, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If
            Else
                ' Legacy form: {1, "SetProperties", {unset, Names, vals}} is converted to bytes
                ' and placed in the credentials pack.
                inner2Wrapper(1) = Names
                inner2Wrapper(2) = vals
                innerWrapper(2) = inner2Wrapper
                pack(4) = ClassByteConvert.ToByte(innerWrapper)
                If m_RemoteSCADAHost <> "" Then
                    wrapper(5) = pack
                Else
                    wrapper(2) = pack
                End If

                serializeData = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(wrapper)))
                ' A Nothing reply means the server could not be reached; otherwise item 0 is
                ' "Success" or item 1 holds the error text.
                If serializeData Is Nothing Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("Cannot set properties on the " & (OEM_Engine_Service) & " at " & m_NetworkNode & " Port Number " & m_PortNumber, "Connect to " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
                Else
                    If serializeData(0).ToString <> "Success" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error " & serializeData(1).ToString, "Set Properties", MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception while building or sending either form ends in the same connection
            ' message, with the node and port.
            Xceed.Wpf.Toolkit.MessageBox.Show("Cannot set properties on the " & (OEM_Engine_Service) & " at " & m_NetworkNode & " Port Number " & m_PortNumber, "Connect to " & OEM_Engine_Service, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try

    End Sub

End Class
