' Exports and imports recipe configuration as CSV files for a property form, talking to the engine
' service through m_OPCWCF. Export first asks the service for a recipe header line, then for the
' recipe group rows and each group's field lines. It uses a FENREVELPacket protobuf channel when
' the service version is 300 or above and the channel reports protobuf support, and an
' object-array call otherwise. It writes the header and group rows to the chosen file and each
' group's fields to a sibling file. Import parses a delimited field file, with quoted values, into
' TagLoggingParameter entries and hands them to the form control named by the triggering property.
' The service version in m_LastSelectedWelreZoVersionBaseOrRemoteSCADA, the selected network node
' and m_RemoteSCADAHostNameSelected decide which request shape each step uses.
Imports System.ServiceModel
Imports System.IO
Imports System.Environment
Imports FENREVEL_DriverLibrary.ClassProperty
Imports System.Net.Sockets
Imports System.Reflection
Imports System.ComponentModel
Imports Microsoft.Win32
Imports MahApps.Metro
Imports System.Windows
Imports MahApps.Metro.Controls

Imports bcParser.NET



Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports ProtoBuf

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control
#Region "Backup and Restore, Clone Logging and Value Parameter, Clone Recipes Setup"

#Region "Import"

#End Region

#Region "Export"
#End Region
#End Region
#Region "Backup and Restore, Clone Logging and Value Parameter"

