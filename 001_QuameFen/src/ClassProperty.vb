' A property of a configuration item as the pages show it: name, texts, type, value, how it is edited (PropInputType),
' the settings name it binds to, and its units. The service sends its properties in this shape (PropertyForm.GetDefaultProperties.vb), with
' the input type as the number of an ePropInputType member.
Namespace Global.FENREVEL_DriverLibrary

    ''' <summary>
    ''' Plain data holder with no validation: the parameterless constructor leaves the four text
    ''' properties as empty strings, PropType and PropValue as Nothing, and PropInputType at None.
    ''' </summary>
    Public Class ClassProperty

        ''' <summary>How a property is edited and shown. The service sends these as numbers, but no literal in the code
        ''' gives one, so the numbers were chosen here ([free], as in CommandNumbers.vb): None = 0, then one after
        ''' another in declaration order; a button's display type (e...) shares the number of its click type, and the
        ''' members that name one list editor (its display, add/edit/delete, CSV and value types) share one number.</summary>
        Public Enum ePropInputType
            ''' <summary>
            ''' None is 0, and each member without a value takes the previous member's number plus
            ''' one, so ABAddress is 1 through Calc at 6. A member set to another member's name
            ''' takes that member's number, and the next unset member counts on from it, which is
            ''' why members after an alias carry explicit numbers.
            ''' </summary>
            None = 0
            ABAddress
            AEServerName
            AlarmGroups
            AlarmsNodes
            CSVImportDBFields
            Calc
            ''' <summary>
            ''' This alias of CSVImportDBFields is 5, as is eList. An unset member after it would be
            ''' 6, the same number as Calc, so DBFields is given 8 explicitly.
            ''' </summary>
            CalculatedKPI_AnalogTagList = CSVImportDBFields
            ''' <summary>
            ''' DBFieldsView, DataChangeTags, PropValueTagList, dbFieldWithCustomField and
            ''' eTagLogging all resolve to this 8, so a value received as 8 compares equal to each
            ''' of them.
            ''' </summary>
            DBFields = 8
            DBFieldsView = DBFields
            DataChangeTags = DBFields
            DataRouteDBList = 11
            DataRouteView = DataRouteDBList
            ''' <summary>
            ''' Counting resumes from 13: Directory is 14, GroupControl 24, GroupEagleTagList 25,
            ''' GroupEagleTagList_Alarms 26 and PasswordHash 49.
            ''' </summary>
            DeviceDriver = 13
            Directory
            DisableAllEvents
            Disk
            Duration
            EaglePasswordTagNames
            EnableAllEvents
            FailOverOPCServerList
            File
            GlobalUTC
            GridStringCSVExportRecipeCommandHistoryTags
            GroupControl
            GroupEagleTagList
            GroupEagleTagList_Alarms
            Interval
            JSONStructure
            LDCNodeList
            LicActivateDemo
            LicCodeCopy
            LicElectronicAct
            LicKeySave
            LicManualAct
            LicMoveLic
            LicUpdateLic
            LicenseCode
            LicenseExpiration
            LicenseStatus
            LiveDataCloud
            OPCAEAttributes
            OPCItem
            OPCServerFailOver
            OPCUAEndPoint
            OPCUAItem
            OPCUAServers
            OPC_AE
            PasswordClear
            PasswordHash
            ''' <summary>
            ''' PrimaryTag, SparkPlugDeviceList, SparkPlugNodeList and eDisableLoggingList all share
            ''' 24, the number of GroupControl.
            ''' </summary>
            PrimaryTag = GroupControl
            PrimaryTagList = GroupEagleTagList
            PrimaryTagSignal = GroupEagleTagList_Alarms
            PropValueTagList = DBFields
            ReadOnlyPrimaryTagList = GroupEagleTagList
            ReportFile = 55
            ResetModbusStats
            SecByteClass
            SecByteConfig
            SecByteIO
            SecByteKeys
            SecByteMemory
            SecByteMenuAlarms
            SecByteMenuDataLog
            SecByteMenuStartUp
            SecByteUsers
            ''' <summary>
            ''' SecondaryTag is 66, counted from ReportFile at 55. TrendHistoryListFile, UserGroups,
            ''' dbField and eEnableLoggingList reuse it.
            ''' </summary>
            SecondaryTag
            SelectAlarmGroupListView = AlarmGroups
            SparkPlugDeviceList = GroupControl
            SparkPlugNodeList = GroupControl
            Tag = 70
            TagGroup
            TagLog_AllDefaultValuesList = GridStringCSVExportRecipeCommandHistoryTags
            TestConnectionControl = 73
            TestEmail
            TestSMS
            TestVoice
            TextEntry
            Time
            TrendHistoryListFile = SecondaryTag
            UpdateKey = 80
            UpdateVersion
            UserGroups = SecondaryTag
            WriteValue = 83
            dbField = SecondaryTag
            dbFieldWithCustomField = DBFields
            dbTagField = 86
            eActivateElectronic = LicElectronicAct
            eActivateManual = LicManualAct
            eAlarmGroupList = AlarmGroups
            eAlarmNodes = 90
            eAlarmsToDisable = GroupEagleTagList_Alarms
            eAssistant = 92
            eCode
            eDataRoute = DataRouteDBList
            eDatePicker = 95
            eDescritive
            eDescritive2
            eDisableAll = DisableAllEvents
            eDisableLoggingList = GroupControl
            eDistributeServer = 100
            eEnableAll = EnableAllEvents
            eEnableLoggingList = SecondaryTag
            eEnterCode = 103
            eEnterFunction
            eFunction
            eHyperlink
            eKeyFormatted
            eLCStart = LicActivateDemo
            eLDCNodes = 109
            eLabel
            eLicenseInfo
            eLicenseStatus
            eList = CSVImportDBFields
            eLoadFile = 114
            eNONE
            eNotes
            eOPCAEAttributeList
            ePasswordProtect
            ePickOne
            ePing
            ''' <summary>
            ''' eProgressBar and eProgressBar2 take the numbers of LicCodeCopy (31) and LicKeySave
            ''' (33).
            ''' </summary>
            eProgressBar = LicCodeCopy
            eProgressBar2 = LicKeySave
            eReadOnly = 123
            eReadOnlyHidden
            eRecipe101 = GridStringCSVExportRecipeCommandHistoryTags
            eRemoteScadaHostServerNodes = 126
            eResetStats = ResetModbusStats
            eRunProgram = 128
            eSaveFile = File
            eSavedLog = 130
            eScriptLoadFile
            eSecurityTagsList = GroupEagleTagList
            eSelectFolder = 133
            eSelectUnits
            eTagLogging = DBFields
            eTagsToDisable = GroupEagleTagList
            eTestEmail = TestEmail
            eTestSMS = TestSMS
            eTimePicker = 139
            eUDPBroadcastList
            eUDPReceiveList
            eUpdateMaint = LicUpdateLic
            eUpdateMoveLicense = LicMoveLic
            eUpdateStatus = 144
            eUpdateVersion = UpdateVersion
            eValidateConfig = 146
            eWarning
            eWizard
            eWriteValue = WriteValue
            groups = AlarmGroups
            ''' <summary>
            ''' The last member is an alias, so it adds no new number, and the highest value is
            ''' eWizard at 148.
            ''' </summary>
            kPIAttributeWriteList = DataRouteDBList
        End Enum

        Public Property PropName As String = ""
        Public Property PropDescription As String = ""
        Public Property PropHelp As String = ""
        Public Property PropType As System.Type
        ''' <summary>
        ''' Holds whatever layout the property's editor writes. For a DBFields list edited in
        ''' FENREVELProp this is a String array. For the other field lists it is an Object array
        ''' whose first two elements are 3 and the row count.
        ''' </summary>
        Public Property PropValue As Object
        ''' <summary>
        ''' When unset, this is None, the enum's zero value.
        ''' </summary>
        Public Property PropInputType As ePropInputType
        Public Property PropBinding As String = ""
        Public Property PropUnits As String = ""

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies each argument into its property unchanged, so passing Nothing for a text argument
        ''' replaces the empty-string default with Nothing.
        ''' </summary>
        Public Sub New(Name As String, Description As String, Help As String, Type As System.Type, Value As Object,
                       InputType As ePropInputType, Binding As String, Units As String)
            PropName = Name
            PropDescription = Description
            PropHelp = Help
            PropType = Type
            PropValue = Value
            PropInputType = InputType
            PropBinding = Binding
            PropUnits = Units
        End Sub

    End Class

End Namespace
