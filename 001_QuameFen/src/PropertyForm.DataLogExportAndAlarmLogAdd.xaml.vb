' Exports data logging configuration to CSV files and adds alarm logging groups on the service
' held in m_OPCWCF. Both operations pick a wire format from
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA and m_OPCWCF.UseProtobuf(). One format is a
' protobuf FENREVELPacket sent through SecureFENREVELProtobuf, the other an object array converted
' by ClassByteConvert and sent through SecureWelreZo. A non-empty m_RemoteSCADAHostNameSelected
' sends the request on to that host. A transport exception calls SetAsOffline and leaves the
' result Nothing, which the later checks turn into an error message.
Imports System.IO
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Microsoft.Win32
Imports FENREVEL_DriverLibrary
Imports ProtoBuf
Imports MessageBox = Xceed.Wpf.Toolkit.MessageBox

Partial Public Class PropertyForm
    Inherits Control
#Region "Fields"

#End Region

    ''' <summary>
    ''' Runs in a fixed order: choose a file, fetch the header (version 128 and up), fetch the
    ''' groups, check the result, build LoggingData, write per-group files (164 and up), then write
    ''' LoggingData into the main file. Below 128 nothing is fetched, so the check after the fetches
    ''' always reports failure.
    ''' </summary>
    Private Sub ExportCSVDBConfiguration()

        If m_OPCWCF Is Nothing Then
            MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim saveFileDialog1 As SaveFileDialog = New SaveFileDialog
        saveFileDialog1.Filter = "Text documents (.csv)|*.csv"
        saveFileDialog1.FileName = ""

        ' The WPF SaveFileDialog returns a nullable Boolean; on cancel Result is False and the
        ' method does nothing.
        Dim Result As Boolean = saveFileDialog1.ShowDialog().Value
        If Result = True Then
            ' FileName was cleared before the dialog opened, so an empty name here means none was
            ' chosen.
            If saveFileDialog1.FileName = "" Then
                MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            ' These locals start as Nothing and stay so unless a fetch branch assigns them; the
            ' failure checks further down rely on that.
            Dim SW As StreamWriter
            Dim DataLoggingDataStrings() As Object
            Dim DataLoggingData() As Object
            Dim DataLoggingDataWithFields As CSV_DB_With_Fields_Export
            Dim LoggingData() As String
            Dim NumLoggingGroups As Integer
            Dim CSVWriter As StreamWriter
            Try
                Dim Data As String = ""
                Dim FileName As String = saveFileDialog1.FileName

                ' These network credentials authenticate every SecureFENREVELProtobuf call. They
                ' are separate from the GetUserAndPassword credentials placed inside the request
                ' payloads.
                Dim usernameAndPasswordNetwork As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)


                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                    Try
                        ' And is not short-circuiting, so UseProtobuf() is called even when the
                        ' version is below 300.
                        If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf()) Then
                            Dim stream1 As New MemoryStream
                            Dim fenrevelPacket1 As New FENREVELPacket
                            ' A non-empty remote host gives a V2 packet with Remote_Request mode
                            ' and the host name; otherwise a V1 packet is used. The same choice is
                            ' repeated for every protobuf request in this file.
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                fenrevelPacket1.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                fenrevelPacket1.LDCMode = LDC_Handling_Modes.Remote_Request
                                fenrevelPacket1.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                fenrevelPacket1.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' This request sets no DataAsBytes, and its reply is deserialized as a
                            ' single protobuf string.
                            fenrevelPacket1.CommandNumber = 180
                            Serializer.Serialize(stream1, fenrevelPacket1)
                            Dim outputBytes1() As Byte = stream1.ToArray
                            Dim outbytes1() As Byte = m_OPCWCF.SecureFENREVELProtobuf(outputBytes1, usernameAndPasswordNetwork.User, usernameAndPasswordNetwork.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Data = Serializer.Deserialize(Of String)(New MemoryStream(outbytes1))
                        Else
                            ' The legacy layout is {2, 1, host, "", method, args} for a remote
                            ' host and {1, method, args} for a local one. The header is the first
                            ' element of the converted reply.
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                Data = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "CSVDBHeaderString", New Object() {1}})))(0))
                            Else
                                Data = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "CSVDBHeaderString", New Object() {1}})))(0))
                            End If
                        End If
                    Catch ex As Exception
                        ' After a failure Data stays "", so no header is written and SW is not
                        ' created.
                        SetAsOffline()
                    End Try
                End If

                If Data <> "" Then
                    ' SW is created only when a header arrived, and the group lines are appended
                    ' to the same writer at the end.
                    SW = New StreamWriter(FileName)
                    SW.WriteLine(Data)
                End If

                Dim bUsedProtobuf As Boolean = False
                ' From version 164 the reply also carries per-group field data; versions 128 to
                ' 163 return only the group lines.
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164) Then
                    Dim usernameAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf()) Then
                            bUsedProtobuf = True
                            Dim streamUserPass As New MemoryStream
                            Dim VerUserPass As New Ver_User_Pass
                            VerUserPass.Version = 1
                            ' Below 311 the plain user name and encrypted password are sent. From
                            ' 311 with a remote host, the user name is empty and the password slot
                            ' holds ComputeABAsString of both. From 311 with no remote host,
                            ' neither field is set.
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                                VerUserPass.UserName = usernameAndPassword.User
                                VerUserPass.EncryptedPassword = usernameAndPassword.PasswordEncrypted
                            ElseIf (m_RemoteSCADAHostNameSelected <> "") Then
                                VerUserPass.UserName = ""
                                VerUserPass.EncryptedPassword = ABFunctions.ComputeABAsString(usernameAndPassword.User, usernameAndPassword.PasswordEncrypted)
                            End If
                            Serializer.Serialize(streamUserPass, VerUserPass)
                            Dim outputBytesUserPass() As Byte = streamUserPass.ToArray

                            Dim stream1 As New MemoryStream
                            Dim fenrevelPacket1 As New FENREVELPacket
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                fenrevelPacket1.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                fenrevelPacket1.LDCMode = LDC_Handling_Modes.Remote_Request
                                fenrevelPacket1.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                fenrevelPacket1.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' The Ver_User_Pass bytes travel inside the packet in DataAsBytes.
                            fenrevelPacket1.CommandNumber = 195
                            fenrevelPacket1.DataAsBytes = outputBytesUserPass
                            Serializer.Serialize(stream1, fenrevelPacket1)
                            Dim outputBytes1() As Byte = stream1.ToArray
                            Dim outbytesOpcWcf() As Byte = m_OPCWCF.SecureFENREVELProtobuf(outputBytes1, usernameAndPasswordNetwork.User, usernameAndPasswordNetwork.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim bUnpackFailed As Boolean = False
                            ' From 311 the reply is unpacked with ConfigUnPack before
                            ' deserializing. The key is the same ComputeABAsString value for a
                            ' remote host, or BaseInstanceID() for the local service.
                            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) Then
                                Dim Key As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    Key = ABFunctions.ComputeABAsString(usernameAndPassword.User, usernameAndPassword.PasswordEncrypted)
                                Else
                                    Key = m_OPCWCF.BaseInstanceID()
                                End If
                                Try
                                    outbytesOpcWcf = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(usernameAndPassword.User, usernameAndPassword.PasswordEncrypted), Key, outbytesOpcWcf)
                                Catch ex As Exception
                                    ' A failed unpack sets bUnpackFailed, which skips the
                                    ' deserialization below. DataLoggingDataWithFields then stays
                                    ' Nothing, and the check after the fetches reports the export
                                    ' as failed.
                                    bUnpackFailed = True
                                End Try
                            End If
                            If Not bUnpackFailed Then
                                ' Success, CSVDBStrings, CSVDBFields and ErrorString of this
                                ' object are read in the parsing steps below.
                                DataLoggingDataWithFields = Serializer.Deserialize(Of CSV_DB_With_Fields_Export)(New MemoryStream(outbytesOpcWcf))
                            End If
                        Else
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                ' The legacy reply is an object array: [0] a status string, [1] a
                                ' string array of group lines, then a name and a string array for
                                ' each group.
                                DataLoggingData = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVDBStringsWithFields", New Object() {1, usernameAndPassword.User, usernameAndPassword.PasswordEncrypted}})))
                            Else
                                DataLoggingData = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetCSVDBStringsWithFields", New Object() {1, usernameAndPassword.User, usernameAndPassword.PasswordEncrypted}})))
                            End If
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                ElseIf (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                    ' SecureGetCSVDBStrings returns a flat array with the status at [0] and group
                    ' lines after it.
                    Dim usernameAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            DataLoggingDataStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVDBStrings", New Object() {1, usernameAndPassword.User, usernameAndPassword.PasswordEncrypted}})))
                        Else
                            DataLoggingDataStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetCSVDBStrings", New Object() {1, usernameAndPassword.User, usernameAndPassword.PasswordEncrypted}})))
                        End If
                    Catch ex As Exception
                        SetAsOffline()
                    End Try
                End If

                ' Failure is judged from the variable the branch that ran should have filled. For
                ' example, version 200 without protobuf checks DataLoggingData, and version 150
                ' checks DataLoggingDataStrings.
                Dim bFailed As Boolean = False
                If bUsedProtobuf = True Then
                    If DataLoggingDataWithFields Is Nothing Then
                        bFailed = True
                    End If
                ElseIf ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164) And DataLoggingData Is Nothing) Or
                    ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 164) And DataLoggingDataStrings Is Nothing) Then
                    bFailed = True
                End If
                If bFailed Then
                    Try
                        ' SW is Nothing when no header was written; the empty Catch absorbs that,
                        ' so the message still shows.
                        SW.Close()
                    Catch ex As Exception
                    End Try
                    MessageBox.Show("Error obtaining Data Logging Groups For Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164) Then
                    If bUsedProtobuf Then
                        ' Two status levels are checked: the outer Success flag, then
                        ' returnStrings(0). On an inner failure returnStrings(1) holds the
                        ' message.
                        If (DataLoggingDataWithFields.Success) Then
                            Dim returnStrings As String() = DataLoggingDataWithFields.CSVDBStrings
                            If returnStrings(0) = "Success" Then
                                ' The ReDim bound of length minus 2 drops the status element. For
                                ' example {"Success","a","b","c"} gives LoggingData(0..2) = a, b,
                                ' c, and a reply of just {"Success"} gives an empty array.
                                ReDim LoggingData(returnStrings.GetLength(0) - 2)
                                For i As Integer = 1 To returnStrings.GetLength(0) - 1
                                    LoggingData(i - 1) = returnStrings(i)
                                Next
                            Else
                                Try
                                    SW.Close()
                                Catch ex As Exception
                                End Try
                                MessageBox.Show(returnStrings(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Return
                            End If
                        Else
                            Try
                                SW.Close()
                            Catch ex As Exception
                            End Try
                            MessageBox.Show(DataLoggingDataWithFields.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Return
                        End If
                    Else
                        ' In the legacy reply, element 1 is a string array on success and an error
                        ' message otherwise.
                        If (DataLoggingData(0).ToString = "Success") Then
                            Dim returnStrings As String() = CType(DataLoggingData(1), String())
                            If returnStrings(0) = "Success" Then
                                ReDim LoggingData(returnStrings.GetLength(0) - 2)
                                For i As Integer = 1 To returnStrings.GetLength(0) - 1
                                    LoggingData(i - 1) = returnStrings(i)
                                Next
                            Else
                                Try
                                    SW.Close()
                                Catch ex As Exception
                                End Try
                                MessageBox.Show(returnStrings(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Return
                            End If
                        Else
                            Try
                                SW.Close()
                            Catch ex As Exception
                            End Try
                            MessageBox.Show(CStr(DataLoggingData(1)), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Return
                        End If
                    End If
                Else
                    If (DataLoggingDataStrings(0).ToString = "Success") Then
                        ' Same shift as above, applied directly to the object array and converting
                        ' each element with ToString.
                        ReDim LoggingData(DataLoggingDataStrings.GetLength(0) - 2)
                        For i As Integer = 1 To DataLoggingDataStrings.GetLength(0) - 1
                            LoggingData(i - 1) = DataLoggingDataStrings(i).ToString
                        Next
                    Else

                        Try
                            SW.Close()
                        Catch ex As Exception
                        End Try
                        MessageBox.Show(DataLoggingDataStrings(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                End If
                If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164) Then
                    Dim bFailedExport As Boolean = False
                    If bUsedProtobuf Then
                        ' NumLoggingGroups stays 0 when CSVDBFields is Nothing, so the loop below
                        ' does not run.
                        If DataLoggingDataWithFields.Success = True AndAlso DataLoggingDataWithFields.CSVDBFields IsNot Nothing Then
                            NumLoggingGroups = DataLoggingDataWithFields.CSVDBFields.Length
                        End If
                    Else
                        ' The entries after the first two are name and array pairs. For example,
                        ' length 8 gives (8-2)/2 = 3 groups, with names at 2, 4, 6 and arrays at
                        ' 3, 5, 7, matching slot*2+2 and slot*2+3 below.
                        NumLoggingGroups = CInt((DataLoggingData.GetLength(0) - 2) / 2)
                    End If

                    For slot As Integer = 0 To NumLoggingGroups - 1
                        Dim FileName2 As String = FileName
                        ' Replace removes ".csv" or ".CSV" anywhere in the path, case-sensitively,
                        ' and "_<group>.csv" is appended. For example, cfg.csv with group Line1
                        ' becomes cfg_Line1.csv.
                        FileName2 = FileName2.Replace(".csv", "")
                        FileName2 = FileName2.Replace(".CSV", "")

                        If bUsedProtobuf Then
                            FileName2 = FileName2 & "_" & DataLoggingDataWithFields.CSVDBFields(slot).DBName & ".csv"
                        Else
                            FileName2 = CStr(FileName2 & "_" + DataLoggingData(slot * 2 + 2) + ".csv")
                        End If
                        ' A failure for one group shows a message, sets bFailedExport and moves on
                        ' to the next group. A summary message follows the loop.
                        Try
                            Dim Results() As String
                            If bUsedProtobuf Then
                                Results = DataLoggingDataWithFields.CSVDBFields(slot).CSVStrings
                            Else
                                Results = CType(DataLoggingData(slot * 2 + 3), String())
                            End If
                            ' This StreamWriter constructor overwrites any existing file of that
                            ' name.
                            CSVWriter = New StreamWriter(FileName2)

                            For Each line As String In Results
                                CSVWriter.WriteLine(line)
                            Next
                            CSVWriter.Close()
                        Catch ex As Exception
                            Try
                                CSVWriter.Close()
                            Catch ex2 As Exception
                            End Try
                            bFailedExport = True
                            MessageBox.Show("One or more of the Fields did Not export properly", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
                        End Try
                    Next
                    If bFailedExport Then
                        MessageBox.Show("One or more of the Data Logging Groups Fields did Not export properly", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If

                ' The group lines follow the header in the main file, which is closed only after
                ' all per-group files are written.
                If LoggingData IsNot Nothing Then
                    For Each line As String In LoggingData
                        SW.WriteLine(line)
                    Next
                End If

                SW.Close()
            Catch ex As Exception
                ' Any other exception, for example from file access, closes SW if possible and
                ' shows the exception text.
                Try
                    SW.Close()
                Catch ex2 As Exception
                End Try
                MessageBox.Show("Error obtaining Data Logging Groups For Export" & vbCrLf & "Exception: " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the service confirms the add and the UI has been updated to show the
    ''' new group. Below version 128 no request is sent, Results stays Nothing, and the method
    ''' reports an error and returns False.
    ''' </summary>
    Private Function AddAlarmLoggingGroup() As Boolean
        Dim Name As String = m_controls("Name").GetTextBoxText()
        If Name = "" Then
            MessageBox.Show("Please Enter a Alarm Logging Group Name", "Add Logging Group", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Try
            Dim GTG_Added As Boolean = False
            Dim Results() As String

            Dim usernameAndPasswordNetwork As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128) Then
                ' The payload credentials follow the same version and host rules as in the export.
                Dim usernameAndPassword As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf()) Then
                        Dim VerUP As New Ver_User_Pass_String
                        VerUP.Version = 1
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311) Then
                            VerUP.UserName = usernameAndPassword.User
                            VerUP.EncryptedPassword = usernameAndPassword.PasswordEncrypted
                        ElseIf (m_RemoteSCADAHostNameSelected <> "") Then
                            VerUP.UserName = ""
                            VerUP.EncryptedPassword = ABFunctions.ComputeABAsString(usernameAndPassword.User, usernameAndPassword.PasswordEncrypted)
                        End If
                        ' StringValue carries the new group name; the reply is deserialized as a
                        ' string array with the status at [0].
                        VerUP.StringValue = Name
                        Dim streamUP As New MemoryStream
                        Serializer.Serialize(streamUP, VerUP)
                        Dim outputBytesUP() As Byte = streamUP.ToArray

                        Dim stream1 As New MemoryStream
                        Dim fenrevelPacket1 As New FENREVELPacket
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            fenrevelPacket1.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            fenrevelPacket1.LDCMode = LDC_Handling_Modes.Remote_Request
                            fenrevelPacket1.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            fenrevelPacket1.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        fenrevelPacket1.CommandNumber = 232
                        fenrevelPacket1.DataAsBytes = outputBytesUP
                        Serializer.Serialize(stream1, fenrevelPacket1)
                        Dim outputBytes1() As Byte = stream1.ToArray
                        Dim outbytes1() As Byte = m_OPCWCF.SecureFENREVELProtobuf(outputBytes1, usernameAndPasswordNetwork.User, usernameAndPasswordNetwork.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Results = Serializer.Deserialize(Of String())(New MemoryStream(outbytes1))
                    Else
                        If (m_RemoteSCADAHostNameSelected <> "") Then
                            ' The legacy arguments are {1, user, encrypted password, Name},
                            ' wrapped in the remote or local layout.
                            Results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureAddAlarmDB", New Object() {1, usernameAndPassword.User, usernameAndPassword.PasswordEncrypted, Name}})))
                        Else
                            Results = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureAddAlarmDB", New Object() {1, usernameAndPassword.User, usernameAndPassword.PasswordEncrypted, Name}})))
                        End If
                    End If
                Catch ex As Exception
                    SetAsOffline()
                End Try
            End If

            ' Results is Nothing when the version is below 128 or the request threw; otherwise
            ' Results(1) holds the message whenever Results(0) is not "Success".
            If Results Is Nothing Then
                MessageBox.Show("Alarm Logging Group Was Not Added to " & OEM_Engine_Service, "Error Adding Alarm Logging Group", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                If Results(0) = "Success" Then
                    GTG_Added = True
                Else
                    MessageBox.Show(Results(1), "Error Adding Alarm Logging Group", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If

            If GTG_Added Then
                ' On success the form shows the new group, enables the tag button and marks a
                ' group as selected.
                SetProperties(Name, True)
                btnAddTag.IsEnabled = True
                m_LoggingGroupSelected = True
                ' m_TagHandlersAdded makes sure the handlers are attached only once, so repeated
                ' adds do not stack multiple Click handlers.
                If m_TagHandlersAdded = False Then
                    AddHandler btnAddTag.Click, AddressOf AddAlarmLoggingGroup
                    AddHandler btnAddGroup.Click, AddressOf DeleteAlarmLoggingGroup
                    m_TagHandlersAdded = True
                End If
                ' The group names are refreshed before the search below, which finds the new group
                ' only if it is already in TV or LV.
                SecureGetAlarmDBNames()
                m_NameChanged = False
                m_ApplyChanges = False
                btnApplyChanges.IsEnabled = False
                ' In groups mode each tree root is searched with SearchNode. The first match is
                ' brought into view and selected, and later roots are skipped.
                If m_IsGroupsMode Then
                    'Search
                    For Each Root As TreeViewItem In TV.Items
                        If Root IsNot Nothing Then
                            Dim foundItems As New List(Of TreeViewItem)
                            SearchNode(Root, Name, foundItems)
                            If foundItems.Count > 0 Then
                                BringRootIntoView(foundItems(0))
                                foundItems(0).IsSelected = True
                                Exit For
                            End If
                        End If
                    Next
                Else
                    'Search
                    For Each LVItem As ListViewItem In LV.Items
                        ' In list mode items are matched by Tag against the name; LVItemSelected
                        ' then runs for the current selection.
                        If LVItem.Tag = Name Then
                            LV.SelectedItem = LVItem
                            Exit For
                        End If
                    Next
                    LV.Focus()
                    LVItemSelected()
                End If
                btnAddGroup.IsEnabled = True
                Return True
            End If
            ' A rejected add returns here without resetting the selection and button state; the
            ' reset below runs only after the outer Catch.
            Return False
        Catch ex As Exception
            MessageBox.Show("Cannot Access " & OEM_Engine_Service & ". Error: " & ex.Message, "Alarm Logging Group Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' After an exception the form is left with no group selected and with add and apply
        ' disabled.
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        Return False
    End Function

End Class