#Region "Export"
#Region "Recipe"
    ''' <summary>
    ''' Exports CSV file of Recipe Configuration
    ''' The header and the Recipe Group rows are written to the selected file.
    ''' Each Recipe Group with fields is written to its own file named after its database.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ExportCSVRecipeConfiguration()
        ' Without a service proxy no request can be sent, so the export stops before any file
        ' dialog opens.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " + OEM_Engine_Service + " First", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' Services reporting a version below 247 are turned away; within the accepted range, 300
        ' enables protobuf and 311 adds packed replies and different credential handling.
        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 247 Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Update " + OEM_Engine_Service + " to support Recipe export from this application Or use the Classic Configure application.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If


        Dim ExportBox As New SaveFileDialog
        ExportBox.Filter = "Text documents (.csv)|*.csv"

        ExportBox.FileName = ""

        ' ShowDialog returns a Nullable(Of Boolean) whose Value is True only when the user
        ' confirms, so cancelling ends the method without touching any file.
        If (ExportBox.ShowDialog().Value) Then


            If ExportBox.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            ' io holds the main export file and FieldIO the current group's field file; the error
            ' exits below close io before returning, inside Try blocks because io may still be
            ' Nothing.
            Dim io As StreamWriter
            Dim FieldIO As StreamWriter
            Try
                Dim ImportedCloneString As String = ""
                Dim FileNameOfExport As String = ExportBox.FileName
                Dim CSVStringArrayFromHeader() As String 'Strings to place at end of export
                Dim LineString As String
                Dim CSVImportDBRecepe As CSV_DB_With_Fields_Export
                Dim CSVStringArray() As Object
                Dim LocalUserAndPassword As ClassUserAndPassword
                ' These node credentials sign every protobuf request sent by this method, both the
                ' header request and the group request.
                LocalUserAndPassword = ModuleNetworkConnect.GetNetworkUserAndPassword(m_SelectedNetworkNode)
                'Only need to get information once including the Recipe Header
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 Then
                    Try
                        ' With a remote host selected, the packet gets the V2 version and
                        ' Remote_Request mode plus the host name, so the service forwards command
                        ' 230 there; otherwise V1 targets the main plugin. The reply bytes
                        ' deserialize to the header line as a String.
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            Dim ms As New MemoryStream()
                            Dim Command As New FENREVELPacket
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                Command.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                Command.LDCMode = LDC_Handling_Modes.Remote_Request
                                Command.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                Command.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            Command.CommandNumber = 230
                            Serializer.Serialize(ms, Command)
                            Dim Command_ms As Byte() = ms.ToArray()
                            ' The final Boolean tells the channel whether this request is routed
                            ' to a remote host.
                            Dim CommandBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(Command_ms, LocalUserAndPassword.User, LocalUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            ImportedCloneString = Serializer.Deserialize(Of String)(New MemoryStream(CommandBytes))
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            ImportedCloneString = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "CSVRecipeHeaderString", New Object() {1}})))(0))
                        Else
                            ImportedCloneString = CStr(ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "CSVRecipeHeaderString", New Object() {1}})))(0))
                        End If
                    Catch
                        ' A failed request marks the connection offline and leaves the header
                        ' empty, so the check below reports the error.
                        SetAsOffline()
                    End Try
                End If
                ' The main file is created only after a non-empty header arrives, so a failed
                ' header request leaves no file behind.
                If ImportedCloneString <> "" Then
                    io = New StreamWriter(FileNameOfExport)
                    io.WriteLine(ImportedCloneString)
                Else
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error obtaining Recipe Header For Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If

                ' Records which reply shape was used, so the validation below checks
                ' CSVImportDBRecepe rather than CSVStringArray.
                Dim UseProtobuf As Boolean = False
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 Then
                    ' These credentials are looked up for both the node and the selected remote
                    ' host, and they go inside the request rather than signing it.
                    Dim UserAndPassword As ClassUserAndPassword = ModuleNetworkConnect.GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                    Try
                        If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300 And m_OPCWCF.UseProtobuf() Then
                            UseProtobuf = True
                            Dim ms As New MemoryStream()
                            ' The payload depends on version. Below 311 it carries the user and
                            ' the encrypted password. From 311 with a remote host, the user is
                            ' empty and the password slot holds the ComputeABAsString result. From
                            ' 311 locally, both stay unset.
                            Dim UserAndPasswordToPass As Ver_User_Pass = New Ver_User_Pass
                            UserAndPasswordToPass.Version = 1
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                'Pass username and Password to server
                                UserAndPasswordToPass.UserName = UserAndPassword.User()
                                UserAndPasswordToPass.EncryptedPassword = UserAndPassword.PasswordEncrypted
                            ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                UserAndPasswordToPass.UserName = ""
                                UserAndPasswordToPass.EncryptedPassword = ABFunctions.ComputeABAsString(UserAndPassword.User, UserAndPassword.PasswordEncrypted)
                            End If
                            Serializer.Serialize(ms, UserAndPasswordToPass)
                            Dim DataAsBytes() As Byte = ms.ToArray()
                            Dim ms_2 As New MemoryStream()
                            Dim Command As New FENREVELPacket
                            If (m_RemoteSCADAHostNameSelected <> "") Then
                                Command.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                Command.LDCMode = LDC_Handling_Modes.Remote_Request
                                Command.LDCHost = m_RemoteSCADAHostNameSelected
                            Else
                                Command.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                            End If
                            ' Command 196 carries the serialized credentials as its data and
                            ' returns a CSV_DB_With_Fields_Export holding the group rows and
                            ' per-group field lines.
                            Command.CommandNumber = 196
                            Command.DataAsBytes = DataAsBytes
                            Serializer.Serialize(ms_2, Command)
                            Dim Command_ms As Byte() = ms_2.ToArray()
                            Dim CommandBytes As Byte() = m_OPCWCF.SecureFENREVELProtobuf(Command_ms, LocalUserAndPassword.User, LocalUserAndPassword.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                            Dim UnPackFailure As Boolean = False
                            ' From 311 the reply is packed. ConfigUnPack receives the credential
                            ' ComputeABAsString result plus a second value, which is the same
                            ' result for a remote host and the service's BaseInstanceID locally.
                            If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 Then
                                Dim AB As String = ""
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    'Required for User Account protection
                                    AB = ABFunctions.ComputeABAsString(UserAndPassword.User(), UserAndPassword.PasswordEncrypted())
                                Else
                                    AB = m_OPCWCF.BaseInstanceID()
                                End If
                                Try
                                    CommandBytes = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(UserAndPassword.User(), UserAndPassword.PasswordEncrypted()), AB, CommandBytes)
                                Catch ex As Exception
                                    ' A failed unpack leaves CSVImportDBRecepe as Nothing, which
                                    ' sets Abort below.
                                    UnPackFailure = True
                                End Try
                            End If
                            If UnPackFailure = False Then
                                CSVImportDBRecepe = Serializer.Deserialize(Of CSV_DB_With_Fields_Export)(New MemoryStream(CommandBytes))
                            End If
                        ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                            ' The object-array reply has a status at element 0 and the group row
                            ' array at element 1, then one database-name and string-array pair per
                            ' group from element 2.
                            CSVStringArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureGetCSVRecipeStringsWithFields", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted}})))
                        Else
                            CSVStringArray = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureGetCSVRecipeStringsWithFields", New Object() {1, UserAndPassword.User, UserAndPassword.PasswordEncrypted}})))
                        End If


                    Catch ex As Exception
                        ' A connection failure leaves the reply unset, so the Abort check below
                        ' catches it.
                        SetAsOffline()
                    End Try
                End If
                ' Abort is set when the reply for the protocol actually used is missing.
                Dim Abort As Boolean = False
                If UseProtobuf Then
                    If CSVImportDBRecepe Is Nothing Then
                        Abort = True
                    End If
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 And CSVStringArray Is Nothing Then 'Used for connection version 164 And above
                    Abort = True
                ElseIf m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 164 And CSVStringArray Is Nothing Then 'User older Connection before UseProtobuf introduced
                    Abort = True
                End If

                ' The main file is closed but not deleted, so after an abort it holds only the
                ' header line.
                If Abort Then
                    Try
                        io.Close()
                    Catch
                    End Try
                    Xceed.Wpf.Toolkit.MessageBox.Show("Error obtaining Recipe Groups For Export", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If


                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 Then
                    If UseProtobuf Then
                        ' Success covers the request itself. The first entry of CSVDBStrings is a
                        ' second status, and when it is not "Success", entry 1 holds the message.
                        If CSVImportDBRecepe.Success Then
                            Dim CSVStringArray_0() As String = CSVImportDBRecepe.CSVDBStrings()
                            If CSVStringArray_0(0) = "Success" Then
                                'Add strings at end of export
                                ReDim CSVStringArrayFromHeader(CSVStringArray_0.GetLength(0) - 2)
                                For i As Integer = 1 To CSVStringArray_0.GetLength(0) - 1
                                    CSVStringArrayFromHeader(i - 1) = CSVStringArray_0(i)
                                Next
                            Else
                                Try
                                    io.Close()
                                Catch
                                End Try
                                Xceed.Wpf.Toolkit.MessageBox.Show(CSVStringArray_0(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                                Exit Sub
                            End If
                        Else
                            Try
                                io.Close()
                            Catch
                            End Try
                            Xceed.Wpf.Toolkit.MessageBox.Show(CSVImportDBRecepe.ErrorString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If
                    ElseIf CSVStringArray(0).ToString = "Success" Then
                        Dim CSVStringArray_0() As String = CType(CSVStringArray(1), String())
                        If CSVStringArray_0(0) = "Success" Then
                            'Add strings at end of export
                            ReDim CSVStringArrayFromHeader(CSVStringArray_0.GetLength(0) - 2)
                            For i As Integer = 1 To CSVStringArray_0.GetLength(0) - 1
                                CSVStringArrayFromHeader(i - 1) = CSVStringArray_0(i)
                            Next
                        Else
                            Try
                                io.Close()
                            Catch
                            End Try
                            Xceed.Wpf.Toolkit.MessageBox.Show(CSVStringArray_0(1), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If
                    Else
                        Try
                            io.Close()
                        Catch
                        End Try
                        ' On an outer failure, element 1 carries the error text instead of the
                        ' group rows.
                        Xceed.Wpf.Toolkit.MessageBox.Show(CSVStringArray(1).ToString, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If
                End If

                ' Field files are written before the group rows reach the main file, so the rows
                ' are appended only after every group's field file has been attempted.
                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 Then
                    Dim FieldErrorString As Boolean = False
                    Dim NumberOfFields As Integer
                    If UseProtobuf Then
                        If CSVImportDBRecepe.Success Then
                            If CSVImportDBRecepe.CSVDBFields IsNot Nothing Then
                                'Dealing with Fields
                                NumberOfFields = CSVImportDBRecepe.CSVDBFields.Length
                            End If
                        End If
                    Else
                        ' After the two leading elements, each group takes two slots. For example,
                        ' a reply of length 6 gives (6-2)/2 = 2 groups, with names at 2 and 4 and
                        ' line arrays at 3 and 5.
                        NumberOfFields = CInt((CSVStringArray.GetLength(0) - 2) / 2)
                    End If

                    For NextField As Integer = 0 To NumberOfFields - 1
                        ' Every ".csv" or ".CSV" is removed from the export name, and then "_",
                        ' the group's database name and ".csv" are appended. For example,
                        ' "Recipes.csv" with database "Batch" gives "Recipes_Batch.csv".
                        Dim DBNameFromFilename As String = FileNameOfExport
                        DBNameFromFilename = DBNameFromFilename.Replace(".csv", "")
                        DBNameFromFilename = DBNameFromFilename.Replace(".CSV", "")
                        If UseProtobuf Then
                            DBNameFromFilename += "_" + CSVImportDBRecepe.CSVDBFields(NextField).DBName & ".csv"
                        Else
                            DBNameFromFilename = DBNameFromFilename + "_" + CSVStringArray(NextField * 2 + 2) + ".csv"
                        End If

                        Try
                            Dim LineStr As String
                            Dim CSVDBFieldStringArray() As String

                            If UseProtobuf Then
                                CSVDBFieldStringArray = CSVImportDBRecepe.CSVDBFields(NextField).CSVStrings
                            Else
                                CSVDBFieldStringArray = CType(CSVStringArray(NextField * 2 + 3), String())
                            End If
                            ' A group with no field lines produces no file.
                            If CSVDBFieldStringArray.GetLength(0) > 0 Then
                                FieldIO = New StreamWriter(DBNameFromFilename)


                                For Each LineStr In CSVDBFieldStringArray
                                    FieldIO.WriteLine(LineStr)
                                Next

                                FieldIO.Close()
                            End If
                        Catch ex As Exception
                            ' A failing group is reported and skipped while the loop continues
                            ' with the rest; the flag triggers one summary message after the loop.
                            Try
                                FieldIO.Close()
                            Catch
                            End Try
                            FieldErrorString = True
                            Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the Fields did Not export properly", "CSV Export Aborted", MessageBoxButton.OK, MessageBoxImage.Error)
                        End Try
                    Next
                    If FieldErrorString Then
                        Xceed.Wpf.Toolkit.MessageBox.Show("One or more of the Recipe Groups Fields did Not export properly", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If

                ' The group rows follow the header line, which was written when the file was
                ' opened.
                If CSVStringArrayFromHeader IsNot Nothing Then
                    For Each LineString In CSVStringArrayFromHeader
                        io.WriteLine(LineString)
                    Next
                End If
                io.Close()
            Catch ex As Exception
                ' Reached for failures such as a file that cannot be created; the empty inner
                ' Catch absorbs closing a writer that was never created.
                Try
                    io.Close()
                Catch
                End Try
                Xceed.Wpf.Toolkit.MessageBox.Show("Error obtaining Recipe Groups For Export" + vbCrLf + "Exception: " + ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub
#End Region
#End Region
#Region "Import"
#Region "Recipe"
    ''' <summary>
    ''' Acts only for the GridStringCSVExportRecipeCommandHistoryTags input type. The sender must be
    ''' a FENREVELProp, and its PropName selects the control that receives the tags.
    ''' </summary>
    Private Sub CSVImportRecipeTags(ByVal Sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' The service must be selected even though the parsing below reads only the local file.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " + OEM_Engine_Service + " First", OEM_Engine_Service + " Not Selected", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        ' A sender that is not a FENREVELProp throws InvalidCastException here, and this handler
        ' does not catch it.
        Dim propform As New FENREVELProp
        propform = CType(Sender, FENREVELProp)
        Dim Import As New OpenFileDialog
        Import.Filter = "Text documents (.csv)|*.csv"
        If propform.Prop.PropInputType = ePropInputType.GridStringCSVExportRecipeCommandHistoryTags Then
            Dim FileNameToImport As String
            ' Cancelling the dialog leaves everything unchanged.
            If (Import.ShowDialog().Value) Then
                If Import.FileName = "" Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End If
                FileNameToImport = Import.FileName
                ' The property's PropName becomes the key into m_controls for the control that
                ' receives the parsed tags.
                CSVImportRecipeFields(FileNameToImport, propform.Prop.PropName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The first line is a header naming the columns, and each later non-empty line becomes one
    ''' TagLoggingParameter. The list reaches the control only after the whole file has parsed, so
    ''' any stop along the way adds nothing.
    ''' </summary>
    Private Sub CSVImportRecipeFields(ByVal FileNameToRead As String, ByVal ControlName As String)
        'Use Filename to read CSV File containing fields and places contents into selected group
        'CSV File Strings at Carraige and fields wrapped in quotes with quotes being doubles
        If FileNameToRead = "" Then
            ' An empty file name returns without a message.
            Exit Sub
        End If
        Dim Imp As StreamReader
        Dim TagParmList As New ArrayList
        Try
            Dim LineString As String
            Dim HeaderString As String
            Dim TagIndex As Integer = -1
            Dim FieldNameIndex As Integer = -1
            Dim DataTypeIndex As Integer = -1
            Dim TextLengthIndex As Integer = -1
            ' IndexHeader counts every header column, recognised or not, so the stored indexes
            ' match positions in the parsed rows; NumberTotalColumns counts only the four
            ' recognised names.
            Dim IndexHeader As Integer = 0
            Dim NumberTotalColumns As Integer = 0
            Imp = New StreamReader(FileNameToRead)
            ' An empty file returns Nothing here, and the IndexOf call below then throws into the
            ' outer Catch.
            LineString = Imp.ReadLine
            HeaderString = LineString
            Dim Delimiter As String = ","

            'decipher what delimeter used for file comma or tab
            Dim TagInHeaderString As Integer = HeaderString.IndexOf("Tag")
            ' The delimiter is the character right after the first "Tag" in the header. For
            ' example, "Tag<tab>Data Type" picks a tab and "Tag,Field Name" a comma, while a
            ' header ending in "Tag" keeps the default comma.
            If TagInHeaderString >= 0 Then
                If HeaderString.Length > TagInHeaderString + 3 Then
                    Delimiter = HeaderString.Substring(TagInHeaderString + 3, 1)
                End If
            End If
            'Will need to know field name index
            For Each HeaderString In HeaderString.Split(CChar(Delimiter))
                ' Names match after trimming, exactly and case-sensitively; unknown columns only
                ' advance the index, and a repeated name keeps its last position.
                Select Case HeaderString.Trim
                    Case "Tag"
                        TagIndex = IndexHeader
                        NumberTotalColumns += 1
                    Case "Field Name"
                        FieldNameIndex = IndexHeader
                        NumberTotalColumns += 1
                    Case "Data Type"
                        DataTypeIndex = IndexHeader
                        NumberTotalColumns += 1
                    Case "Text Length"
                        TextLengthIndex = IndexHeader
                        NumberTotalColumns += 1
                End Select
                IndexHeader += 1
            Next
            ' Tag and Data Type are the columns whose absence stops the import before any row is read.
            If TagIndex < 0 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("CSV Import missing Tag Column", "No Tag Column Found", MessageBoxButton.OK, MessageBoxImage.Error)
                Try
                    Imp.Close()
                Catch
                End Try
                Exit Sub
            End If
            If DataTypeIndex < 0 Then
                Xceed.Wpf.Toolkit.MessageBox.Show("CSV Import missing Data Type Column", "No Data Type Column Found", MessageBoxButton.OK, MessageBoxImage.Error)
                Try
                    Imp.Close()
                Catch
                End Try
                Exit Sub
            End If
            Dim FieldsToBeClonedAsStringList As New ArrayList
            Dim StringToParseToString As String
            Dim Splits As Integer
            Dim LenSplit As Integer
            Dim TempString As String
            Dim InQuota As Boolean
            Dim Find As Integer

            ' The header has already been consumed; reading continues until ReadLine returns
            ' Nothing, and zero-length lines are skipped.
            While Not LineString Is Nothing
                LineString = Imp.ReadLine
                If Not LineString Is Nothing Then
                    If LineString.Length > 0 Then

                        'Begin building the items to go into the Recipe Database
                        StringToParseToString = LineString

                        ' The list is reused for each row, so it must be cleared before that row's
                        ' fields are collected.
                        FieldsToBeClonedAsStringList.Clear()
                        LenSplit = StringToParseToString.Length
                        TempString = ""
                        If LenSplit > 0 Then
                            InQuota = False
                            Try
                                ' A delimiter outside quotes ends a field. A quote at the start of
                                ' the line, or right after a delimiter, starts a quoted field that
                                ' the inner Find loop reads until a balanced closing quote. For
                                ' example, "x,y",b is scanned to the quote at index 4, the comma
                                ' at 5 stores x,y, and b is stored after the loop.
                                For Splits = 0 To LenSplit - 1
                                    'Pick up commas as singular seperator
                                    'Pick up  double quotes as singular information
                                    'Double Quotes needed so only Occurance of Quote Mark two marks in a row can be used
                                    'Need to keep in field what comma within quotation markets what two quotes in marks
                                    If CStr(StringToParseToString(Splits)) = Delimiter Or (Splits = 0 And StringToParseToString(Splits) = """") Then
                                        ' A quote at index 0 opens a field without first storing
                                        ' an empty one.
                                        If (Splits > 0 And (Not InQuota)) Then
                                            FieldsToBeClonedAsStringList.Add(TempString.Trim)
                                        End If
                                        InQuota = False
                                        TempString = ""
                                        ' The look-ahead needs two more characters, so a delimiter
                                        ' in the last two positions never opens a quoted field.
                                        If (Splits + 2) < LenSplit Then
                                            'Check for (" Where " only at beginning of field then by skipping characters starting with text it only pick up the comma then
                                            'quotes remain balanced for rest of scan.
                                            If (Splits > 0 And StringToParseToString(Splits + 1) = """") Or (Splits = 0) Then
                                                'find next quote or end of line.  If at end of Field then no double quotes following Single ones end of scan.
                                                If Splits = 0 Then
                                                    'doublequote first character
                                                    Splits += 1
                                                Else
                                                    Splits += 2
                                                End If
                                                ' The count starts at 1 for the opening quote; an
                                                ' even count means the quotes are balanced, so a
                                                ' following delimiter closes the field.
                                                Dim QuotesCount As Integer = 1
                                                Dim ContainsString As Boolean = False
                                                For Find = Splits To LenSplit - 1
                                                    If StringToParseToString(Find) = """" Then
                                                        QuotesCount = QuotesCount + 1
                                                        If Find = LenSplit - 1 Then
                                                            'ends string
                                                            FieldsToBeClonedAsStringList.Add(TempString.Trim)
                                                            TempString = ""
                                                            Splits = Find
                                                            Exit For
                                                        End If
                                                        If CStr(StringToParseToString(Find + 1)) = Delimiter And QuotesCount Mod 2 = 0 Then
                                                            'Delimiter means field quotes balanced beginning and end of field give string
                                                            Splits = Find
                                                            Exit For
                                                        End If
                                                    End If
                                                    ' A doubled quote keeps the first quote, and
                                                    ' ContainsString skips the second, so a""b inside a
                                                    ' quoted field yields a"b.
                                                    If ContainsString Then
                                                        ContainsString = False
                                                    Else
                                                        'add data until endline or " followed immediately by "
                                                        'But never add the doublequotes when they are in the middle of the string
                                                        TempString = TempString + StringToParseToString(Find)
                                                        Try
                                                            If StringToParseToString(Find) = """" And StringToParseToString(Find + 1) = """" Then
                                                                ContainsString = True
                                                            End If
                                                        Catch ex As Exception
                                                            ' Reading past the end of the line throws here;
                                                            ' setting the flag just skips the next character.
                                                            ContainsString = True 'At end of string
                                                        End Try
                                                    End If
                                                Next
                                                ' When the inner scan reached the end of the line,
                                                ' Splits moves there so the outer loop finishes.
                                                If Find >= LenSplit - 1 Then
                                                    Splits = Find 'Find would point to the last character in the line add this
                                                End If
                                            End If
                                        ElseIf Splits = LenSplit - 1 And TempString.Length = 0 And FieldsToBeClonedAsStringList.Count = (NumberTotalColumns - 1) Then 'finished loop
                                            'Field ended with a comma at the end of the line.  Set To Blank
                                            If CStr(StringToParseToString(Splits)) = Delimiter Then
                                                FieldsToBeClonedAsStringList.Add(TempString.Trim)
                                                TempString = ""
                                            End If
                                        End If
                                    Else
                                        'Handle " not representing container of Field as character
                                        If Splits > 0 And Splits < (LenSplit - 1) Then
                                            ' A quote next to a delimiter is treated as a field
                                            ' boundary and dropped; any other character is kept.
                                            If Not ((CStr(StringToParseToString(Splits - 1)) = Delimiter Or CStr(StringToParseToString(Splits + 1)) = Delimiter) And StringToParseToString(Splits) = """") Then
                                                TempString = TempString + StringToParseToString(Splits)
                                            End If
                                        Else
                                            'If first or last character only add if quote is missing
                                            If StringToParseToString(Splits) <> """" Then
                                                ' At the first or last position a quote is dropped
                                                ' as a boundary and any other character is kept.
                                                TempString = TempString + StringToParseToString(Splits)
                                            End If
                                        End If
                                    End If
                                Next
                                ' The last field has no trailing delimiter, so it is stored here.
                                ' Parse errors in this Try are swallowed, which keeps the fields
                                ' collected so far.
                                If TempString.Length > 0 Then
                                    FieldsToBeClonedAsStringList.Add(TempString.Trim)
                                    TempString = ""
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        'FieldsToBeCloned() can now be used
                        Dim AsTagValueScale As String = CStr(FieldsToBeClonedAsStringList(TagIndex))
                        ' A row with fewer fields than TagIndex makes the lookup above throw into
                        ' the outer Catch, which ends the import.
                        Dim DBTagString As String
                        ' An empty tag ends the whole import, and tags from earlier rows are
                        ' discarded because AddRecipeTags runs only after the loop.
                        If AsTagValueScale = "" Then
                            Xceed.Wpf.Toolkit.MessageBox.Show("Must Enter Valid Tag Name", "Tag Name and Parmeter Invalid", MessageBoxButton.OK, MessageBoxImage.Error)
                            Try
                                Imp.Close()
                            Catch
                            End Try
                            Exit Sub 'Invalid Entry
                        End If
                        ' A tag cell may hold several parts separated by ";x;". For example,
                        ' "T1;x;2;x;3" gives {"T1","2","3"}; the whole array goes into TagInfo,
                        ' and T1 names the field when no Field Name is given.
                        Dim CSVTagArray() As Object = AsTagValueScale.Split(New String() {";x;"}, StringSplitOptions.None)
                        DBTagString = ""
                        If FieldNameIndex > -1 Then
                            DBTagString = CStr(FieldsToBeClonedAsStringList(FieldNameIndex))
                        End If
                        ' Without a Field Name value, the first tag part is passed through
                        ' CleanDBFieldName to form the database field name.
                        If DBTagString = "" Then
                            DBTagString = ModuleNetworkConnect.CleanDBFieldName(CStr(CSVTagArray(0)), False)
                        Else
                            DBTagString = DBTagString
                        End If
                        ' DefaultLength stays 0 when there is no Text Length column. With the
                        ' column, an empty, non-numeric or missing cell throws, and the length
                        ' becomes 100.
                        Dim DefaultLength As Integer
                        If TextLengthIndex > -1 Then
                            Try
                                DefaultLength = Convert.ToInt32(FieldsToBeClonedAsStringList(TextLengthIndex))
                            Catch ex As Exception
                                DefaultLength = 100
                            End Try
                        End If

                        ' The Data Type cell is passed through as text; a row too short to reach
                        ' it throws into the outer Catch.
                        Dim TagInfo As New TagLoggingParameter(DBTagString, CStr(FieldsToBeClonedAsStringList(DataTypeIndex)), DefaultLength, CSVTagArray)

                        TagParmList.Add(TagInfo)
                    End If
                End If
            End While
            ' The reader is closed before the control is updated, so the error path below closes
            ' it only for failures that happen earlier.
            Imp.Close()
            If TagParmList.Count > 0 Then
                ' A ControlName missing from m_controls throws into the outer Catch, which
                ' closes the reader and shows the error.
                m_controls(ControlName).AddRecipeTags(CType(TagParmList.ToArray(GetType(TagLoggingParameter)), TagLoggingParameter()))
            End If

        Catch ex As Exception
            Try
                Imp.Close()
            Catch
            End Try
            Xceed.Wpf.Toolkit.MessageBox.Show("Error importing CSV file" + vbCrLf + "Exception: " + ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region
#End Region
#End Region
#Region "Export"
    ''' <summary>
    ''' Sender is typed Object, so GetProp and Prop are late-bound calls resolved at run time; a
    ''' sender lacking them throws MissingMemberException.
    ''' </summary>
    Private Sub CSVExportRecipeTags(ByVal Sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim propform As New FENREVEL_DriverLibrary.ClassProperty
        propform = CType(Sender.GetProp, FENREVEL_DriverLibrary.ClassProperty)
        Dim ExportBox As New SaveFileDialog
        ExportBox.FileName = ""
        ExportBox.Filter = "CSV Files | *.csv"
        ExportBox.FileName = ""

        ' Cancelling the dialog writes nothing.
        If ExportBox.ShowDialog().Value Then
            If ExportBox.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified To Export Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            Dim FileNameOfExport As String
            FileNameOfExport = ExportBox.FileName
            ' The input type is checked after the dialog, so for other input types the chosen name
            ' goes unused. For this type, the file name and the property's PropValue are passed on
            ' for writing.
            If Sender.Prop.PropInputType = ePropInputType.GridStringCSVExportRecipeCommandHistoryTags Then
                CSVExportRecipeFields(FileNameOfExport, propform.PropValue)
            End If
        End If
    End Sub


#End Region

End Class
