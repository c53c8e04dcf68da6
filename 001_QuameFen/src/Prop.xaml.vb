Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.ServiceModel
Imports Xceed.Wpf.Toolkit
Imports System.Timers
Imports System.Windows

Partial Public Class FENREVELProp
    Inherits System.Windows.Controls.Control

#Region "Define and Initialize"
    Public Event CSVExportRecipeTags As CSVExportRecipeTagsEventHandler   ' // Handle CSV Export Recipe Event
    Public Event CSVImportRecipeTags As CSVImportRecipeTagsEventHandler   ' // Handle CSV Import Recipe Event

    Public Event CSVExportOPCServerFailOver As CSVExportOPCServerFailOverEventHandler    ' // Handle CSV Export OPC Server Failover Event
    Public Event CSVImportOPCServerFailOver As CSVImportOPCServerFailOverEventHandler    ' // Handle CSV Import OPC Server Failover Event


    ''' <summary>
    ''' RaiseEvent does nothing when no handler is attached, so raising these events before a host
    ''' subscribes is harmless.
    ''' </summary>
    Public Event CSVExportSecTags As CSVExportSecTagsEventHandler

    ''' <summary>
    ''' Occurs when [importSec tags].
    ''' </summary>
    Public Event CSVImportSecTags As CSVImportSecTagsEventHandler

    ''' <summary>
    ''' Occurs when [add client i pand port].
    ''' </summary>
    Public Event AddClientIPandPort As AddClientIPandPortEventHandler

    ''' <summary>
    ''' Occurs when [add UDP Receive Port].
    ''' </summary>
    Public Event AddUDPReceivePort As AddUDPReceivePortEventHandler

    ''' <summary>
    ''' Occurs when [delete UDP Receive Port].
    ''' </summary>
    Public Event DeleteUDPReceivePort As DeleteUDPReceivePortEventHandler

    ''' <summary>
    ''' Occurs when [delete client i pand port].
    ''' </summary>
    Public Event DeleteClientIPandPort As DeleteClientIPandPortEventHandler

    ''' <summary>
    ''' Occurs when tag name changing event
    ''' </summary>
    Public Event TagNameChangedEvent As TagNameChangedEventEventHandler

    Private WithEvents PropListView As System.Windows.Controls.ListView
    Private WithEvents btnAddDBTag As System.Windows.Controls.Button
    Private WithEvents btnDeleteDBTag As System.Windows.Controls.Button
    Private WithEvents btnDeleteAllDBTag As System.Windows.Controls.Button
    Private WithEvents btnEditDBField As System.Windows.Controls.Button
    Private WithEvents btnCSVImportDBTag As System.Windows.Controls.Button
    Private WithEvents btnCSVExportDBTag As System.Windows.Controls.Button
    Private WithEvents RecipeListView As System.Windows.Controls.ListView
    Private WithEvents btnAddRecipeTag As System.Windows.Controls.Button
    Private WithEvents btnDeleteRecipeTag As System.Windows.Controls.Button
#End Region

End Class
