' Exports the tags of the selected group to a CSV file and reads tag names back from a CSV file,
' besides routing tree view clicks and expansions to the group, tag and system error handlers. The
' export asks the connected service for a header line and column list, lets the user narrow the
' columns, then requests one CSV line per tag and writes header and lines to a user-chosen file.
' m_LastSelectedWelreZoVersionBaseOrRemoteSCADA picks both the request format (Protobuf packets or
' object arrays converted by ClassByteConvert) and the reply shape. m_RemoteSCADAHostNameSelected
' picks local or remote routing in both formats, and Settings_LastSelectedCSVTagColumns carries
' the column choice between exports.
Imports System.IO
Imports System.ServiceModel
Imports MahApps.Metro.Controls
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports FENREVEL_DriverLibrary
Imports Xceed.Wpf
Imports System.Net.Http
Imports System.Web.Services
Imports System.Security.Cryptography
Imports QRCoder
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Configuration
Imports System.Reflection
Imports System.Windows.Controls.Primitives
Imports System.Text.RegularExpressions
Imports System.Timers

Imports ProtoBuf

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control
    'Region "Private Variables"

#Region "Tag Export"
    ' This code creates a excel csv table of Tag Information
    ' and all fields

    Private Sub ExportToCSV()
        ' stext stays Nothing until the user has picked a file, so the outer catch closes it
        ' inside its own Try to absorb a failure on Nothing.
        Dim stext As StreamWriter
        Dim strLine As String
        Dim strFile As String
        Dim columns As String()
        Dim strings As String()
        Dim TagExportResults As Object()


        ' Both the header request and the row request go through m_OPCWCF, so nothing can be
        ' exported without a service connection.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " + ModuleNetworkConnect.OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim userandpassword As ClassUserAndPassword
        ' These node credentials authenticate the transport call itself; the row request later
        ' also carries per-host credentials from GetUserAndPassword.
        userandpassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)

        Dim SGroup As String = m_SelectedGroup
        ' Only the leading root prefix is stripped. For example, with root "Tags",
        ' "Tags.Pumps.Line1" becomes "Pumps.Line1" and "Tags" alone becomes "".
        If SGroup.StartsWith(m_RootNameGroup + ".") Then SGroup = SGroup.Substring(m_RootNameGroup.Length + 1)
        If SGroup = m_RootNameGroup Then SGroup = ""

        ' CurrentStep is only a progress label shown in the error messages, so its values skip
        ' numbers and carry no count.
        Dim CurrentStep As Integer = 0

        'need variable to hold in case error detected by try catch
        Try

            CurrentStep = 1
            CurrentStep = 3 'working on header
            ' Below this version no header is requested, and the row request further down is
            ' skipped at the same threshold.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then

                CurrentStep = 4
                Try
                    ' Because this is And rather than AndAlso, UseProtobuf is called on the
                    ' service even when the version is below 300.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                        Dim ms As New MemoryStream()
                        Dim Packet As New FENREVELPacket

                        ' A non-empty host name routes the packet through the remote host plugin
                        ' in remote request mode, and an empty one goes to the main plugin; the
                        ' row request uses the same choice.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                            Packet.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin

                        End If
                        ' This header request carries only the command number and no DataAsBytes
                        ' payload, unlike the row request below.
                        Packet.CommandNumber = 102


                        Serializer.Serialize(ms, Packet)
                        Dim PacketByteArray As Byte() = ms.ToArray

                        Dim returnStringPBA As Byte()


                        ' The last argument tells the service whether the call targets a remote
                        ' host, and the reply is decoded as a header line plus a column array.
                        returnStringPBA = m_OPCWCF.SecureFENREVELProtobuf(PacketByteArray, userandpassword.User, userandpassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        Dim StringsByProto As CSV_Header_String = ProtoBuf.Serializer.Deserialize(Of CSV_Header_String)(New MemoryStream(returnStringPBA))
                        strFile = StringsByProto.Header
                        columns = StringsByProto.Columns
                    Else

                        ' The older transport sends an object array of target, method name and
                        ' arguments, turned into bytes by ClassByteConvert, with the reply turned
                        ' back into an Object array.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            CurrentStep = 5
                            'new security method 281020  have to convert to byte array and back
                            Dim obj1 As Object() = {2, 1, m_RemoteSCADAHostNameSelected, "", "CSVHeaderString", New Object() {If(m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 225, 2, 1)}}
                            TagExportResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(obj1)))
                        Else
                            CurrentStep = 6
                            ' The single argument is 2 at version 225 and above, else 1, which
                            ' matches the reply shape that is read at the next version check.
                            Dim obj As Object() = {1, "CSVHeaderString", New Object() {If(m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 225, 2, 1)}}
                            TagExportResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(obj)))
                        End If

                        ' At 225 and above the reply holds the header and a column array. Older
                        ' replies hold only the header, so the columns are built by splitting on
                        ' commas and replacing " - " with ".", e.g. "Tag,Alarm - High" gives "Tag"
                        ' and "Alarm.High".
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 225 Then
                            'system expects a Column Array to be returned
                            strFile = CStr(TagExportResults(0))
                            columns = TagExportResults(1)
                        Else
                            strFile = CStr(TagExportResults(0))
                            Dim tmpString As String() = strFile.Split(",")
                            columns = New String(tmpString.GetLength(0) - 1) {}
                            For x = 0 To tmpString.GetLength(0) - 1 Step +1
                                Dim col As String = tmpString(x)
                                'for item replace just have to replace
                                col = col.Replace(" - ", ".")
                                columns(x) = col
                            Next

                        End If 'is RemoteSCADASystem Connected
                    End If 'is protobuf enabled
                Catch ex As Exception
                    ' Any failure while fetching the header marks the connection offline, and
                    ' execution goes on with the header values as they were.
                    SetAsOffline()
                End Try 'if connected to remote scada system
            End If
            ' From this version the user can choose the columns; below it the full header and
            ' column list are used as fetched.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 141 Then
                'This Version and above supports the more modern CSV Selection Dialog
                'We are able to select the fields we want to export 
                CurrentStep = 7
                Dim StringToReturnForErrorReport As String = ""
                Try
                    ' Might as well let the user pick what fields are to be included in export
                    ' One concern of user is that the field selected does not match target CSV columns

                    CurrentStep = 701
                    Dim WindowCSVColS As New WindowCSVColumnsSelection
                    CurrentStep = 702

                    ' The delimiter is the character right after the first "Tag" in the header,
                    ' e.g. "Tag;Desc;Units" gives ";". If "Tag" is missing or ends the header, the
                    ' comma stays.
                    Dim CSVColumnsDelineator As String = ","
                    Dim PosOfTag As Integer = strFile.IndexOf("Tag")
                    If PosOfTag >= 0 AndAlso strFile.Length > (PosOfTag + 3) Then
                        CSVColumnsDelineator = strFile.Substring(PosOfTag + 3, 1)
                    End If

                    ' This keeps the server's column order, which is used below to rebuild the
                    ' header.
                    Dim FullListOfColumns As String() = strFile.Split(CSVColumnsDelineator)

                    Dim PreviousSelectedColumns As New ArrayList
                    Dim PeviouslySelectedAdded As Boolean = False
                    ' Columns chosen in earlier exports are offered to the dialog so they start
                    ' out selected.
                    If Settings_LastSelectedCSVTagColumns.Count > 0 Then
                        For Each SelectedColumn As String In Settings_LastSelectedCSVTagColumns
                            PreviousSelectedColumns.Add(SelectedColumn)
                        Next
                    End If
                    ' SetAvailableFields returns "Success" or an error text, and any other text
                    ' aborts before a file is created.
                    Dim SetFieldsMsg As String = WindowCSVColS.SetAvailableFields(strFile, columns, PreviousSelectedColumns.ToArray(GetType(String)))

                    If SetFieldsMsg <> "Success" Then
                        'Error setting the Available Fields
                        Xceed.Wpf.Toolkit.MessageBox.Show("Error setting available field in CSV Column Selection dialog" & vbNewLine + SetFieldsMsg, "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If

                    CurrentStep = 703
                    ' Cancelling ends the export without a file and without touching the saved
                    ' column settings.
                    If WindowCSVColS.ShowDialog().Value = False Then
                        Return
                    End If

                    CurrentStep = 8
                    'User has clicked the OK Button and the selected fields are returned as the Columns By Field Method 
                    columns = WindowCSVColS.DesiredFields()
                    ' The saved selection is made to equal this selection: new names are added,
                    ' then names no longer chosen are removed. E.g. saved {A,B} and chosen {B,C}
                    ' adds C, removes A, and saves once.
                    Dim SelectedColumnsHash As New Hashtable
                    For Each SelectedColumn In columns
                        If Not Settings_LastSelectedCSVTagColumns.Contains(SelectedColumn) Then
                            Settings_LastSelectedCSVTagColumns.Add(SelectedColumn)
                            PeviouslySelectedAdded = True
                        End If
                        If Not SelectedColumnsHash.Contains(SelectedColumn) Then
                            SelectedColumnsHash.Add(SelectedColumn, SelectedColumn)
                        End If
                    Next
                    ' Removals are gathered first because removing from
                    ' Settings_LastSelectedCSVTagColumns while it is being enumerated would throw.
                    Dim SelectedRemoveItems As New ArrayList
                    For Each colname As String In Settings_LastSelectedCSVTagColumns
                        If Not SelectedColumnsHash.Contains(colname) Then
                            SelectedRemoveItems.Add(colname)
                        End If
                    Next
                    For Each colname As String In SelectedRemoveItems
                        If Settings_LastSelectedCSVTagColumns.Contains(colname) Then
                            Settings_LastSelectedCSVTagColumns.Remove(colname)
                            PeviouslySelectedAdded = True
                        End If
                    Next
                    ' Settings are written only when the saved selection has changed.
                    If PeviouslySelectedAdded Then
                        SaveSettings()
                    End If

                    ' The header is rebuilt from the chosen names in the server's header order,
                    ' not the dialog's order, joined with the detected delimiter. E.g. header
                    ' "Tag,Desc,Units" with Units and Tag chosen gives "Tag,Units". Matching is by
                    ' exact string.
                    strFile = ""
                    Dim filterList As New Hashtable
                    For Each colname In columns
                        If Not filterList.Contains(colname) Then
                            filterList.Add(colname, colname)
                        End If
                    Next
                    ' ColumnAdded starts False, so the delimiter is written only between names and
                    ' never before the first.
                    Dim ColumnAdded As Boolean
                    For Each colname In FullListOfColumns
                        If filterList.Contains(colname) Then
                            If ColumnAdded Then
                                strFile += CSVColumnsDelineator
                            End If
                            strFile += colname
                            ColumnAdded = True
                        End If
                    Next
                Catch ex As Exception
                    ' After this error the export still goes on to the save dialog with whatever
                    ' header and columns were set by then.
                    Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the Tags did not export properly, Error Step: " & CurrentStep.ToString + vbNewLine + "Exception: " + ex.Message + vbNewLine + StringToReturnForErrorReport, "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try


            End If
            Dim StringResults As String()
            Dim SaveDialog As New Microsoft.Win32.SaveFileDialog()

            SaveDialog.FileName = "" ' Default file name
            SaveDialog.Filter = "CSV Files | *.csv" ' Filter files by extension

            CurrentStep = 9

            SaveDialog.FileName = "" ' Default file name
            Dim results As Boolean? = SaveDialog.ShowDialog()

            ' Cancelling the save dialog ends the export without a message.
            If results.Value = True Then
                CurrentStep = 10
                'user pressed OK button in dialog
                If SaveDialog.FileName = "" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                Dim filename As String = SaveDialog.FileName
                CurrentStep = 11
                ' The writer replaces any existing file, and the header is written before the rows
                ' are requested, so a failed row request still leaves a file holding only the
                ' header.
                stext = New StreamWriter(filename)
                stext.WriteLine(strFile)
                CurrentStep = 12

                ' "Tag Export"
                ' This code creates a excel csv table of Tag Information
                ' and all fields

                CurrentStep = 13
                CurrentStep = 15

                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Dim userandpasswordRemoteHostSecureValidationTag As ClassUserAndPassword

                    ' These credentials belong to the selected host and go inside the request
                    ' payload; at version 311 and above they also produce the value used to unpack
                    ' the reply.
                    userandpasswordRemoteHostSecureValidationTag = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)

                    CurrentStep = 16
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 141 Then
                            ' The Protobuf row request is serialized twice: the group and column
                            ' list go into a Ver_User_Pass_String_Strings message, whose bytes
                            ' become DataAsBytes of the outer packet.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then

                                Dim Ver_User_Pass_TagName As New Ver_User_Pass_String_Strings
                                Ver_User_Pass_TagName.Version = 1
                                ' Below 311 the user and encrypted password are sent as they are.
                                ' At 311 and above a remote host gets a blank user and the
                                ' ComputeABAsString value in the password field, and for the local
                                ' system both fields are left unset.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    Ver_User_Pass_TagName.UserName = userandpasswordRemoteHostSecureValidationTag.User
                                    Ver_User_Pass_TagName.EncryptedPassword = userandpasswordRemoteHostSecureValidationTag.PasswordEncrypted
                                Else
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        Ver_User_Pass_TagName.UserName = ""
                                        Ver_User_Pass_TagName.EncryptedPassword = ABFunctions.ComputeABAsString(userandpasswordRemoteHostSecureValidationTag.User, userandpasswordRemoteHostSecureValidationTag.PasswordEncrypted)
                                    End If
                                End If
                                Ver_User_Pass_TagName.StringValue = SGroup
                                Ver_User_Pass_TagName.StringValues = columns


                                Dim ms As New MemoryStream()
                                Serializer.Serialize(ms, Ver_User_Pass_TagName)
                                Dim PacketByteArray As Byte() = ms.ToArray

                                Dim msPacket As New MemoryStream()
                                Dim Packet As New FENREVELPacket
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    Packet.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    Packet.LDCMode = LDC_Handling_Modes.Remote_Request
                                    Packet.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    Packet.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                Packet.CommandNumber = 69
                                Packet.DataAsBytes = PacketByteArray
                                Serializer.Serialize(msPacket, Packet)
                                Dim PacketPacketByteArray As Byte() = msPacket.ToArray

                                Dim returnStringResultsPacketByteArray As Byte() = m_OPCWCF.SecureFENREVELProtobuf(PacketPacketByteArray, userandpassword.User, userandpassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")

                                ' At 311 and above the reply is packed. ConfigUnPack takes the
                                ' ComputeABAsString value plus a key, which is that same value for
                                ' a remote host and the service's BaseInstanceID for the local
                                ' system.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                    ' In this version the tag name and password must ber encrypted byte array is returned by the system
                                    ' And decoded here
                                    Dim key As String = ""
                                    If m_RemoteSCADAHostNameSelected <> "" Then
                                        key = ABFunctions.ComputeABAsString(userandpasswordRemoteHostSecureValidationTag.User, userandpasswordRemoteHostSecureValidationTag.PasswordEncrypted)
                                    Else
                                        key = m_OPCWCF.BaseInstanceID()
                                    End If

                                    Try
                                        ' If unpacking fails, StringResults gets an error pair, so
                                        ' the Protobuf decode below is skipped and the user sees
                                        ' "Invalid security access.".
                                        returnStringResultsPacketByteArray = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(userandpasswordRemoteHostSecureValidationTag.User, userandpasswordRemoteHostSecureValidationTag.PasswordEncrypted), key, returnStringResultsPacketByteArray)
                                    Catch ex As Exception
                                        'report error on returned packet
                                        StringResults = New String(1) {"Error", "Invalid security access."}
                                    End Try
                                End If

                                ' The reply is a string array whose first element is the status
                                ' and whose other elements are CSV lines.
                                If StringResults Is Nothing Then StringResults = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(returnStringResultsPacketByteArray))
                            Else
                                ' The older transport sends argument version 2, which adds the
                                ' chosen column list to the credentials and group.
                                CurrentStep = 17
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    CurrentStep = 18
                                    'new security method 281020  have to convert to byte array and back
                                    Dim obj2 As Object() = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVTagStringsByGroup", New Object() {2, userandpasswordRemoteHostSecureValidationTag.User, userandpasswordRemoteHostSecureValidationTag.PasswordEncrypted, SGroup, columns}}
                                    StringResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(obj2)))
                                Else
                                    CurrentStep = 19
                                    Dim obj3 As Object() = {1, "SecureGetCSVTagStringsByGroup", New Object() {2, userandpasswordRemoteHostSecureValidationTag.User, userandpasswordRemoteHostSecureValidationTag.PasswordEncrypted, SGroup, columns}}
                                    StringResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(obj3)))
                                End If
                            End If
                        Else
                            ' Between versions 128 and 140 the request sends argument version 1
                            ' without a column list, so the server chooses the columns while the
                            ' file header stays as fetched.
                            CurrentStep = 20
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                CurrentStep = 21
                                'new security method 281020  have to convert to byte array and back
                                Dim obj4 As Object() = {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVTagStringsByGroup", New Object() {1, userandpasswordRemoteHostSecureValidationTag.User, userandpasswordRemoteHostSecureValidationTag.PasswordEncrypted, SGroup}}
                                StringResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(obj4)))
                            Else
                                CurrentStep = 22
                                Dim obj5 As Object() = {1, "SecureGetCSVTagStringsByGroup", New Object() {1, userandpasswordRemoteHostSecureValidationTag.User, userandpasswordRemoteHostSecureValidationTag.PasswordEncrypted, SGroup}}
                                StringResults = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(obj5)))
                            End If
                        End If
                    Catch ex As Exception
                        ' On failure StringResults stays Nothing, which leads to the export error
                        ' message below.
                        SetAsOffline()
                    End Try

                End If
                ' This function contacts the intermediate fenrevel config and fenrevel system 
                ' to export Tags by column selection and returns a file to the config system
                ' Which then serializes it to a file on the config system
                If StringResults Is Nothing Then
                    CurrentStep = 23
                    Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the Tags did not export properly, Error Step 23", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    CurrentStep = 24
                    ' A reply such as {"Success","T1,desc","T2,desc"} yields two lines for the
                    ' file. Any other status shows element 1 as the message, and strings stays
                    ' Nothing, so only the header is written.
                    If StringResults(0) = "Success" Then
                        ' ReDim to length minus 2 leaves one slot per line after the status; a
                        ' reply of just {"Success"} gives ReDim strings(-1), an empty array, so no
                        ' rows are written.
                        ReDim strings(StringResults.GetLength(0) - 2) ' after 28301 is just a list of strings
                        'variable(0) is the success or fail string
                        For X = 1 To StringResults.GetLength(0) - 1
                            strings(X - 1) = StringResults(X)
                        Next
                    Else
                        Xceed.Wpf.Toolkit.MessageBox.Show(StringResults(1), "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If


                End If
                CurrentStep = 26
                ' strings is Nothing when the row request was skipped, failed or returned a
                ' failure status.
                If strings Is Nothing Then
                    ' do nothing
                Else
                    For Each strLine In strings
                        stext.WriteLine(strLine)
                    Next
                End If

                CurrentStep = 27
                ' Closing flushes the buffered writer, so the rows reach the file only at this
                ' point.
                stext.Close()


            End If
        Catch ex As Exception
            ' The writer may still be Nothing if the failure happened before a file was chosen;
            ' the inner Try absorbs that.
            Try
                stext.Close()
            Catch ex2 As Exception

            End Try
            Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the Tags did not export properly, Error Step: " & CurrentStep.ToString + vbNewLine + "Exception: " + ex.Message, "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' The clicked element is walked up to its TreeViewItem, which is focused, and the click is
    ''' marked handled. The group or tag check then reads TV.SelectedItem, not the found item. An
    ''' item counts as a group when its type is not m_TagControlType and its header tooltip is
    ''' "Group" or the root name; every other item counts as a tag. Only the Tags configuration
    ''' reacts.
    ''' </summary>
    Private Sub OnPreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles TV.MouseLeftButtonUp
        Dim treeViewItem As TreeViewItem = VisualUpwardSearch(TryCast(e.Source, DependencyObject))

        If treeViewItem IsNot Nothing Then
            treeViewItem.Focus()
            e.Handled = True
            Select Case ConfigurationType
                Case ConfigType.Tags
                    If (TV.SelectedItem.GetType().FullName <> m_TagControlType AndAlso (TV.SelectedItem.Header.ToolTip = "Group" Or TV.SelectedItem.Header.ToolTip = m_RootNameGroup)) Then
                        GroupSelected()

                    Else
                        TagSelected()
                    End If

            End Select

        End If
    End Sub

#Region "SystemErrors"
    ''' <summary>
    ''' The errors are fetched for the expanded node on every expansion, not only the first.
    ''' </summary>
    Private Sub SystemErrorExpanded(sender As Object, e As RoutedEventArgs)
        Dim SystemErrorsItem As SystemErrorsTreeViewItem
        SystemErrorsItem = CType(sender, SystemErrorsTreeViewItem)
        SecureGetSystemErrors(SystemErrorsItem)
        ' Marking the routed Expanded event handled stops it from bubbling to parent items and
        ' running their expansion handlers as well.
        e.Handled = True
    End Sub
#End Region

    ''' <summary>
    ''' The item's Tag holds the group path string, and the group's tags are loaded on every
    ''' expansion.
    ''' </summary>
    Private Sub GroupExpanded(sender As Object, e As RoutedEventArgs)
        Dim GroupItem As TreeViewItem
        GroupItem = CType(sender, TreeViewItem)
        ShowGroupTags(CStr(GroupItem.Tag), GroupItem)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Returns the distinct values of the "Tag" column of a CSV file. It returns an empty array for
    ''' an empty file name, a missing Tag column or a blank tag, and on other errors it returns the
    ''' tags gathered before the error.
    ''' </summary>
    Private Function ReadTagsFromFile(FileNameToRead As String) As String()
        Dim reader As StreamReader
        Dim EmptyList As String() = New String() {}
        If FileNameToRead = "" Then
            Return EmptyList
        End If
        Dim Line As String
        Dim Header As String
        Dim DataLine As String
        Dim Fields As String()
        Dim FieldValue As String
        Dim TagName As String
        Dim TagColumn As Integer = -1
        Dim ColumnIndex As Integer = 0
        Dim TagsFound As New Hashtable
        Dim KeyColumn As String = "Tag"
        Try
            reader = New StreamReader(FileNameToRead)
            Line = reader.ReadLine()
            Header = Line
            Dim Delimiter As String = ","
            Dim LineLength As Integer
            Dim CharIndex As Integer
            Dim QuoteCount As Integer
            Dim SkipNext As Boolean
            Dim InnerIndex As Integer
            Dim PosOfKey As Integer
            ' The delimiter is found as in the export, from the character after the first "Tag" in
            ' the header line.
            If KeyColumn <> "" Then
                PosOfKey = Header.IndexOf(KeyColumn)
                If PosOfKey >= 0 AndAlso Header.Length > (PosOfKey + KeyColumn.Length) Then
                    Delimiter = Header.Substring(PosOfKey + KeyColumn.Length, 1)
                End If
            End If
            ' Header is reused as the loop variable. A column counts only if its name equals "Tag"
            ' exactly, and if several do, the last one wins.
            For Each Header In Header.Split(Delimiter)
                If Header = KeyColumn Then
                    TagColumn = ColumnIndex
                End If
                ColumnIndex += 1
            Next
            If TagColumn < 0 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("CSV Import missing " + KeyColumn + " Column", "No " + KeyColumn + " Column Found", MessageBoxButton.OK, MessageBoxImage.Error)
                Try
                    reader.Close()
                Catch exClose As Exception
                End Try
                Return EmptyList
            End If
            ' The header line was already read, so each pass reads the next line; Nothing ends the
            ' loop, and empty lines are skipped.
            Do While Line IsNot Nothing
                Line = reader.ReadLine()
                If Line IsNot Nothing AndAlso Line.Length > 0 Then
                    DataLine = Line
                    Fields = New String() {}
                    ' A line that starts with a quote gets a delimiter prepended so its first
                    ' field goes through the quoted branch, which adds an empty first field that
                    ' is dropped after parsing. E.g. "A,B",C in quotes becomes ,"A,B",C, parses to
                    ' "", A,B and C, and ends as A,B and C.
                    Dim LeadingQuote As Boolean = (DataLine(0) = """"c)
                    If LeadingQuote Then
                        DataLine = Delimiter & DataLine
                    End If
                    LineLength = DataLine.Length
                    FieldValue = ""
                    If LineLength > 0 Then
                        For CharIndex = 0 To LineLength - 1
                            ' Each delimiter ends the current field. If a quote follows it, the
                            ' scan jumps past that quote and reads a quoted field in the inner
                            ' loop.
                            If CStr(DataLine(CharIndex)) = Delimiter Then
                                ReDim Preserve Fields(Fields.GetLength(0))
                                Fields(Fields.GetLength(0) - 1) = FieldValue
                                FieldValue = ""
                                ' A quoted field is entered only when at least one character
                                ' follows the opening quote.
                                If CharIndex + 2 < LineLength AndAlso DataLine(CharIndex + 1) = """"c Then
                                    CharIndex = CharIndex + 2
                                    QuoteCount = 1
                                    SkipNext = False
                                    For InnerIndex = CharIndex To LineLength - 1
                                        If DataLine(InnerIndex) = """"c Then
                                            QuoteCount += 1
                                            ' A quote that is the last character closes the field,
                                            ' which is stored at once, and the outer scan ends.
                                            If InnerIndex = LineLength - 1 Then
                                                ReDim Preserve Fields(Fields.GetLength(0))
                                                Fields(Fields.GetLength(0) - 1) = FieldValue
                                                FieldValue = ""
                                                CharIndex = InnerIndex
                                                Exit For
                                            End If
                                            ' A quote followed by a delimiter closes the field
                                            ' only after an even number of quotes, counting the
                                            ' opening one, so delimiters inside quotes stay part
                                            ' of the value. The closing quote itself is never
                                            ' added.
                                            If CStr(DataLine(InnerIndex + 1)) = Delimiter And QuoteCount Mod 2 = 0 Then
                                                ' The delimiter after the closing quote adds the field on the next pass.
                                                CharIndex = InnerIndex
                                                Exit For
                                            End If
                                        End If
                                        If SkipNext Then
                                            SkipNext = False
                                        Else
                                            FieldValue += CStr(DataLine(InnerIndex))
                                            Try
                                                ' A doubled quote inside a quoted field keeps one
                                                ' quote and skips the next, e.g. a""b gives a"b.
                                                ' When InnerIndex is the last character the
                                                ' lookahead index throws, and the catch sets
                                                ' SkipNext instead.
                                                If DataLine(InnerIndex) = """"c And DataLine(InnerIndex + 1) = """"c Then
                                                    SkipNext = True
                                                End If
                                            Catch exQuote As Exception
                                                SkipNext = True
                                            End Try
                                        End If
                                    Next
                                    ' When no closing quote was found, CharIndex moves to the end
                                    ' so the outer scan stops, and the rest of the line is stored
                                    ' below as the last field.
                                    If InnerIndex >= LineLength - 1 Then
                                        CharIndex = InnerIndex
                                    End If
                                End If
                            ElseIf CharIndex > 0 And CharIndex < LineLength - 1 Then
                                ' Outside quotes every character is kept except a quote that
                                ' touches a delimiter.
                                If Not ((CStr(DataLine(CharIndex - 1)) = Delimiter Or CStr(DataLine(CharIndex + 1)) = Delimiter) And DataLine(CharIndex) = """"c) Then
                                    FieldValue += CStr(DataLine(CharIndex))
                                End If
                            ElseIf DataLine(CharIndex) <> """"c Then
                                FieldValue += CStr(DataLine(CharIndex))
                            End If
                        Next
                        ' The last field is stored only if non-empty, so "T1,A," yields two
                        ' fields, not three.
                        If FieldValue.Length > 0 Then
                            ReDim Preserve Fields(Fields.GetLength(0))
                            Fields(Fields.GetLength(0) - 1) = FieldValue
                            FieldValue = ""
                        End If
                        If LeadingQuote Then
                            Fields = Fields.Skip(1).ToArray()
                        End If
                    End If
                    ' A row with fewer fields than the tag column throws. The catch then stops
                    ' reading and shows the error, and the tags gathered so far are returned.
                    TagName = Fields(TagColumn)
                    ' A single blank tag name discards the whole import and returns an empty
                    ' array.
                    If TagName = "" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Must Enter Valid " + KeyColumn + " Name", KeyColumn + " Name Invalid", MessageBoxButton.OK, MessageBoxImage.Error)
                        Try
                            reader.Close()
                        Catch exClose As Exception
                        End Try
                        Return EmptyList
                    End If
                    ' Duplicate tag names are kept once.
                    If Not TagsFound.Contains(TagName) Then
                        TagsFound.Add(TagName, TagName)
                    End If
                End If
            Loop
            reader.Close()
        Catch ex As Exception
            Try
                reader.Close()
            Catch ex2 As Exception
            End Try
            Xceed.Wpf.Toolkit.MessageBox.Show("Error with CSV Import" + vbNewLine + ex.Message, "Error with CSV Import", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' The names come from the Hashtable keys, so their order need not match the file.
        If TagsFound.Count > 0 Then
            Dim TagList(TagsFound.Count - 1) As String
            TagsFound.Keys.CopyTo(TagList, 0)
            Return TagList
        Else
            Return EmptyList
        End If
    End Function


End Class
