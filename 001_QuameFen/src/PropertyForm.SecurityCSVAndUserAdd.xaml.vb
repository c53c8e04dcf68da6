' Imports the namespaces for CSV import and export of the string lists shown in a property form's
' user-group, alarm-group, driver and filter editors, and for adding a user on the selected
' network node. Export writes a one-column file whose header word depends on the property's input
' type and name. Import reads the header to find the matching column and the separator, splits
' each row with its own quote-aware parser, collects unique values in a hashtable and passes them
' to the named control's AddSecTags. Adding a user checks the name and password with the two
' validators and sends the request in one of three wire formats chosen by the node's version
' number. On success it refreshes the users and selects the new entry in the tree or list view.
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Windows.Markup
Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Math
Imports Xceed.Wpf.Toolkit
Imports System.Security.Permissions
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Ink
Imports MahApps.Metro.Controls
Imports System.Threading.Tasks.Task
Imports Newtonsoft.Json
Imports System.Web
Imports FENREVEL_DriverLibrary

Partial Public Class PropertyForm
    Inherits Control


    ''' <summary>
    ''' Context-menu handler. The sender is read late-bound and must expose GetProp and Prop. It
    ''' uses the same header words that CSVImportSec searches for, so a file written here carries a
    ''' header that the import can locate. Cancelling the dialog writes nothing.
    ''' </summary>
    Private Sub CSVExportSecTags(ByVal Sender As Object, e As RoutedEventArgs) 'FORM CONTEXT MENUS handlers
        Dim prop As ClassProperty
        prop = Sender.GetProp()
        ' FileName is cleared before the dialog is shown, so it opens without a suggested name.
        Dim i As New Microsoft.Win32.SaveFileDialog

        i.FileName = ""
        i.Filter = "CSV Files | *.csv"
        i.FileName = ""
        Dim Result As Boolean
        ' ShowDialog returns a nullable Boolean, and Value is True only when the user confirms a
        ' file.
        Result = i.ShowDialog().Value

        Dim Tag As String

        If Result Then
            Dim FileName As String = i.FileName
            If FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Dim FileNametoRead As String = FileName
            If FileNametoRead <> "" Then
                Dim ColumnName As String
                Dim sw As StreamWriter
                Dim rowString As String
                Try
                    Dim varCtrlType As Object = Sender.Prop.PropInputType
                    ' Header selection. UserGroups and AlarmGroups input types are checked first.
                    ' Group and test-connection controls default to Driver but take the filter
                    ' word when the property name is one of the SpB filter lists. Any other input
                    ' type is checked by name the same way and falls back to Tag. For example, a
                    ' different input type with PropName SpBFilterEdgeNodes gets the header Edge
                    ' Node.
                    If varCtrlType = ClassProperty.ePropInputType.UserGroups Then
                        ColumnName = "Field Name"
                    ElseIf varCtrlType = ClassProperty.ePropInputType.AlarmGroups Then
                        ColumnName = "Alarm Group"
                    ElseIf (varCtrlType = ClassProperty.ePropInputType.GroupControl) OrElse (varCtrlType = ClassProperty.ePropInputType.TestConnectionControl) Then
                        ColumnName = "Driver"
                        If (Sender.Prop.PropName = "DriversThatStartWithIncludeList") Or (Sender.Prop.PropName = "DriversThatStartWithDisableList") Then
                            ColumnName = "Driver"
                        ElseIf (Sender.Prop.PropName = "SpBFilterGroups") Then
                            ColumnName = "Group"
                        ElseIf (Sender.Prop.PropName = "SpBFilterEdgeNodes") Then
                            ColumnName = "Edge Node"
                        ElseIf (Sender.Prop.PropName = "SpBFilterDevices") Then
                            ColumnName = "Device"
                        End If
                    ElseIf (Sender.Prop.PropName = "DriversThatStartWithIncludeList") Or (Sender.Prop.PropName = "DriversThatStartWithDisableList") Then
                        ColumnName = "Driver"
                    ElseIf (Sender.Prop.PropName = "SpBFilterGroups") Then
                        ColumnName = "Group"
                    ElseIf (Sender.Prop.PropName = "SpBFilterEdgeNodes") Then
                        ColumnName = "Edge Node"
                    ElseIf (Sender.Prop.PropName = "SpBFilterDevices") Then
                        ColumnName = "Device"
                    Else
                        ColumnName = "Tag"
                    End If
                    ' A StreamWriter opened on a path overwrites any existing file. The layout is
                    ' the header on the first line and then one value per line, with no
                    ' separators, since the file has a single column.
                    sw = New StreamWriter(FileNametoRead)
                    sw.WriteLine(ColumnName)
                    ' PropValue is indexed as an array. Each element is converted to a string and
                    ' passed through FullConvertForExcelForceString, so the spreadsheet form of
                    ' each value is decided there.
                    For index As Object = 0 To prop.PropValue.Length - 1
                        Tag = CStr(prop.PropValue(index))
                        rowString = FullConvertForExcelForceString(Tag)
                        sw.WriteLine(rowString)
                    Next
                    sw.Close()
                Catch ex As Exception
                    Try
                        sw.Close()
                    Catch ex2 As Exception

                    End Try
                    Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the rows did Not export properly", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If

        End If
    End Sub
    ''' <summary>
    ''' Reads a CSV file into the list control named ControlName. TagListToUse and ControlName
    ''' choose the header word to look for. The header line gives both the column index and the
    ''' separator. Every later non-empty line is split, the value in that column is kept, and
    ''' duplicates are dropped. Values reach the control only at the end, and only if at least one
    ''' was collected.
    ''' </summary>
    Private Sub CSVImportSec(ByVal FileNameToRead As String, ByVal TagListToUse As SecTagsType, ByVal ControlName As String)
        If FileNameToRead = "" Then
            Exit Sub
        End If
        Dim FileReadMyName As String
        Dim rowString As String
        Dim Tags As String
        Dim TagColumn As Integer = -1
        Dim Columns As Integer = 0
        ' Dest holds each imported value as both key and value. The hashtable's key order, not the
        ' file order, is the order passed to AddSecTags.
        Dim Dest As New Hashtable
        Dim TagColumnName As String = ""
        ' A TagListToUse outside these three cases leaves TagColumnName empty. The separator then
        ' stays a comma, and the header scan only matches an empty header field.
        Select Case TagListToUse
            Case SecTagsType.Tags
                If (ControlName = "DriversThatStartWithIncludeList") Or (ControlName = "DriversThatStartWithDisableList") Then
                    TagColumnName = "Driver"
                ElseIf ControlName = "SpBFilterGroups" Then
                    TagColumnName = "Group"
                ElseIf ControlName = "SpBFilterEdgeNodes" Then
                    TagColumnName = "Edge Node"
                ElseIf ControlName = "SpBFilterDevices" Then
                    TagColumnName = "Device"
                Else
                    TagColumnName = "Tag"
                End If
            Case SecTagsType.TrendHistory
                TagColumnName = "Field Name"
            Case SecTagsType.AlarmGroups
                TagColumnName = "Alarm Group"
        End Select

        Dim rowReader As StreamReader
        Try
            rowReader = New StreamReader(FileNameToRead)
            ' An empty file leaves the header as Nothing. The exception that follows is caught and
            ' shown, and nothing is added.
            FileReadMyName = rowReader.ReadLine
            rowString = FileReadMyName
            Dim DefaultSeparator As String = ","
            Dim TypeSeparatorLocation As Integer
            ' Separator detection takes the character right after the first occurrence of the
            ' column name in the header. For the header Tag;Description and the column Tag, the
            ' character at index 3 is a semicolon, so semicolon is used. If the name ends the
            ' header, the comma default stays.
            If TagColumnName <> "" Then
                TypeSeparatorLocation = rowString.IndexOf(TagColumnName)
                If (TypeSeparatorLocation >= 0) AndAlso (rowString.Length > (TypeSeparatorLocation + TagColumnName.Length)) Then
                    DefaultSeparator = rowString.Substring(TypeSeparatorLocation + TagColumnName.Length, 1)
                End If
            End If
            ' The header is split on that one character, and column indexes count from zero. The
            ' loop does not stop at a match, so a later column with the same name wins.
            ' Name,Tag,Note gives TagColumn 1.
            For Each rowString In rowString.Split(CType(DefaultSeparator, Char))
                If rowString = TagColumnName Then
                    TagColumn = Columns
                End If
                Columns += 1
            Next
            ' Without the column nothing is imported, and the file is closed before returning.
            If TagColumn < 0 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("CSV Import missing " & TagColumnName & " Column", "No " & TagColumnName & " Column Found", MessageBoxButton.OK, MessageBoxImage.Error)
                Try
                    rowReader.Close()
                Catch ex As Exception

                End Try
                Exit Sub
            End If
            ' Reads the data rows. Empty lines are skipped.
            FileReadMyName = rowReader.ReadLine
            While FileReadMyName IsNot Nothing
                If FileReadMyName.Length > 0 Then
                    rowString = FileReadMyName

                    ' Hand-written splitter. strSplit grows by one element per field and
                    ' strTempField collects the current field's characters. bolQuotesEncountered
                    ' marks the first quote of a doubled pair so the second is skipped.
                    Dim strSplit() As String = New String() {}
                    Dim intIndex As Integer
                    Dim intFieldCount As Integer
                    Dim strTempField As String
                    Dim bolQuotesEncountered As Boolean

                    Dim bolLeadingQuote As Boolean = (rowString(0) = Chr(34))
                    If bolLeadingQuote Then
                        rowString = DefaultSeparator & rowString
                    End If
                    intFieldCount = rowString.Length
                    strTempField = ""
                    If intFieldCount > 0 Then
                        For intIndex = 0 To intFieldCount - 1
                            ' A separator closes off the collected field, so consecutive
                            ' separators give empty fields. For a,,b the array becomes a, an empty
                            ' string, and b.
                            If rowString(intIndex) = DefaultSeparator Then
                                ' add previous temp data as new array element
                                ReDim Preserve strSplit(strSplit.GetLength(0))
                                strSplit(strSplit.GetLength(0) - 1) = strTempField
                                strTempField = ""
                                ' Quoted-field handling starts only at a quote directly after a
                                ' separator, with at least two characters left. A quote at the
                                ' very start of the line gets a separator put in front of it,
                                ' and the empty element that adds is removed afterwards.
                                If (intIndex + 2 < intFieldCount) Then
                                    If rowString(intIndex + 1) = Chr(34) Then
                                        ' The next character must be processed now even though
                                        ' it is legal to be a comma or to range off the end
                                        ' because we are going to increment the index so we must
                                        ' not process it in the next iteration
                                        intIndex += 2
                                        ' The quote count starts at 1 for the opening quote. A
                                        ' quote followed by the separator ends the field only when
                                        ' the count is even. For x,"a,b",y the inner scan stops at
                                        ' the closing quote with a count of 2. The separator after
                                        ' it then adds a,b, and the fields are x, a,b and y.
                                        Dim bolTempQuotesEncountered As Integer = 1
                                        bolQuotesEncountered = False
                                        Dim intTempIndex As Integer
                                        For intTempIndex = intIndex To intFieldCount - 1
                                            If rowString(intTempIndex) = Chr(34) Then
                                                bolTempQuotesEncountered += 1
                                                If intTempIndex = intFieldCount - 1 Then
                                                    ReDim Preserve strSplit(strSplit.GetLength(0))
                                                    strSplit(strSplit.GetLength(0) - 1) = strTempField
                                                    strTempField = ""
                                                    intIndex = intTempIndex
                                                    Exit For
                                                Else
                                                    ' A doubled quote inside a quoted field adds one
                                                    ' quote and skips the other. For x,"a""b",y the
                                                    ' middle field becomes a"b. The quote count reaches
                                                    ' 4 at the closing quote, so it still ends on an
                                                    ' even count.
                                                    If (rowString(intTempIndex + 1) = DefaultSeparator) And (bolTempQuotesEncountered Mod 2 = 0) Then
                                                        ' The separator after the closing quote adds the field on the next pass.
                                                        intIndex = intTempIndex
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                            If bolQuotesEncountered Then
                                                bolQuotesEncountered = False
                                            Else
                                                strTempField &= rowString(intTempIndex)
                                                Try
                                                    If (rowString(intTempIndex) = Chr(34)) And (rowString(intTempIndex + 1) = Chr(34)) Then
                                                        bolQuotesEncountered = True
                                                    End If
                                                Catch ex As Exception
                                                    bolQuotesEncountered = True
                                                End Try
                                            End If
                                        Next intTempIndex
                                        If intTempIndex >= intFieldCount - 1 Then
                                            intIndex = intTempIndex
                                        End If
                                    End If
                                End If
                            Else
                                ' Do not add quotes if they are part of a comma containing string
                                ' or part of a quote container string
                                If (intIndex > 0) And (intIndex < intFieldCount - 1) Then
                                    ' Outside a quoted field, a quote next to a separator is
                                    ' dropped and other characters are kept. At the first and last
                                    ' positions only quotes are dropped. In a,b"c the inner quote
                                    ' is kept because neither neighbour is a separator.
                                    If Not ((rowString(intIndex - 1) = DefaultSeparator Or rowString(intIndex + 1) = DefaultSeparator) And rowString(intIndex) = Chr(34)) Then
                                        strTempField &= rowString(intIndex)
                                    End If
                                ElseIf rowString(intIndex) <> Chr(34) Then
                                    strTempField &= rowString(intIndex)
                                End If
                            End If
                        Next intIndex
                        ' The last field has no separator after it and is added here, but only
                        ' when it is non-empty. So a,b, gives two fields, not three.
                        If strTempField.Length > 0 Then
                            ReDim Preserve strSplit(strSplit.GetLength(0))
                            strSplit(strSplit.GetLength(0) - 1) = strTempField
                            strTempField = ""
                        End If
                        ' Drops the empty element produced by the separator put in front of a line
                        ' that starts with a quote.
                        If bolLeadingQuote Then
                            strSplit = strSplit.Skip(1).ToArray()
                        End If
                    End If

                    ' A row with fewer fields than TagColumn throws here. The outer Catch ends
                    ' reading and shows the error. The rows already collected are still added
                    ' below.
                    Tags = strSplit(TagColumn)
                    ' An empty value in the column stops the whole import. The file is closed and
                    ' the method returns before AddSecTags, so none of the rows read so far are
                    ' added.
                    If Tags = "" Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("Must Enter Valid " & TagColumnName & " Name", TagColumnName & " Name Invalid", MessageBoxButton.OK, MessageBoxImage.Error)
                        Try
                            rowReader.Close()
                        Catch ex As Exception

                        End Try
                        Exit Sub
                    End If
                    ' Contains is checked first because Hashtable.Add throws on a duplicate key.
                    ' String keys compare case-sensitively, so Tag1 and TAG1 are both kept.
                    If Not Dest.Contains(Tags) Then
                        Dest.Add(Tags, Tags) 'add to hashtable to control duplicates
                    End If
                End If
                FileReadMyName = rowReader.ReadLine
            End While
            rowReader.Close()
        Catch ex As Exception
            Try
                rowReader.Close()
            Catch ex2 As Exception

            End Try
            Xceed.Wpf.Toolkit.MessageBox.Show("Error with CSV Import" & vbNewLine & ex.Message, "Error with CSV Import", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        ' Keys are copied into a string array sized to the count. ControlName must be a key of
        ' m_controls.
        If Dest.Count > 0 Then
            Dim keys(Dest.Count - 1) As String
            Dest.Keys.CopyTo(keys, 0)
            m_controls(ControlName).AddSecTags(keys)
        End If
    End Sub
    ''' <summary>
    ''' Returns the literal string Success when the password passes, otherwise the message for the
    ''' first failing check. The checks run in this order: blank, longer than 60, contains a space,
    ''' contains a listed character. Callers compare the result with Success. A 61-character
    ''' password is rejected before the character checks run. The flag is set on the first forbidden
    ''' character found, and the loop stops there.
    ''' </summary>
    Private Function ValidatePassword(ByVal passwd As String) As String
        If passwd.Length < 1 Then
            Return "Password cannot be blank"
        End If
        If passwd.Length > 60 Then
            Return "Password length must be less than or equal to 60 characters"
        End If
        If passwd.Contains(" ") Then
            Return "Password cannot contain spaces"
        End If
        Dim ValidPass As Boolean = False
        Dim InvalidCharArray() As Char = "/\[]:;|=,+*?<>""".ToCharArray
        For Each character In InvalidCharArray
            If passwd.Contains(character) Then
                ValidPass = True
                Exit For
            End If
        Next
        If ValidPass Then
            Return "Password cannot contain any of the following characters / \ [ ] : ; | = , + * ? < > """
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' Same return contract as ValidatePassword, with only two checks: non-empty, and free of the
    ''' listed characters. Spaces and length are not limited, so a name with spaces returns Success.
    ''' </summary>
    Private Function ValidateUser(ByVal user As String) As String
        If user.Length < 1 Then
            Return "User name cannot be blank"
        End If
        Dim ValidUser As Boolean = False
        Dim InvalidCharArray() As Char = "/\[]:;|=,+*?<>""".ToCharArray
        For Each character In InvalidCharArray
            If user.Contains(character) Then
                ValidUser = True
                Exit For
            End If
        Next
        If ValidUser Then
            Return "User cannot contain any of the following characters / \ [ ] : ; | = , + * ? < > """
        End If
        Return "Success"
    End Function

    ''' <summary>
    ''' Reads the Name and Password controls, validates both, and asks the server to add the user.
    ''' Returns True only when the reply's first string is Success. Validation failures, an empty
    ''' reply and a refusal all return False directly. Only an exception outside the inner send
    ''' block reaches the reset at the end.
    ''' </summary>
    Private Function AddUsersGroup() As Boolean
        Dim UserName As String
        UserName = CStr(m_controls("Name").Prop.PropValue)
        ' Len returns 0 for Nothing as well as for an empty string, so a missing name is caught
        ' here.
        If Len(UserName) = 0 Then

            Xceed.Wpf.Toolkit.MessageBox.Show("Please Enter a User Name", "Add User", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If
        Dim ErrorMessage As String = ValidateUser(UserName)
        If ErrorMessage <> "Success" Then
            Xceed.Wpf.Toolkit.MessageBox.Show(ErrorMessage, "Add User", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Dim strPasswd As String = CStr(m_controls("Password").Prop.PropValue)
        ErrorMessage = ValidatePassword(strPasswd)
        If ErrorMessage <> "Success" Then
            Xceed.Wpf.Toolkit.MessageBox.Show(ErrorMessage, "Add User", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        End If

        Try
            Dim strResult() As String
            Dim IsAddingSUser As Boolean = False
            ' x is looked up from the node alone and goes to the transport call. y is looked up
            ' with the node and the remote host name and travels inside the request payload.
            Dim x As ClassUserAndPassword = GetNetworkUserAndPassword(m_SelectedNetworkNode)
            ' Below version 128 nothing is sent. strResult stays Nothing and the not-added message
            ' is shown. From 128 up, the format depends on the version and on UseProtobuf.
            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                Dim y As ClassUserAndPassword = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                Try
                    Dim byteList() As Byte
                    Dim bytes2() As Byte

                    ' The protobuf path needs a value of 300 or more and m_OPCWCF.UseProtobuf.
                    ' Otherwise the object-array SecureWelreZo call is used.
                    If ((m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300)) And m_OPCWCF.UseProtobuf Then
                        ' The inner message carries Version 1, the new user name in StringValue,
                        ' and credentials. Below 311, y's user and encrypted password go in as
                        ' they are. From 311 with a remote host, the user name is empty and the
                        ' password field carries the value ComputeABAsString derives from both.
                        ' From 311 without a remote host, neither field is assigned, and that
                        ' derived value is passed to ConfigPack below instead.
                        Dim strSendMsgSecure As New Ver_User_Pass_String
                        strSendMsgSecure.Version = 1
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                            strSendMsgSecure.UserName = y.User
                            strSendMsgSecure.EncryptedPassword = y.PasswordEncrypted
                        Else
                            If m_RemoteSCADAHostNameSelected <> "" Then
                                strSendMsgSecure.UserName = ""
                                strSendMsgSecure.EncryptedPassword = ABFunctions.ComputeABAsString(y.User, y.PasswordEncrypted)
                            End If
                        End If
                        strSendMsgSecure.StringValue = UserName
                        Dim payload As New MemoryStream
                        ProtoBuf.Serializer.Serialize(Of Ver_User_Pass_String)(payload, strSendMsgSecure)
                        bytes2 = payload.ToArray

                        Dim SendMsg As New MemoryStream
                        Dim ToSendMsg As New FENREVELPacket
                        ' A selected remote host gives the V2 remote-request form carrying the
                        ' host name. Otherwise V1 is used.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            ToSendMsg.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                            ToSendMsg.LDCMode = LDC_Handling_Modes.Remote_Request
                            ToSendMsg.LDCHost = m_RemoteSCADAHostNameSelected
                        Else
                            ToSendMsg.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                        End If
                        ' A version of 311 or more with no remote host uses command 1136 and wraps
                        ' the serialized inner message with ConfigPack, keyed by the derived
                        ' credential and the base instance ID. Every other case uses 136 with the
                        ' inner bytes unchanged. For example, version 305 with a remote host gives
                        ' V2, command 136, and y's user and password in the inner message.
                        If (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311) AndAlso (m_RemoteSCADAHostNameSelected = "") Then
                            ToSendMsg.CommandNumber = 1136
                            bytes2 = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(y.User, y.PasswordEncrypted), m_OPCWCF.BaseInstanceID, bytes2)
                        Else
                            ToSendMsg.CommandNumber = 136
                        End If
                        ToSendMsg.DataAsBytes = bytes2

                        ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(SendMsg, ToSendMsg)

                        byteList = SendMsg.ToArray
                        Dim byteListReturned As Byte() = m_OPCWCF.SecureFENREVELProtobuf(byteList, x.User, x.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                        strResult = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(byteListReturned))

                    Else
                        ' Object-array path, used for versions 128 to 299 or for any version when
                        ' UseProtobuf is off. SecureAddUser and an argument array holding 1, y's
                        ' credentials and the new name are packed by ClassByteConvert. With a
                        ' remote host the array starts with 2, 1, the host name and an empty
                        ' string, while the local form starts with 1.
                        If m_RemoteSCADAHostNameSelected <> "" Then
                            strResult = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureAddUser", New Object() {1, y.User, y.PasswordEncrypted, UserName}})))
                        Else
                            strResult = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureAddUser", New Object() {1, y.User, y.PasswordEncrypted, UserName}})))
                        End If
                    End If
                Catch ex As Exception
                    ' A failure while sending marks the connection offline. strResult is assigned
                    ' last in each path, so it stays Nothing, and the check below reports the user
                    ' as not added.
                    SetAsOffline()
                End Try
            End If

            ' Element 0 of the reply is compared with Success. On any other value, element 1 is
            ' shown as the error text.
            If strResult Is Nothing Then
                Xceed.Wpf.Toolkit.MessageBox.Show("User Was Not Added to " & OEM_Engine_Service, "Error Adding User", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                If strResult(0) = "Success" Then
                    IsAddingSUser = True
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show(strResult(1), "Error Adding SUser", MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If

            ' On success the form switches to the new user. SetProperties loads it and the add
            ' button is enabled. The click handlers are attached only once, guarded by
            ' m_TagHandlersAdded, so repeated adds do not stack handlers.
            If IsAddingSUser Then
                SetProperties(UserName, True)
                btnAddTag.IsEnabled = True
                m_LoggingGroupSelected = True

                If m_TagHandlersAdded = False Then
                    AddHandler btnAddTag.Click, Sub() AddUsersGroup()
                    AddHandler btnAddGroup.Click, Sub() DeleteUser()
                    m_TagHandlersAdded = True
                End If

                ' Called before the selection step, so the search below runs over the items TV or
                ' LV hold after this call.
                SecureGetUsers()

                ' Clearing the change flags and disabling Apply leaves the form with nothing
                ' pending for the new user.
                m_NameChanged = False
                m_ApplyChanges = False
                btnApplyChanges.IsEnabled = False

                ' Groups mode runs SearchNode from each root, selects the first match, brings it
                ' into view and stops at the first root that yields one. List mode selects the
                ' item whose Tag equals the name, focuses the list and calls LVItemSelected.
                If m_IsGroupsMode Then
                    For Each item As TreeViewItem In TV.Items
                        If item IsNot Nothing Then
                            Dim lsFoundItem As New List(Of TreeViewItem)()

                            ' Get Tree View Items
                            SearchNode(item, UserName, lsFoundItem)

                            If lsFoundItem.Count > 0 Then
                                BringRootIntoView(lsFoundItem(0))
                                lsFoundItem(0).IsSelected = True
                                Exit For
                            End If

                        End If
                    Next
                Else
                    For Each lvItem As ListViewItem In LV.Items
                        If lvItem.Tag = UserName Then
                            LV.SelectedItem = lvItem
                            Exit For
                        End If
                    Next
                    LV.Focus()

                    LVItemSelected()
                End If

                btnAddGroup.IsEnabled = True
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Exceptions thrown outside the inner send block are reported here and then fall
            ' through to the reset below.
            Xceed.Wpf.Toolkit.MessageBox.Show("Cannot Access " & OEM_Engine_Service & ". Error: " & ex.Message, "User Was Not Added", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try
        ' Reached only after such an exception. The selection flag and the delete button are
        ' turned off, the change flags are cleared, and False is returned.
        m_LoggingGroupSelected = False
        btnAddGroup.IsEnabled = False
        m_NameChanged = False
        m_ApplyChanges = False
        btnApplyChanges.IsEnabled = False
        Return False
    End Function

End Class
