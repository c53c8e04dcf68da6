' Holds the process-wide state shared by the configuration screens: per-node login credentials,
' persisted user settings, branding strings and a set of browse forms and tables. ReadOEMSettings
' fills the branding strings from a CSV file beside the executable. ReadSettings and SaveSettings
' then load and store the user settings in a folder named after OEM_ProgramData_Folder, so the OEM
' file should be read first. Credentials live in two private hashtables keyed by a normalised node
' name, filled by LogIn/LogInLDC, read by the Get and Check functions and emptied by LogOff. Every
' access to those tables and to the settings lists locks the table's or list's SyncRoot.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO

Module ModuleNetworkConnect
    Public InstanceGUID As String
    Friend LoadVideosOnStart As Boolean
    Friend PlayVideosOnLine As Boolean
    Friend OfflineVideoPath As String
    ''' <summary>
    ''' Credentials per network node, keyed by the normalised node name (lower case, port removed,
    ''' "" read as "localhost").
    ''' </summary>
    Private m_ColNetworkUsers As New Hashtable
    ''' <summary>
    ''' Credentials per LDC on a node, keyed "node.LDC". Only the node part is lower-cased, so
    ''' "Line1" and "line1" are separate entries.
    ''' </summary>
    Private m_ColLDCUsers As New Hashtable
    Friend m_LastSelectedService As String = "localhost"
    Friend LastSelectedNetworkNodeForSystemErrors As String = "localhost"
    Friend LastRemoteSCADAHostNameSelectedForSystemErrors As String = ""
    Friend LastSelectedAsLicenseHost As Boolean = False
    Friend m_DarkTheme As Boolean = True
    Friend OPCBrowse As New FormBrowseOPCTag
    Friend frmBrowseOPCUA As New FormBrowseOPCUA
    Friend frmBrowseABAddress As New FormBrowseABAddress
    Friend ColTagBrowseCalc As New Hashtable
    Friend ColTagBrowseDataRoute As New Hashtable
    Friend ColTagBrowseDBField As New Hashtable
    Friend ColTagBrowsePropRecipe As New Hashtable
    Friend ColTagBrowsePropDataLog As New Hashtable
    Friend ColTagBrowsePropDataRoute As New Hashtable
    Friend ColTagBrowsePropTags As New Hashtable
    Friend ColTagBrowsePropDrivers As New Hashtable
    Friend ColTagBrowsePropOptions As New Hashtable
    Friend ColTagBrowsePropSecTag As New Hashtable
    Friend ColTagBrowseProp As New Hashtable
    Friend ColDBFieldBrowseProp As New Hashtable
    Friend ColGroupBrowseProp As New Hashtable
    Friend ColDBTagBrowseProp As New Hashtable
    Dim WinOS As Boolean = True

    'services
    Friend OEM_Settings As New Hashtable
    ''' <summary>
    ''' Built-in branding defaults. ReadOEMSettings overwrites each one from OEMSettings.csv, or
    ''' resets it to this same literal when the file lacks the key.
    ''' </summary>
    Friend OEM_Company_Name As String = "Northwind Controls"
    Friend OEM_Product_Name As String = "Northwind Controls"
    Friend OEM_Short_Product_Name As String = "FENREVEL"
    Friend OEM_Help_Web_Page As String = "https://northwindcontrols.example/knowledge-base/getting-started-with-fenrevel/"
    Friend OEM_Videos_Web_Page As String = "https://northwindcontrols.example/videos/"
    Friend OEM_License_Key_Generation_Web_Page As String = "https://northwindcontrols.example/manual-license-key-generator/"
    Friend OEM_Classic_OPC_Server_Troubleshoot_Web_Page As String = "https://northwindcontrols.example/knowledge-base/overview-opc-troubleshooting/"
    Friend OEM_Access_Remote_Mapped_Drive_Web_Page As String = "https://www.northwindcontrols.example/ufaqs/logging-ms-access-remote-mapped-drive-get-error-data-logging/"
    Friend OEM_Contact_Company_for_Maintenance_Renewal As String = "Contact Northwind Controls at https://northwindcontrols.example or reseller for renewal or install previous version."
    Friend OEM_Support_Email As String = "support@northwindcontrols.example"
    Friend OEM_OPC_UA_Session_Name As String = "Northwind Controls"
    Friend OEM_OPC_UA_Application_Name As String = "Northwind Controls@localhost"
    Friend OEM_OPC_UA_Application_Uri As String = "urn:localhost:NorthwindControls:NorthwindControls"
    Friend OEM_OPC_UA_Product_Name As String = "urn:NorthwindControls"
    Friend OEM_OPC_UA_Certificate_Subject_Name As String = "CN=Northwind Controls@localhost/O=Northwind Controls"
    Friend OEM_ProgramData_Folder As String = "NorthwindControls"
    Friend OEM_AppData_Folder As String = "Northwind Controls"
    Friend OEM_Tag_Prefix As String = "Northwind Controls"
    Friend OEM_Service_Prefix As String = "FENREVEL"
    Friend OEM_Engine_Service As String = "FENREVEL Engine"
    Friend OEM_Framwork_4_6_1_Service As String = "FENREVEL Framework 4.6.1 Service"
    Friend OEM_Reports_Service As String = "FENREVEL Reports Service"
    Friend OEM_Classic_OPC_Service As String = "FENREVEL OPC Service"
    Friend OEM_Config_App_Image_Path As String = "Custom\Logo.ico"

    'settings
    Friend Settings_LastSelectedTCPPort As Integer = 58727
    Friend Settings_LastSelectedAlarmGroupBrowse As String = "localhost"
    Friend Settings_LastSelectedAlarmNodeSelected As String = "localhost"
    Friend Settings_LastSelectedNodeForAutoSelect As String = "localhost"
    Friend Settings_LastSelectedBrowseTagNode As String = "localhost"
    Friend Settings_Accent As String = ""
    Friend Settings_AccentIndex As Integer = 0
    Friend Settings_Theme As Boolean = True
    Friend Settings_LastSelectedNodeValidation As Boolean = True
    Friend Settings_NodeList As New ArrayList
    Friend Settings_LastSelectedCSVTagColumns As New ArrayList
    Friend Settings_DoNotShowQuickStart As Boolean = False
    ''' <summary>
    ''' String copy of Settings_LastSelectedTCPPort, refreshed whenever ReadSettings loads the port.
    ''' </summary>
    Friend LastUsedTCPPort As String = "58727"
    ''' <summary>
    ''' Set on the first ReadSettings call so later calls return at once. This includes calls after
    ''' a failed read, which is never retried.
    ''' </summary>
    Private settingsRead As Boolean = False

    ''' <summary>
    ''' Loads the settings file written by SaveSettings by reading its objects back in exactly the
    ''' order they were saved. Both methods must change together whenever a field is added.
    ''' </summary>
    Friend Sub ReadSettings()
        If settingsRead = True Then
            Exit Sub
        End If
        ' Set before the Try, so even a missing or corrupt file counts as read.
        settingsRead = True
        Try
            ' Guarantees the node list is never empty, even when no file exists and the defaults
            ' stay in place.
            If Settings_NodeList.Count < 1 Then
                Settings_NodeList.Add("localhost")
            End If
            Dim SettingsFilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & OEM_ProgramData_Folder & Path.DirectorySeparatorChar & "ConfigFiles"
            Dim SettingsFileVersion As Integer
            Dim k As Integer = 0
            'See if there is a settings file
            If File.Exists(SettingsFilePath & Path.DirectorySeparatorChar & "BeldaTo.Settings") Then
                SyncLock Settings_NodeList.SyncRoot
                    'Read All
                    Dim settingsdata() As Object = ClassByteConvert.FromByte(File.ReadAllBytes(SettingsFilePath & Path.DirectorySeparatorChar & "BeldaTo.Settings"))
                    ' The first object is the format version, used below to decide whether
                    ' trailing fields are present.
                    SettingsFileVersion = settingsdata(k)
                    k += 1
                    Settings_LastSelectedTCPPort = settingsdata(k)
                    LastUsedTCPPort = Settings_LastSelectedTCPPort.ToString
                    k += 1
                    Settings_LastSelectedAlarmGroupBrowse = settingsdata(k)
                    k += 1
                    Settings_LastSelectedAlarmNodeSelected = settingsdata(k)
                    k += 1
                    Settings_LastSelectedNodeForAutoSelect = settingsdata(k)
                    k += 1
                    Settings_LastSelectedBrowseTagNode = settingsdata(k)
                    k += 1
                    Settings_Accent = settingsdata(k)
                    k += 1
                    Settings_AccentIndex = settingsdata(k)
                    k += 1
                    Settings_Theme = settingsdata(k)
                    k += 1
                    Settings_LastSelectedNodeValidation = settingsdata(k)
                    k += 1
                    ' The node list is stored as a count followed by that many strings. For
                    ' example, [..., 2, "localhost", "plc1", ...] gives l = 2.
                    Dim l As Integer = settingsdata(k)
                    k += 1
                    Settings_NodeList.Clear()
                    ' "localhost" is always re-inserted first, and any stored copy is skipped
                    ' regardless of case, so it appears exactly once at index 0.
                    Settings_NodeList.Add("localhost")
                    For x = 0 To l - 1
                        Dim s As String = settingsdata(k)
                        k += 1
                        If s.ToLower <> "localhost" Then
                            Settings_NodeList.Add(s)
                        End If
                    Next
                    ' The CSV column list follows the same count-then-items layout as the node
                    ' list.
                    Dim m As Integer = settingsdata(k)
                    k += 1
                    Settings_LastSelectedCSVTagColumns.Clear()
                    For x = 0 To m - 1
                        Dim s As String = settingsdata(k)
                        k += 1
                        Settings_LastSelectedCSVTagColumns.Add(s)
                    Next
                    ' Version 1 files end before this flag, so it keeps its current value when
                    ' such a file is read.
                    If SettingsFileVersion >= 2 Then
                        Settings_DoNotShowQuickStart = settingsdata(k)
                        k += 1
                    End If
                End SyncLock
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes the settings as a flat object array: version 2, ten scalar values, the node list and
    ''' CSV column list each prefixed by their counts, then the quick-start flag. This is the exact
    ''' order ReadSettings expects.
    ''' </summary>
    Friend Sub SaveSettings()
        Dim SettingsFilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & OEM_ProgramData_Folder & Path.DirectorySeparatorChar & "ConfigFiles"
        Try
            ' A failure to create the folder is ignored here. The later write then fails and is
            ' swallowed by the outer Catch, so nothing is saved and no error reaches the caller.
            If Directory.Exists(SettingsFilePath) = False Then
                Try
                    Directory.CreateDirectory(SettingsFilePath)
                Catch
                End Try
            End If

            Dim SettingsFileVersionAndData As New ArrayList
            SettingsFileVersionAndData.Add(2)

            SettingsFileVersionAndData.Add(Settings_LastSelectedTCPPort)
            SettingsFileVersionAndData.Add(Settings_LastSelectedAlarmGroupBrowse)
            SettingsFileVersionAndData.Add(Settings_LastSelectedAlarmNodeSelected)
            SettingsFileVersionAndData.Add(Settings_LastSelectedNodeForAutoSelect)
            SettingsFileVersionAndData.Add(Settings_LastSelectedBrowseTagNode)
            SettingsFileVersionAndData.Add(Settings_Accent)
            SettingsFileVersionAndData.Add(Settings_AccentIndex)
            SettingsFileVersionAndData.Add(Settings_Theme)
            SettingsFileVersionAndData.Add(Settings_LastSelectedNodeValidation)

            ' The node list's lock also covers the CSV column list and the file write, matching
            ' the single lock ReadSettings holds while filling both.
            SyncLock Settings_NodeList.SyncRoot
                SettingsFileVersionAndData.Add(Settings_NodeList.Count)
                For Each s As String In Settings_NodeList
                    SettingsFileVersionAndData.Add(s)
                Next
                SettingsFileVersionAndData.Add(Settings_LastSelectedCSVTagColumns.Count)
                For Each s As String In Settings_LastSelectedCSVTagColumns
                    SettingsFileVersionAndData.Add(s)
                Next
                SettingsFileVersionAndData.Add(Settings_DoNotShowQuickStart)
                File.WriteAllBytes(SettingsFilePath & Path.DirectorySeparatorChar & "BeldaTo.Settings", ClassByteConvert.ToByte(SettingsFileVersionAndData.ToArray()))
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads OEMSettings.csv into OEM_Settings as key/value pairs and then sets every OEM_ field
    ''' from that table or back to its default. A missing or unreadable file leaves LinesOfData
    ''' empty, so all fields return to the built-in values.
    ''' </summary>
    Friend Sub ReadOEMSettings()
        Dim oFile As System.IO.StreamReader = Nothing
        Dim strGetDataline As String = "blank"
        Dim LinesOfData As New ArrayList
        Try
            Dim FilePath As String
            ' BaseDirectory ends with a separator. The last character is removed before a
            ' separator and the file name are appended.
            FilePath = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.Length - 1)
            If WinOS Then
                FilePath = FilePath & Path.DirectorySeparatorChar & "OEMSettings.csv"
            Else
                FilePath = FilePath & Path.DirectorySeparatorChar & "OEMSettings.csv"
            End If
            oFile = New System.IO.StreamReader(FilePath)
            Do While Not (strGetDataline Is Nothing)
                strGetDataline = oFile.ReadLine
                If Not strGetDataline Is Nothing Then
                    If strGetDataline.Length > 0 Then
                        ' Empty lines are dropped here, so the parser below only sees text of
                        ' length one or more.
                        LinesOfData.Add(strGetDataline)
                    End If
                End If
            Loop
            oFile.Close()
        Catch ex As Exception
            If Not (oFile Is Nothing) Then
                Try
                    oFile.Close()
                Catch ex1 As Exception
                End Try
            End If
        End Try
        Try
            ' The table is cleared and rebuilt under its lock, so keys removed from the file do
            ' not survive a second call.
            SyncLock OEM_Settings.SyncRoot
                OEM_Settings.Clear()
                If LinesOfData.Count > 0 Then
                    For Each Line As String In LinesOfData
                        Dim index As Integer
                        ' Starts as an empty array. It grows by one slot for each column found on
                        ' the line.
                        Dim TempStringArray(-1) As String
                        Dim NumberOfCharacters As Integer = Line.Length
                        Dim TempString As String = ""
                        If NumberOfCharacters > 0 Then
                            Dim NumOfColons As Integer
                            Dim ParseRemark As Boolean
                            Dim p As Integer
                            For index = 0 To NumberOfCharacters - 1
                                ' A comma closes the current column. Text before it is trimmed and
                                ' stored, even when it is empty.
                                If Line(index) = "," Then
                                    'This A New Column
                                    ReDim Preserve TempStringArray(TempStringArray.GetLength(0))
                                    TempStringArray(TempStringArray.GetLength(0) - 1) = TempString.Trim
                                    TempString = ""
                                    ' When a quote follows the comma and at least one more
                                    ' character follows that quote, the next column is parsed as a
                                    ' quoted field.
                                    If index + 2 < NumberOfCharacters Then
                                        If Line(index + 1) = """"c Then
                                            ' Skips the comma and the opening quote so p starts on
                                            ' the first character inside the quotes. NumOfColons
                                            ' counts quotes seen, starting with the opening one.
                                            index += 2
                                            NumOfColons = 1
                                            ParseRemark = False
                                            ' The quoted field ends at a quote that is either the
                                            ' last character or followed by a comma after an even
                                            ' quote count. An escaped "" adds two and keeps the
                                            ' parity. For example, in Tag Prefix,"A, B" the inner
                                            ' comma is kept, and the final quote stores "A, B" as
                                            ' the second column.
                                            For p = index To NumberOfCharacters - 1
                                                If Line(p) = """"c Then
                                                    NumOfColons += 1
                                                    If p = NumberOfCharacters - 1 Then
                                                        'the last character is "
                                                        ReDim Preserve TempStringArray(TempStringArray.GetLength(0))
                                                        TempStringArray(TempStringArray.GetLength(0) - 1) = TempString.Trim
                                                        TempString = ""
                                                        ' Setting index to the last position ends the outer
                                                        ' loop after this character.
                                                        index = p
                                                        Exit For
                                                    Else
                                                        If Line(p + 1) = "," And NumOfColons Mod 2 = 0 Then
                                                            ReDim Preserve TempStringArray(TempStringArray.GetLength(0))
                                                            TempStringArray(TempStringArray.GetLength(0) - 1) = TempString.Trim
                                                            TempString = ""
                                                            ' Points index at the comma after the closing quote.
                                                            ' The outer loop's increment then steps past it, so
                                                            ' that comma does not start another empty column.
                                                            index = p + 1
                                                            Exit For
                                                        End If
                                                    End If
                                                End If
                                                ' After a doubled quote, the first quote has been
                                                ' appended and the second is skipped here. Escaped
                                                ' "" therefore becomes one quote in the value.
                                                If ParseRemark = True Then
                                                    ParseRemark = False
                                                Else
                                                    TempString &= Line(p)
                                                    If Line(p) = """"c AndAlso Line(p + 1) = """"c Then
                                                        ParseRemark = True
                                                    End If
                                                End If
                                            Next
                                            ' If no closing quote was found, the For loop leaves p
                                            ' one past the end. The outer loop then stops, and the
                                            ' collected text becomes the last column.
                                            If p >= NumberOfCharacters - 1 Then
                                                index = p
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Outside quoted fields, a quote touching a comma is dropped,
                                    ' as is a quote at the very start or end of the line. This
                                    ' strips the quotes of a quoted first field, while quotes
                                    ' elsewhere are kept as text.
                                    If index > 0 And index < NumberOfCharacters - 1 Then
                                        If Not ((Line(index - 1) = "," Or Line(index + 1) = ",") And Line(index) = """"c) Then
                                            TempString &= Line(index)
                                        End If
                                    Else
                                        If Line(index) <> """"c Then
                                            TempString &= Line(index)
                                        End If
                                    End If
                                End If
                            Next
                            ' A trailing empty column is not added. For example, "Key," yields one
                            ' column, and the line is ignored by the two-column test below.
                            If TempString.Length > 0 Then 'Add last column
                                ReDim Preserve TempStringArray(TempStringArray.GetLength(0))
                                TempStringArray(TempStringArray.GetLength(0) - 1) = TempString.Trim
                                TempString = ""
                            End If
                        End If
                        ' Only lines with exactly two columns and a non-empty first column are
                        ' used. Extra or missing columns discard the whole line.
                        If TempStringArray.GetLength(0) = 2 Then
                            'only add if value
                            If TempStringArray(0) <> "" Then
                                ' For duplicate keys, the first occurrence in the file wins.
                                If Not OEM_Settings.Contains(TempStringArray(0)) Then
                                    OEM_Settings.Add(TempStringArray(0), TempStringArray(1))
                                End If
                            End If
                        End If
                    Next
                End If
                ' Each lookup below uses the exact key text, compared with the Hashtable's default
                ' case-sensitive string comparison.
                If OEM_Settings.Contains("Company Name") = True Then
                    OEM_Company_Name = OEM_Settings.Item("Company Name")
                Else
                    OEM_Company_Name = "Northwind Controls"
                End If
                If OEM_Settings.Contains("Product Name") = True Then
                    OEM_Product_Name = OEM_Settings.Item("Product Name")
                Else
                    OEM_Product_Name = "Northwind Controls"
                End If
                If OEM_Settings.Contains("Short Product Name") = True Then
                    OEM_Short_Product_Name = OEM_Settings.Item("Short Product Name")
                Else
                    OEM_Short_Product_Name = "FENREVEL"
                End If
                If OEM_Settings.Contains("Help Web Page") = True Then
                    OEM_Help_Web_Page = OEM_Settings.Item("Help Web Page")
                Else
                    OEM_Help_Web_Page = "https://northwindcontrols.example/knowledge-base/getting-started-with-fenrevel/"
                End If
                If OEM_Settings.Contains("Videos Web Page") = True Then
                    OEM_Videos_Web_Page = OEM_Settings.Item("Videos Web Page")
                Else
                    OEM_Videos_Web_Page = "https://northwindcontrols.example/videos/"
                End If
                If OEM_Settings.Contains("License Key Generation Web Page") = True Then
                    OEM_License_Key_Generation_Web_Page = OEM_Settings.Item("License Key Generation Web Page")
                Else
                    OEM_License_Key_Generation_Web_Page = "https://northwindcontrols.example/manual-license-key-generator/"
                End If
                If OEM_Settings.Contains("Classic OPC Server Troubleshoot Web Page") = True Then
                    OEM_Classic_OPC_Server_Troubleshoot_Web_Page = OEM_Settings.Item("Classic OPC Server Troubleshoot Web Page")
                Else
                    OEM_Classic_OPC_Server_Troubleshoot_Web_Page = "https://northwindcontrols.example/knowledge-base/overview-opc-troubleshooting/"
                End If
                If OEM_Settings.Contains("Access Remote Mapped Drive Web Page") = True Then
                    OEM_Access_Remote_Mapped_Drive_Web_Page = OEM_Settings.Item("Access Remote Mapped Drive Web Page")
                Else
                    OEM_Access_Remote_Mapped_Drive_Web_Page = "https://www.northwindcontrols.example/ufaqs/logging-ms-access-remote-mapped-drive-get-error-data-logging/"
                End If
                If OEM_Settings.Contains("Contact Company for Maintenance Renewal") = True Then
                    OEM_Contact_Company_for_Maintenance_Renewal = OEM_Settings.Item("Contact Company for Maintenance Renewal")
                Else
                    OEM_Contact_Company_for_Maintenance_Renewal = "Contact Northwind Controls at https://northwindcontrols.example or reseller for renewal or install previous version."
                End If
                If OEM_Settings.Contains("Support Email") = True Then
                    OEM_Support_Email = OEM_Settings.Item("Support Email")
                Else
                    OEM_Support_Email = "support@northwindcontrols.example"
                End If
                If OEM_Settings.Contains("OPC UA Session Name") = True Then
                    OEM_OPC_UA_Session_Name = OEM_Settings.Item("OPC UA Session Name")
                Else
                    OEM_OPC_UA_Session_Name = "Northwind Controls"
                End If
                If OEM_Settings.Contains("OPC UA Application Name") = True Then
                    OEM_OPC_UA_Application_Name = OEM_Settings.Item("OPC UA Application Name")
                Else
                    OEM_OPC_UA_Application_Name = "Northwind Controls@localhost"
                End If
                If OEM_Settings.Contains("OPC UA Application Uri") = True Then
                    OEM_OPC_UA_Application_Uri = OEM_Settings.Item("OPC UA Application Uri")
                Else
                    OEM_OPC_UA_Application_Uri = "urn:localhost:NorthwindControls:NorthwindControls"
                End If
                If OEM_Settings.Contains("OPC UA Product Name") = True Then
                    OEM_OPC_UA_Product_Name = OEM_Settings.Item("OPC UA Product Name")
                Else
                    OEM_OPC_UA_Product_Name = "urn:NorthwindControls"
                End If
                If OEM_Settings.Contains("OPC UA Certificate Subject Name") = True Then
                    OEM_OPC_UA_Certificate_Subject_Name = OEM_Settings.Item("OPC UA Certificate Subject Name")
                Else
                    OEM_OPC_UA_Certificate_Subject_Name = "CN=Northwind Controls@localhost/O=Northwind Controls"
                End If
                ' This folder name feeds the settings path in ReadSettings and SaveSettings.
                ' Changing it after the settings are read makes a later save write to a different
                ' folder.
                If OEM_Settings.Contains("ProgramData Folder") = True Then
                    OEM_ProgramData_Folder = OEM_Settings.Item("ProgramData Folder")
                Else
                    OEM_ProgramData_Folder = "NorthwindControls"
                End If
                If OEM_Settings.Contains("AppData Folder") = True Then
                    OEM_AppData_Folder = OEM_Settings.Item("AppData Folder")
                Else
                    OEM_AppData_Folder = "Northwind Controls"
                End If
                If OEM_Settings.Contains("Tag Prefix") = True Then
                    OEM_Tag_Prefix = OEM_Settings.Item("Tag Prefix")
                Else
                    OEM_Tag_Prefix = "Northwind Controls"
                End If
                If OEM_Settings.Contains("Service Prefix") = True Then
                    OEM_Service_Prefix = OEM_Settings.Item("Service Prefix")
                Else
                    OEM_Service_Prefix = "FENREVEL"
                End If
                If OEM_Settings.Contains("Engine Service") = True Then
                    OEM_Engine_Service = OEM_Settings.Item("Engine Service")
                Else
                    OEM_Engine_Service = "FENREVEL Engine"
                End If
                If OEM_Settings.Contains("Framwork 4.6.1 Service") = True Then
                    OEM_Framwork_4_6_1_Service = OEM_Settings.Item("Framwork 4.6.1 Service")
                Else
                    OEM_Framwork_4_6_1_Service = "FENREVEL Framework 4.6.1 Service"
                End If
                If OEM_Settings.Contains("Reports Service") = True Then
                    OEM_Reports_Service = OEM_Settings.Item("Reports Service")
                Else
                    OEM_Reports_Service = "FENREVEL Reports Service"
                End If
                If OEM_Settings.Contains("Classic OPC Service") = True Then
                    OEM_Classic_OPC_Service = OEM_Settings.Item("Classic OPC Service")
                Else
                    OEM_Classic_OPC_Service = "FENREVEL OPC Service"
                End If
                If OEM_Settings.Contains("Config App Image Path") = True Then
                    OEM_Config_App_Image_Path = OEM_Settings.Item("Config App Image Path")
                Else
                    OEM_Config_App_Image_Path = "Custom\Logo.ico"
                End If
            End SyncLock

        Catch ex As Exception
        End Try
    End Sub

    Friend Function GetLastSelectedService() As String
        Return m_LastSelectedService
    End Function

    ''' <summary>
    ''' Chooses a connection type by probing ports in order: primary, backup, then fixed port 58724.
    ''' When backuponly is set, only the backup port is tried, and failure returns TryNone without
    ''' probing 58724. Otherwise the results are UseTCP, UseBackup, UseWCF or TryNone, depending on
    ''' which port answers first.
    ''' </summary>
    Friend Function CheckPreferredNetwork(ByVal NetworkNode As String, ByVal localTCPPortNumber As Integer, ByVal localBackupPortNumber As Integer, ByVal backuponly As Boolean) As Integer
        Dim found As Boolean = False
        If backuponly = True Then
            found = False
        Else
            found = ProcessSocketCheck(NetworkNode, localTCPPortNumber)
        End If
        If found = False Then  'try backupport
            found = ProcessSocketCheck(NetworkNode, localBackupPortNumber)  'try backuport
            If found = True Then
                Return ENextConnectionType.NextConnectionType_UseBackup
            Else
                If backuponly = True Then
                    Return ENextConnectionType.NextConnectionType_TryNone
                End If
            End If
            If ProcessSocketCheck(NetworkNode, 58724) = True Then
                Return ENextConnectionType.NextConnectionType_UseWCF
            End If
            Return ENextConnectionType.NextConnectionType_TryNone
        End If
        Return ENextConnectionType.NextConnectionType_UseTCP
    End Function

    ''' <summary>
    ''' Returns True only if a TCP connection to the node's first IPv4 address succeeds within about
    ''' two seconds. A failed DNS lookup or a host with only IPv6 addresses gives False without any
    ''' attempt to connect.
    ''' </summary>
    Friend Function ProcessSocketCheck(ByVal NetworkNodeToCheck As String, ByVal PortNumberToCheck As Integer) As Boolean
        Dim networkAvailable As Boolean = False
        Dim foundIP4 As Boolean = False
        Dim IP4 As IPAddress = Nothing

        Try
            For Each CheckIP As IPAddress In Dns.GetHostAddresses(NetworkNodeToCheck)
                If CheckIP.AddressFamily = AddressFamily.InterNetwork Then
                    IP4 = CheckIP
                    foundIP4 = True
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

        Dim socket1 As Socket = Nothing

        If foundIP4 = True Then
            Try
                socket1 = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                ' The wait ends either at completion or at the 2000 ms timeout. Connected is then
                ' checked, and a connection still pending counts as unavailable.
                socket1.BeginConnect(IP4, PortNumberToCheck, Nothing, Nothing).AsyncWaitHandle.WaitOne(2000, True)
                If socket1.Connected Then
                    ' The probe socket is closed in both branches, so a successful check leaves no
                    ' open connection behind.
                    socket1.Close()
                    networkAvailable = True
                Else
                    socket1.Close()
                End If
            Catch ex As SocketException
                Try
                    If Not (socket1 Is Nothing) Then
                        socket1.Close()
                    End If
                Catch
                End Try
            End Try
        End If
        Return networkAvailable
    End Function

    ''' <summary>
    ''' Reads NetworkNodes.txt from the application folder, one node per line, and returns the lines
    ''' in file order. A missing file gives an empty array.
    ''' </summary>
    Public Function ReturnHosts() As String()
        Dim HostsReader As StreamReader
        Dim returnList As New ArrayList()
        Dim strGetDataline As String = "blank"
        Try
            HostsReader = New StreamReader(System.Windows.Forms.Application.StartupPath & "\NetworkNodes.txt")
            Do While Not (strGetDataline Is Nothing)
                strGetDataline = HostsReader.ReadLine
                ' Blank lines are skipped. The final Nothing from ReadLine also compares equal to
                ' "" in VB, so it is not added.
                If strGetDataline <> "" Then
                    returnList.Add(strGetDataline)
                End If
            Loop
        Catch ex As Exception
        End Try
        Return returnList.ToArray(GetType(String))
    End Function
    ''' <summary>
    ''' Creates the instance identifier lazily on first use, treating both Nothing and "" as unset.
    ''' The value then stays fixed until CreateNewGUID is called again.
    ''' </summary>
    Public Function GetInstanceGUID() As String
        If InstanceGUID = "" Then
            CreateNewGUID()
        End If
        Return InstanceGUID
    End Function

    ''' <summary>
    ''' Builds a Guid directly from 16 random bytes. Each call replaces InstanceGUID with a new
    ''' value.
    ''' </summary>
    Public Sub CreateNewGUID()
        Dim Bytes(15) As Byte
        Dim CryptoServiceProvider As System.Security.Cryptography.RNGCryptoServiceProvider
        CryptoServiceProvider = New System.Security.Cryptography.RNGCryptoServiceProvider
        CryptoServiceProvider.GetBytes(Bytes)
        Dim GenGuid As Guid
        GenGuid = New Guid(Bytes)
        InstanceGUID = GenGuid.ToString
    End Sub

    ''' <summary>
    ''' Joins the items with "|". For example, {"a", "b"} gives "a|b". Nothing or an empty array
    ''' gives "". Items that themselves contain "|" do not split back into the same items.
    ''' </summary>
    Friend Function GetStringFromArrayOfStrings(ByVal ArrayOfStrings() As String) As String
        If ArrayOfStrings Is Nothing Then
            Return ""
        End If
        If ArrayOfStrings.GetLength(0) < 1 Then
            Return ""
        End If
        Dim returnstring As String = ""
        Dim Index As Integer
        For Index = 0 To ArrayOfStrings.GetLength(0) - 1
            If Index > 0 Then
                returnstring &= "|"
            End If
            returnstring &= ArrayOfStrings(Index)
        Next
        Return returnstring
    End Function

    ''' <summary>
    ''' Integer version of the join above. For example, {1, 20} gives "1|20". Nothing or an empty
    ''' array gives "".
    ''' </summary>
    Friend Function GetStringFromArrayOfInts(ByVal ArrayOfInts() As Integer) As String
        If ArrayOfInts Is Nothing Then
            Return ""
        End If
        If ArrayOfInts.GetLength(0) < 1 Then
            Return ""
        End If
        Dim returnstring As String = ""
        Dim Index As Integer
        For Index = 0 To ArrayOfInts.GetLength(0) - 1
            If Index > 0 Then
                returnstring &= "|"
            End If
            returnstring &= ArrayOfInts(Index).ToString
        Next
        Return returnstring
    End Function

    ''' <summary>
    ''' Splits on "|" and returns Nothing for "". A one-element array {""} therefore comes back as
    ''' Nothing, not as an empty string item.
    ''' </summary>
    Friend Function GetStringArrayFromString(ByVal localString As String) As String()
        If localString = "" Then
            Return Nothing
        End If
        Dim StringArray() As String
        StringArray = localString.Split("|")
        Return StringArray
    End Function

    ''' <summary>
    ''' Parses "1|2|3" into {1, 2, 3}. If any piece is not a valid Int32 (for example "1|x"), the
    ''' whole result is Nothing, as it also is for "".
    ''' </summary>
    Friend Function GetStringArrayFromInts(ByVal localString As String) As Integer()
        If localString = "" Then
            Return Nothing
        End If
        Dim StringArray() As String
        Dim IntArray() As Integer
        StringArray = localString.Split("|")
        Try
            If Not StringArray Is Nothing Then
                Dim index As Integer
                ReDim IntArray(StringArray.GetLength(0) - 1)
                For index = 0 To StringArray.GetLength(0) - 1
                    IntArray(index) = Convert.ToInt32(StringArray(index))
                Next
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return IntArray
    End Function

    ''' <summary>
    ''' Stores or replaces the credentials for a node. The key is normalised the same way as in
    ''' every lookup below: "" becomes "localhost", anything from the first ":" on is removed, and
    ''' the rest is lower-cased. For example, "Server1:58727" becomes "server1".
    ''' </summary>
    Friend Sub LogIn(ByVal NewUserName As String, ByVal NewPassword As String, ByVal NetworkNode As String)
        If NetworkNode = "" Then
            NetworkNode = "localhost"
        End If
        If NetworkNode.Contains(":") Then
            NetworkNode = NetworkNode.Remove(NetworkNode.IndexOf(":"))
        End If
        NetworkNode = NetworkNode.ToLower
        Dim localNetworkNode As String = NetworkNode
        SyncLock m_ColNetworkUsers.SyncRoot
            If m_ColNetworkUsers.Contains(localNetworkNode) Then
                m_ColNetworkUsers(localNetworkNode) = New ClassUserAndPassword(NewUserName, NewPassword)
            Else
                m_ColNetworkUsers.Add(localNetworkNode, New ClassUserAndPassword(NewUserName, NewPassword))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' An empty LDC is ignored, so LDC credentials always have a non-empty LDC part. The key is the
    ''' normalised node, a dot and the LDC, such as "server1.Line1".
    ''' </summary>
    Friend Sub LogInLDC(ByVal NewUserName As String, ByVal NewPassword As String, ByVal NetworkNode As String, ByVal LDC As String)
        If LDC = "" Then
            Exit Sub
        End If
        If NetworkNode = "" Then
            NetworkNode = "localhost"
        End If
        If NetworkNode.Contains(":") Then
            NetworkNode = NetworkNode.Remove(NetworkNode.IndexOf(":"))
        End If
        NetworkNode = NetworkNode.ToLower
        Dim localLDCCombinedKey As String = NetworkNode & "." & LDC
        SyncLock m_ColLDCUsers.SyncRoot
            If m_ColLDCUsers.Contains(localLDCCombinedKey) Then
                m_ColLDCUsers(localLDCCombinedKey) = New ClassUserAndPassword(NewUserName, NewPassword)
            Else
                m_ColLDCUsers.Add(localLDCCombinedKey, New ClassUserAndPassword(NewUserName, NewPassword))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The empty-LDC case returns Nothing, which as a Boolean is False.
    ''' </summary>
    Friend Function CheckForLDCUser(ByVal NetworkNode As String, ByVal LDC As String) As Boolean
        If LDC = "" Then
            Return Nothing
        End If
        If NetworkNode = "" Then
            NetworkNode = "localhost"
        End If
        If NetworkNode.Contains(":") Then
            NetworkNode = NetworkNode.Remove(NetworkNode.IndexOf(":"))
        End If
        NetworkNode = NetworkNode.ToLower
        Dim localLDCCombinedKey As String = NetworkNode & "." & LDC
        SyncLock m_ColLDCUsers.SyncRoot
            If m_ColLDCUsers.Contains(localLDCCombinedKey) Then
                Return True
            End If
        End SyncLock
        Return False
    End Function

    Friend Function CheckForNetworkUser(ByVal NetworkNode As String) As Boolean
        If NetworkNode = "" Then
            NetworkNode = "localhost"
        End If
        If NetworkNode.Contains(":") Then
            NetworkNode = NetworkNode.Remove(NetworkNode.IndexOf(":"))
        End If
        NetworkNode = NetworkNode.ToLower
        Dim localNetworkNode As String = NetworkNode
        SyncLock m_ColNetworkUsers.SyncRoot
            If m_ColNetworkUsers.Contains(localNetworkNode) Then
                Return True
            End If
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' With an empty LDC, reads the node table. Otherwise it reads only the LDC table, with no
    ''' fallback to the node's own credentials. A miss returns a new object holding two empty
    ''' strings, never Nothing.
    ''' </summary>
    Friend Function GetUserAndPassword(ByVal NetworkNode As String, ByVal LDC As String) As ClassUserAndPassword
        If NetworkNode = "" Then
            NetworkNode = "localhost"
        End If
        If NetworkNode.Contains(":") Then
            NetworkNode = NetworkNode.Remove(NetworkNode.IndexOf(":"))
        End If
        NetworkNode = NetworkNode.ToLower
        If LDC = "" Then
            SyncLock m_ColNetworkUsers.SyncRoot
                If m_ColNetworkUsers.Contains(NetworkNode) Then
                    Return CType(m_ColNetworkUsers(NetworkNode), ClassUserAndPassword)
                End If
                Return New ClassUserAndPassword("", "")
            End SyncLock
        Else
            Dim localLDCCombinedKey As String = NetworkNode & "." & LDC
            SyncLock m_ColLDCUsers.SyncRoot
                If m_ColLDCUsers.Contains(localLDCCombinedKey) Then
                    Return CType(m_ColLDCUsers(localLDCCombinedKey), ClassUserAndPassword)
                End If
                Return New ClassUserAndPassword("", "")
            End SyncLock
        End If
    End Function

    Friend Function GetNetworkUserAndPassword(ByVal NetworkNode As String) As ClassUserAndPassword
        If NetworkNode = "" Then
            NetworkNode = "localhost"
        End If
        If NetworkNode.Contains(":") Then
            NetworkNode = NetworkNode.Remove(NetworkNode.IndexOf(":"))
        End If
        NetworkNode = NetworkNode.ToLower
        Dim localNetworkNode As String = NetworkNode
        SyncLock m_ColNetworkUsers.SyncRoot
            If m_ColNetworkUsers.Contains(localNetworkNode) Then
                Return CType(m_ColNetworkUsers(localNetworkNode), ClassUserAndPassword)
            End If
            Return New ClassUserAndPassword("", "")
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the single stored node credential only when exactly one node is logged in. With zero
    ''' or several nodes, it returns empty credentials. The LDC table is not consulted.
    ''' </summary>
    Friend Function GetUserAndPasswordIfJustOne() As ClassUserAndPassword
        SyncLock m_ColNetworkUsers.SyncRoot
            If m_ColNetworkUsers.Count = 1 Then
                For Each x As ClassUserAndPassword In m_ColNetworkUsers.Values
                    Return x
                Next
            End If
            Return New ClassUserAndPassword("", "")
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears both credential tables, each under its own lock.
    ''' </summary>
    Friend Sub LogOff()
        SyncLock m_ColNetworkUsers.SyncRoot
            m_ColNetworkUsers.Clear()
        End SyncLock
        SyncLock m_ColLDCUsers.SyncRoot
            m_ColLDCUsers.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Lists each distinct user name once, node table first and then LDC table, joined with ", ".
    ''' Within each table the order follows Hashtable enumeration. For example, two nodes with user
    ''' "op" and one LDC with "eng" give "op, eng".
    ''' </summary>
    Friend Function GetLogOffName() As String
        Dim returnString As String = ""
        Dim ListedUsers As New HashSet(Of String)
        SyncLock m_ColNetworkUsers.SyncRoot
            For Each x As ClassUserAndPassword In m_ColNetworkUsers.Values
                If ListedUsers.Contains(x.User) = False Then
                    ListedUsers.Add(x.User)
                    If returnString <> "" Then
                        returnString &= ", "
                    End If
                    returnString &= x.User
                End If
            Next
        End SyncLock
        SyncLock m_ColLDCUsers.SyncRoot
            For Each x As ClassUserAndPassword In m_ColLDCUsers.Values
                If ListedUsers.Contains(x.User) = False Then
                    ListedUsers.Add(x.User)
                    If returnString <> "" Then
                        returnString &= ", "
                    End If
                    returnString &= x.User
                End If
            Next
        End SyncLock
        Return returnString
    End Function

    ''' <summary>
    ''' Turns a name into an identifier made of ASCII letters, digits and "_". Names already wrapped
    ''' in [], "" or `` and aggregate calls such as SUM(...) are returned unchanged.
    ''' </summary>
    Friend Function CleanDBFieldName(ByVal SourceFieldName As String, ByVal AllowSpaces As Boolean) As String
        If SourceFieldName = "" Then
            Return ""
        End If
        ' And binds tighter than Or, so each start/end pair is tested together.
        If SourceFieldName.StartsWith("[") And SourceFieldName.EndsWith("]") Or SourceFieldName.StartsWith(Chr(34)) And SourceFieldName.EndsWith(Chr(34)) Or SourceFieldName.StartsWith("`") And SourceFieldName.EndsWith("`") Then
            Return SourceFieldName
        End If

        Dim testString As String = SourceFieldName.ToUpper
        If testString.Contains("(") Then
            'may be function
            If testString.StartsWith("AVG(") Or _
            testString.StartsWith("MIN(") Or _
            testString.StartsWith("MAX(") Or _
            testString.StartsWith("SUM(") Or _
            testString.StartsWith("COUNT(") Or _
            testString.StartsWith("STDEV(") Or _
            testString.StartsWith("STDEVP(") Or _
            testString.StartsWith("VAR(") Or _
            testString.StartsWith("VARP(") Or _
            testString.StartsWith("COUNT_BIG(") Or _
            testString.StartsWith("GROUPING(") Or _
            testString.StartsWith("GROUPING_ID(") Or _
            testString.StartsWith("CHECKSUM_AGG(") Then
                Return SourceFieldName
            End If
        End If

        ' A column named DATETIME, in any case, is renamed before the character pass.
        If SourceFieldName.ToUpper = "DATETIME" Then
            SourceFieldName = "DateAndTime"
        End If

        ' Names over 128 characters are cut to 128. A name containing "DirectOPC_" keeps its first
        ' 128 characters, and any other name keeps its last 128.
        If SourceFieldName.Length > 128 Then
            If SourceFieldName.Contains("DirectOPC_") Then
                SourceFieldName = SourceFieldName.Substring(0, 128)
            Else
                SourceFieldName = SourceFieldName.Substring(SourceFieldName.Length - 128, 128)
            End If
        End If
        Dim CleansFirst As Boolean = False
        Dim Characters As Char() = SourceFieldName.ToCharArray()
        Dim x As Integer
        For x = 0 To Characters.GetLength(0) - 1
            ' Any character outside 0-9, A-Z and a-z becomes "_", including non-ASCII letters. A
            ' space is the only exception, kept when AllowSpaces is True. For example, "2
            ' Temp.Value" gives "__Temp_Value", or "_ Temp_Value" with spaces allowed.
            If Characters(x) < CType("0", Char) OrElse (Characters(x) > CType("9", Char) And Characters(x) < CType("A", Char)) OrElse (Characters(x) > CType("Z", Char) And Characters(x) < CType("a", Char)) OrElse Characters(x) > CType("z", Char) Then
                If AllowSpaces = False OrElse Characters(x) <> CType(" ", Char) Then
                    Characters(x) = CType("_", Char)
                    CleansFirst = True
                End If
            Else
                ' A leading digit is replaced so the name cannot start with a number. A leading
                ' space kept by AllowSpaces is not affected, because this branch only sees letters
                ' and digits.
                If x = 0 AndAlso (Characters(x) < CType("A", Char)) Then
                    Characters(x) = CType("_", Char)
                    CleansFirst = True
                End If
            End If
        Next
        ' The string is rebuilt only when at least one character changed. Otherwise the trimmed or
        ' renamed input is returned as is.
        If CleansFirst Then
            SourceFieldName = New String(Characters)
        End If
        Return SourceFieldName
    End Function

    ''' <summary>
    ''' Releases a service connection that is being dropped: a TCP client is closed, a channel aborted.
    ''' </summary>
    Friend Sub CloseService(ByVal service As IOPCWCF)
        ' Any exception from Close or Abort is swallowed, so the caller's teardown continues
        ' whatever state the connection is in.
        Try
            If TypeOf service Is OASTCP.OASTCPClient Then
                DirectCast(service, OASTCP.OASTCPClient).Close()
            ElseIf TypeOf service Is System.ServiceModel.ICommunicationObject Then
                DirectCast(service, System.ServiceModel.ICommunicationObject).Abort()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The name shown by a browse tree item: a Label header's text without the leading "_" that
    ''' keeps an underscore in the name from being read as an access key.
    ''' </summary>
    Friend Function HeaderName(ByVal item As TreeViewItem) As String
        Dim headerLabel = TryCast(item.Header, Label)
        ' A header that is not a Label is returned via ToString without removing any underscore.
        If headerLabel Is Nothing Then Return item.Header.ToString
        Dim name As String = If(CStr(headerLabel.Content), "")
        ' Only one leading "_" is removed, so "__x" becomes "_x". Nothing content is treated as
        ' "".
        If name.StartsWith("_") Then name = name.Remove(0, 1)
        Return name
    End Function

End Module
