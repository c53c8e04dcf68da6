Imports System.Windows.Controls

Partial Class FENREVELProp
    Inherits System.Windows.Controls.Control

#Region "Views"

#Region "RecipeTagView"
#End Region

#Region "OPCServerFailOverView"
#End Region

#Region "AlarmGroupView"
#End Region

#Region "AlarmNodeView"

#End Region

#Region "LDCNodeView"

#End Region

#Region "OPCAEAttributesView"

#End Region

#Region "UDPBroadcastGroupView"
#End Region

#Region "UDPReceiveGroupView"
#End Region

#Region "Secure Tag List View"
#End Region

#End Region

End Class
