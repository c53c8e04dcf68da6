' Partial class code that keeps the service clients for status, tag values and the watch window,
' and handles refreshing the tag tree, importing OPC items, opening the live watch window and
' resetting to offline. SetAsOffline drops every client, empties the cached tags, tree, list and
' groups, and zeroes the stored version numbers. Because btnLiveGridView_Click passes the current
' client and version values to the watch window, opening it after SetAsOffline hands it Nothing
' and zeros.
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Imports Xceed.Wpf.Toolkit.PropertyGrid
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Partial Public Class PropertyForm
    Inherits Control

    Friend m_LastSelectedWelreZoVersion As Int32 'this variable has the version number of the remote scada system
    Private m_OPCWCFForGetStatus As IOPCWCF
    Private m_OPCWCFForGetTagValue As IOPCWCF
    Private m_OPCWCFForWatchWindow As IOPCWCF

    Private WatchWindow As WindowWatch


    Private Sub UpdateTreeView()
        If ConfigurationType = ConfigType.Tags Then
            Dim strGroup As String = ""
            ShowGroupTags(strGroup, Nothing)

            Dim bi As BitmapImage
            ' The search icon is taken from the dark or light graphics folder to match the current
            ' theme.
            If DarkTheme = True Then
                bi = New BitmapImage(New Uri("pack://application:,,/graphicsDark/search.png"))
            Else
                bi = New BitmapImage(New Uri("pack://application:,,/graphicsLight/search.png"))
            End If
            ' Content is typed Object, so this is a late-bound call; it only works when the
            ' content's first child has a Source property.
            If btnSearchTag.Content IsNot Nothing Then
                btnSearchTag.Content.Children(0).Source = bi
            End If
        End If
    End Sub

    Private Sub BtnOneClickImport_Click()
        AddOPCItemsToTags(False)
    End Sub

    Private Sub btnLiveGridView_Click()
        ' A window that has been closed reports IsLoaded as False and cannot be shown again, so a
        ' new instance replaces it.
        If WatchWindow Is Nothing Then
            WatchWindow = New WindowWatch
        Else
            If WatchWindow.IsLoaded = False Then
                WatchWindow = New WindowWatch
            End If
        End If

        ' These values are assigned on every click, so a reused window also picks up the current
        ' node's client and version.
        WatchWindow.m_OPCWCF = m_OPCWCFForWatchWindow
        WatchWindow.m_LastSelectedWelreZoVersion = m_LastSelectedWelreZoVersion
        WatchWindow.m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = m_LastSelectedWelreZoVersionBaseOrRemoteSCADA
        WatchWindow.Show()
    End Sub

    Private Sub SetAsOffline()
        btnSelectNetworkNode.Background = Brushes.Firebrick
        btnSelectLiveDataCloud.Background = New SolidColorBrush(Color.FromArgb(255, 43, 43, 43))
        btnSelectLiveDataCloud.Visibility = Windows.Visibility.Hidden
        cbLiveDataCloud.Visibility = Windows.Visibility.Hidden
        labelLiveDataCloud.Visibility = Windows.Visibility.Hidden

        cbTCPPort.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))
        cbBackupPort.Foreground = New SolidColorBrush(Color.FromArgb(255, 214, 214, 214))

        m_RemoteSCADAHostNameSelected = ""
        m_LastSelectedWelreZoVersion = 0 'reset this variable to zero so we can find it agina with a new selected RemoteSCADA system
        m_LastSelectedWelreZoVersionBaseOrRemoteSCADA = 0 'reset it
        m_DefaultProps.Clear()

        m_OPCWCF = Nothing
        m_OPCWCFForGetStatus = Nothing
        m_OPCWCFForGetTagValue = Nothing
        m_OPCWCFForWatchWindow = Nothing

        If ConfigurationType = ConfigType.Tags Then
            ' The tag cache is cleared while holding its SyncRoot, so code locking the same root
            ' never sees a half-cleared collection.
            SyncLock m_AllTagsFromService.SyncRoot
                m_AllTagsFromService.Clear()
            End SyncLock
        End If

        TV.Items.Clear()
        LV.Items.Clear()

        m_ListOfGroups.Clear()

        lblLicense.Visibility = Windows.Visibility.Hidden


    End Sub


End Class
