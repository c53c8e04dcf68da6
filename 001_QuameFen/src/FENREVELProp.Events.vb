' Declares the public events that the FENREVELProp control, a WPF Control whose class is split
' across partial files, exposes to subscribers for the actions each event is named after. Option
' Strict Off lets this file use late binding and implicit narrowing conversions.
Option Strict Off
Imports System.Windows.Media.Animation
Imports QuameFen.DesignerViewModel
Imports QuameFen.FENREVELBaseCollections
Imports QuameFen.OASDBInst

Partial Public Class FENREVELProp
    Inherits System.Windows.Controls.Control

    ''' <summary>
    ''' Each event is typed by its own handler delegate, so a subscriber's method must match that
    ''' delegate's signature; raising an event with no subscribers does nothing.
    ''' </summary>
    Public Event WriteValue As WriteValueEventHandler
    Public Event TestEmail As TestEmailEventHandler
    Public Event LicActivateDemo As LicActivateDemoEventHandler
    Public Event ResetModbusStats As ResetModbusStatsEventHandler
    Public Event LicElectronicAct As LicElectronicActEventHandler
    Public Event LicManualAct As LicManualActEventHandler
    Public Event LicMoveLic As LicMoveLicEventHandler
    Public Event UpdateVersion As UpdateVersionEventHandler
    Public Event LicUpdateLic As LicUpdateLicEventHandler
    Public Event LicCodeCopy As LicCodeCopyEventHandler
    Public Event LicKeySave As LicKeySaveEventHandler
    Public Event TestSMS As TestSMSEventHandler
    Public Event TestVoice As TestVoiceEventHandler
    Public Event VerifyFromNumber As VerifyFromNumberEventHandler
    ''' <summary>
    ''' Checked and UnChecked are separate events, so code that reacts to both states must subscribe
    ''' to each.
    ''' </summary>
    Public Event Checked As CheckedEventHandler
    Public Event UnChecked As UnCheckedEventHandler
    Public Event SelectionChanged As SelectionChangedEventHandler
    Public Event PropValueChanged As PropValueChangedEventHandler
    Public Event TAG_OPCItemSelected As TAG_OPCItemSelectedEventHandler
    Public Event CSVExportDBTags As CSVExportDBTagsEventHandler
    Public Event CSVImportDBTags As CSVImportDBTagsEventHandler
    Public Event TagTabEnabled As TagTabEnabledEventHandler
    ''' <summary>
    ''' SecDisableAll and SecEnableAll are likewise separate events and need separate handlers.
    ''' </summary>
    Public Event SecDisableAll As SecDisableAllEventHandler
    Public Event SecEnableAll As SecEnableAllEventHandler
End Class
