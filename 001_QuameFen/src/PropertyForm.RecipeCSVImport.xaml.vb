' Imports recipe groups from a master CSV and a companion CSV for each recipe, then sends them to
' the selected engine service through m_OPCWCF. The master file's header row sets the separator
' and the "Recipe Name" column. Each data row is split by a quote-aware scanner, and the recipe
' names found are used to read "<master>_<name>.csv" files. Everything is packed either as a
' protobuf packet (version value 300 or more with protobuf enabled) or as a nested object array.
' The reply's status string is shown and the node is reselected. The method reads the selected
' node, the remote host, the version value and the credential lookups, and sets
' PromptForSaveChanges.
Imports System.Windows
Imports System.Windows.Forms.VisualStyles
Imports MahApps.Metro
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports Microsoft.Win32
Imports Xceed.Wpf.Toolkit
Imports System.IO

Partial Public Class PropertyForm
    Inherits System.Windows.Controls.Control

#Region "Tag Data Collection"
#End Region

#Region "Recipe Parameters Collection"
#End Region

#Region "Node Selected, User, and SCADA Variables"
#End Region

#Region "Irrelevant Collection Data"
#End Region

    ''' <summary>
    ''' Runs the whole import in one pass: pick a file, read the lines, parse the header and rows,
    ''' read the companion files, send, then show the status and refresh.
    ''' </summary>
    Private Sub ImportCSVRecipeConfiguration()
        ' Every later step talks to m_OPCWCF, so the method stops here before any dialog opens.
        If m_OPCWCF Is Nothing Then
            Xceed.Wpf.Toolkit.MessageBox.Show("Must Select " & OEM_Engine_Service & " First", "Error", MessageBoxButton.OK, MessageBoxImage.Hand)
            Exit Sub
        End If
        Dim objReader As StreamReader
        Dim Dialog As New OpenFileDialog
        Dialog.Filter = "Text documents (.csv)|*.csv"
        ' ShowDialog returns a nullable Boolean, and closing or cancelling the dialog ends the
        ' method with nothing changed.
        If Dialog.ShowDialog() Then
            If Dialog.FileName = "" Then
                Xceed.Wpf.Toolkit.MessageBox.Show("File Name must be specified to Import Configuration", "No File Selected", MessageBoxButton.OK, MessageBoxImage.Hand)
                Exit Sub
            End If
            PromptForSaveChanges = True
            Dim sFilename As String
            sFilename = Dialog.FileName
            Dim sLine As String
            Dim StringList() As String
            ' StringNumber holds the index of the last stored line, not a count: 1 means a header
            ' plus one data line.
            Dim StringNumber As Integer = 0
            Dim FoundFile As Boolean = False
            Try
                objReader = New StreamReader(sFilename)
                sLine = objReader.ReadLine()
                ' The first line is stored even if it is Nothing (empty file) or blank. The loop
                ' then ends at once for an empty file, leaving StringNumber at 0.
                ReDim Preserve StringList(StringNumber)
                StringList(StringNumber) = sLine
                FoundFile = True
                Do While Not sLine Is Nothing 'check if it is null
                    sLine = objReader.ReadLine()
                    If Not sLine Is Nothing Then 'must protect again cause we have null in list
                        ' Blank lines after the first are dropped, which keeps the strRowLine(0)
                        ' check in the row parser from indexing an empty string.
                        If sLine.Length <= 0 Then 'other end issues here w windows boom
                            Continue Do
                        End If
                        StringNumber += 1
                        ReDim Preserve StringList(StringNumber)
                        StringList(StringNumber) = sLine
                    End If
                Loop
                objReader.Close()
            Catch ex As Exception
                ' FoundFile is set only after the file opens and its first line is read, so the
                ' Excel hint shows only when opening fails. A later read error keeps the lines
                ' gathered so far.
                If FoundFile = False Then
                    Xceed.Wpf.Toolkit.MessageBox.Show("When Excel has CSV file open other applications cannot open it at the same time." & Chr(13) & Chr(10) & "Exception: " & ex.Message, "Cannot open CSV file specified", MessageBoxButton.OK, MessageBoxImage.Hand)
                End If
                Try
                    ' objReader is Nothing when the constructor threw; the resulting exception is
                    ' swallowed here.
                    objReader.Close()
                Catch ex2 As Exception
                End Try
            End Try
            ' With fewer than two stored lines nothing is sent and no message is shown.
            If StringNumber >= 1 Then
                Dim StDB As ClassUserAndPassword
                Dim StNetwork As ClassUserAndPassword
                ' The DB credentials travel inside the payload, while the network credentials are
                ' used for the transport call further down.
                StDB = GetUserAndPassword(m_SelectedNetworkNode, m_RemoteSCADAHostNameSelected)
                StNetwork = GetNetworkUserAndPassword(m_SelectedNetworkNode)
                Try
                    Dim StResult As String
                    Dim StImportResultStrings() As String
                    StResult = "Failure"
                    ' Only version values of 164 or more enter this branch. Otherwise
                    ' StImportResultStrings stays Nothing and the error status is shown.
                    If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 128 AndAlso m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 164 Then
                        ' And evaluates both sides, so UseProtobuf() is called even when the
                        ' version is below 300.
                        Dim blnProtobuf As Boolean = (m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 300) And m_OPCWCF.UseProtobuf()
                        Dim varCSVDBWithFields As New CSV_DB_With_Fields
                        Dim FieldsCSVListByDB As New ArrayList
                        Dim DBCSVListByDB As New ArrayList
                        ' In protobuf mode the master lines go into CSVDBStrings. Otherwise they
                        ' become the first element of DBCSVListByDB, ahead of the name/lines pairs
                        ' added below.
                        If blnProtobuf Then
                            varCSVDBWithFields.CSVDBStrings = StringList
                        Else
                            DBCSVListByDB.Add(StringList)
                        End If
                        Dim DBToImport As New ArrayList
                        Dim DBNameIndex As Integer = -1
                        Dim RowIndex As Integer = -1
                        Dim pattern As String = ","
                        Dim strDBNameAndStampLine As String
                        Dim intNumberColumns As Integer
                        For Each strRowLine In StringList
                            ' strDBNameAndStampLine starts as Nothing, which VB treats as equal to
                            ' "". A blank first line leaves it "" again, so the first nonblank
                            ' line becomes the header.
                            If strDBNameAndStampLine = "" Then
                                strDBNameAndStampLine = strRowLine
                                Dim intRecordNameIndex As Integer = strDBNameAndStampLine.IndexOf("Recipe Name")
                                ' "Recipe Name" is 11 characters long, so the character right
                                ' after it is taken as the separator. For example, "Recipe
                                ' Name;Group" gives ";". If nothing follows it, "," is kept.
                                If intRecordNameIndex >= 0 AndAlso strDBNameAndStampLine.Length > intRecordNameIndex + 11 Then
                                    pattern = strDBNameAndStampLine.Substring(intRecordNameIndex + 11, 1)
                                End If
                                ' intNumberColumns is the field count that every data row must
                                ' match before it is used.
                                Dim EachColumn() As String = strRowLine.Split(pattern)
                                intNumberColumns = EachColumn.GetLength(0)
                                RowIndex = -1
                                ' If no header cell trims to exactly "Recipe Name", DBNameIndex
                                ' stays -1. The first row with the right field count then fails at
                                ' EachColumn(DBNameIndex) and ends in the outer Catch.
                                For Each ColumnHeader In EachColumn
                                    RowIndex += 1
                                    If ColumnHeader.Trim = "Recipe Name" Then
                                        DBNameIndex = RowIndex
                                        Exit For
                                    End If
                                Next
                            Else
                                ' RowIndex is 0 or more once a header has been split, so it works
                                ' here as a header-seen flag.
                                If RowIndex > -1 Then 'get the config for that column
                                    Dim EachColumn() As String
                                    ReDim EachColumn(-1)
                                    ' Example: "A,B",C becomes ,"A,B",C. The scan yields "", A,B
                                    ' and C, and Skip(1) below leaves A,B and C.
                                    Dim LeadingQuote As Boolean = (strRowLine(0) = Chr(&H22))
                                    If LeadingQuote Then
                                        strRowLine = pattern & strRowLine
                                    End If
                                    Dim End_Length As Integer = strRowLine.Length
                                    Dim CurrentColumnField As String = ""
                                    If End_Length > 0 Then
                                        Dim i As Integer
                                        For i = 0 To End_Length - 1
                                            If strRowLine(i) = pattern Then
                                                ' EachColumn starts empty and grows by one slot per
                                                ' field; the new last slot receives the trimmed
                                                ' field.
                                                ReDim Preserve EachColumn(EachColumn.GetLength(0))
                                                EachColumn(EachColumn.GetLength(0) - 1) = CurrentColumnField.Trim
                                                CurrentColumnField = ""

                                                ' A quoted scan starts only when at least two
                                                ' characters follow the separator, so a quote in the
                                                ' last two positions is handled by the plain branch.
                                                If i + 2 < End_Length Then
                                                    If strRowLine(i + 1) = Chr(&H22) Then 'check if first char after a ,
                                                        ' i now points at the first character inside the
                                                        ' quotes. The opening quote is already counted by
                                                        ' starting intStringQuoteNumbers at 1.
                                                        i += 2
                                                        'encapsulated and with comma at the sametime somewhere in text 
                                                        Dim intStringQuoteNumbers As Integer = 1
                                                        Dim ExitSubString As Boolean = False
                                                        Dim j As Integer
                                                        For j = i To End_Length - 1
                                                            If strRowLine(j) = Chr(&H22) Then
                                                                intStringQuoteNumbers += 1
                                                                ' A quote in the final position closes the field
                                                                ' with no separator after it. The field is stored
                                                                ' here and the quote itself is not appended.
                                                                If j = End_Length - 1 Then
                                                                    'looks like # of quotes must be in teh field or condition not found
                                                                    ReDim Preserve EachColumn(EachColumn.GetLength(0))
                                                                    EachColumn(EachColumn.GetLength(0) - 1) = CurrentColumnField.Trim
                                                                    CurrentColumnField = ""
                                                                    i = j
                                                                    Exit For
                                                                ElseIf strRowLine(j + 1) = pattern And intStringQuoteNumbers Mod 2 = 0 Then
                                                                    ' The separator after the closing quote adds the field on the next pass.
                                                                    i = j
                                                                    Exit For
                                                                End If
                                                            End If
                                                            ' For a doubled quote the first quote is appended
                                                            ' and the second skipped. Example: "a""b", yields
                                                            ' a"b, with the count reaching 4 at the closing
                                                            ' quote so it still closes.
                                                            If ExitSubString = True Then 'must be a "" inside the string
                                                                ExitSubString = False
                                                            Else
                                                                CurrentColumnField &= strRowLine(j)
                                                                If strRowLine(j) = Chr(&H22) AndAlso strRowLine(j + 1) = Chr(&H22) Then
                                                                    ExitSubString = True
                                                                End If
                                                            End If
                                                        Next
                                                        ' When no closing quote is found, the For leaves j
                                                        ' at End_Length. Setting i to it ends the outer
                                                        ' loop, and the text gathered is stored by the check
                                                        ' after it.
                                                        If j >= End_Length - 1 Then
                                                            'when last letter in string is ["] quote we get here
                                                            'in this quote  by ending we must be in "_" pattern other may exit forcefully
                                                            i = j
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                ' Outside a quoted scan, a quote next to a separator
                                                ' or at either end of the line is dropped, and any
                                                ' other quote is kept as text. A quoted first field
                                                ' gets a separator put in front of it, and the empty
                                                ' field that adds is removed afterwards.
                                                If i > 0 And i < End_Length - 1 Then 'this clean quote invalid characters from mid fields and ensure fields that are not bound are sent
                                                    ' Example: in ab"c the quote is kept, giving ab"c,
                                                    ' while in ab",c it sits beside a separator and is
                                                    ' dropped.
                                                    If (strRowLine(i - 1) = pattern Or strRowLine(i + 1) = pattern) And strRowLine(i) = Chr(&H22) Then
                                                        Continue For
                                                    End If
                                                    CurrentColumnField &= strRowLine(i)
                                                ElseIf strRowLine(i) = Chr(&H22) Then
                                                    Continue For
                                                Else
                                                    CurrentColumnField &= strRowLine(i)
                                                End If
                                            End If
                                        Next
                                        ' A trailing empty field is never stored. A,B, gives two
                                        ' fields, so against a three-column header that row is
                                        ' skipped below.
                                        If CurrentColumnField.Length > 0 Then
                                            ReDim Preserve EachColumn(EachColumn.GetLength(0))
                                            EachColumn(EachColumn.GetLength(0) - 1) = CurrentColumnField.Trim
                                            CurrentColumnField = ""
                                        End If
                                        If LeadingQuote Then
                                            EachColumn = EachColumn.Skip(1).ToArray()
                                        End If
                                    End If
                                    ' Rows with any other field count, such as unquoted separators
                                    ' inside text or missing fields, are skipped without notice.
                                    If EachColumn.GetLength(0) = intNumberColumns Then
                                        Dim DBToAdd As String = EachColumn(DBNameIndex)
                                        DBToImport.Add(DBToAdd)
                                    End If
                                End If
                            End If
                        Next
                        If DBToImport.Count > 0 Then
                            For Each DBToAdd As String In DBToImport
                                ' Empty names are skipped, but duplicates are not removed, so a
                                ' repeated name reads and sends its file twice.
                                If DBToAdd <> "" Then
                                    Dim strOPCVariableFilePath As String
                                    strOPCVariableFilePath = sFilename
                                    ' Replace removes every ".csv" or ".CSV" in the path, not only
                                    ' the extension. For example, C:\Data\Recipes.csv with Mix1
                                    ' gives C:\Data\Recipes_Mix1.csv, while a ".Csv" extension
                                    ' stays in place.
                                    strOPCVariableFilePath = strOPCVariableFilePath.Replace(".csv", "")
                                    strOPCVariableFilePath = strOPCVariableFilePath.Replace(".CSV", "")
                                    strOPCVariableFilePath = strOPCVariableFilePath & "_" & DBToAdd & ".csv"
                                    Dim objReaderDB As StreamReader
                                    Try
                                        objReaderDB = New StreamReader(strOPCVariableFilePath)
                                        Dim strDBLinesList As New ArrayList
                                        sLine = objReaderDB.ReadLine()
                                        ' Unlike the master file, blank lines are kept here.
                                        Do While Not sLine Is Nothing 'check if it is null
                                            strDBLinesList.Add(sLine)
                                            sLine = objReaderDB.ReadLine()
                                        Loop
                                        ' A companion file with no lines adds nothing, so that
                                        ' recipe is left out of the payload.
                                        If strDBLinesList.Count > 0 Then
                                            If blnProtobuf Then
                                                Dim varCSVDBFields As New CSV_DB_Fields
                                                varCSVDBFields.DBName = DBToAdd
                                                varCSVDBFields.CSVStrings = strDBLinesList.ToArray(GetType(String))
                                                FieldsCSVListByDB.Add(varCSVDBFields)
                                            Else
                                                ' The non-protobuf list ends up as master lines,
                                                ' name1, lines1, name2, lines2 and so on.
                                                DBCSVListByDB.Add(DBToAdd)
                                                DBCSVListByDB.Add(strDBLinesList.ToArray(GetType(String)))
                                            End If
                                        End If
                                        objReaderDB.Close()

                                    Catch exDBReadError As Exception
                                        Try
                                            objReaderDB.Close()
                                        Catch ex2 As Exception
                                        End Try
                                    End Try
                                End If
                            Next
                        End If
                        Try
                            If blnProtobuf Then
                                Dim ms As New System.IO.MemoryStream()
                                varCSVDBWithFields.Version = 1
                                ' Below 311 the raw user and encrypted password are sent. From 311
                                ' on, a remote host gets a blank user and the computed string as
                                ' the password. A local node at 311 or above sets neither field,
                                ' since the whole payload is packed below instead.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA < 311 Then
                                    varCSVDBWithFields.UserName = StDB.User
                                    varCSVDBWithFields.EncryptedPassword = StDB.PasswordEncrypted
                                ElseIf m_RemoteSCADAHostNameSelected <> "" Then
                                    varCSVDBWithFields.UserName = ""
                                    varCSVDBWithFields.EncryptedPassword = ABFunctions.ComputeABAsString(StDB.User, StDB.PasswordEncrypted)
                                End If
                                varCSVDBWithFields.CSVDBFields = FieldsCSVListByDB.ToArray(GetType(CSV_DB_Fields))
                                ProtoBuf.Serializer.Serialize(Of CSV_DB_With_Fields)(ms, varCSVDBWithFields)
                                Dim objData() As Byte = ms.ToArray()
                                'since write uses list of strings convert to this for small package
                                Dim ms2 As New System.IO.MemoryStream()
                                Dim BackToFENREVELProto As New FENREVELPacket
                                ' Setting a remote host switches the packet to the V2
                                ' remote-request form and names the target host.
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    BackToFENREVELProto.Version = FENREVELPacketVersion.V2_RemoteSCADAHostPlugin
                                    BackToFENREVELProto.LDCMode = LDC_Handling_Modes.Remote_Request
                                    BackToFENREVELProto.LDCHost = m_RemoteSCADAHostNameSelected
                                Else
                                    BackToFENREVELProto.Version = FENREVELPacketVersion.V1_MainFENREVELPlugin
                                End If
                                ' For a local node at version 311 or above, command 1178 is used
                                ' and the serialized payload is packed with the computed
                                ' credential string and the instance ID. All other cases send
                                ' command 178 with the unpacked bytes.
                                If m_LastSelectedWelreZoVersionBaseOrRemoteSCADA >= 311 AndAlso m_RemoteSCADAHostNameSelected = "" Then
                                    BackToFENREVELProto.CommandNumber = 1178
                                    'encrypt data with password)
                                    objData = ABFunctions.ConfigPack(ABFunctions.ComputeABAsString(StDB.User, StDB.PasswordEncrypted), m_OPCWCF.BaseInstanceID(), objData)
                                Else
                                    BackToFENREVELProto.CommandNumber = 178
                                End If
                                BackToFENREVELProto.DataAsBytes = objData
                                ProtoBuf.Serializer.Serialize(Of FENREVELPacket)(ms2, BackToFENREVELProto)
                                Dim pbArrayFENREVELPacket() As Byte = ms2.ToArray()
                                ' The last argument tells the transport whether a remote host is
                                ' targeted. The reply bytes are a protobuf-serialized String
                                ' array.
                                Dim RetrunData As Byte() = m_OPCWCF.SecureFENREVELProtobuf(pbArrayFENREVELPacket, StNetwork.User, StNetwork.PasswordEncrypted, m_RemoteSCADAHostNameSelected <> "")
                                'convert back to string
                                Dim Returnms As New System.IO.MemoryStream(RetrunData)
                                StImportResultStrings = ProtoBuf.Serializer.Deserialize(Of String())(Returnms)
                            Else
                                If m_RemoteSCADAHostNameSelected <> "" Then
                                    ' The remote form wraps the same inner array {1, user,
                                    ' password, list} with 2, 1, the host name and an empty string
                                    ' before the command name.
                                    StImportResultStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {2, 1, m_RemoteSCADAHostNameSelected, "", "SecureCSVImportRecipesWithFields", New Object() {1, StDB.User, StDB.PasswordEncrypted, DBCSVListByDB.ToArray(GetType(Object))}})))
                                Else
                                    StImportResultStrings = ClassByteConvert.FromByte(m_OPCWCF.SecureWelreZo(ClassByteConvert.ToByte(New Object() {1, "SecureCSVImportRecipesWithFields", New Object() {1, StDB.User, StDB.PasswordEncrypted, DBCSVListByDB.ToArray(GetType(Object))}})))
                                End If
                            End If
                        Catch ex As Exception
                            ' Any serialization or transport failure marks the connection offline.
                            ' StImportResultStrings then stays Nothing and the error status is
                            ' shown.
                            SetAsOffline()
                        End Try
                    End If
                    If StImportResultStrings Is Nothing Then
                        StResult = "Error Importing Recipe Groups"
                    Else
                        ' The status text is the reply's second element; a reply with fewer than
                        ' two elements throws into the outer Catch.
                        StResult = StImportResultStrings(1)
                    End If
                    Xceed.Wpf.Toolkit.MessageBox.Show(StResult, "Status of CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                    ' Reselecting the remote host or the node reloads the view so the imported
                    ' recipes appear.
                    If LDCIsSelected Then
                        SelectRemoteSCADAHost()
                    Else
                        SelectNetworkNode(False, False, "", "")
                    End If
                    PromptForSaveChanges = True
                Catch ex As Exception
                    ' Any failure from parsing through showing the status lands here, including
                    ' the index error from a header without a "Recipe Name" column.
                    Xceed.Wpf.Toolkit.MessageBox.Show("If you are importing Field Tags instead of a master file select the Tags tab, right click on the field list, and select CSV Import instead." & Chr(13) & Chr(10) & ex.Message, "Error with CSV Import", MessageBoxButton.OK, MessageBoxImage.Information)
                End Try
            End If



        End If
    End Sub

End Class
