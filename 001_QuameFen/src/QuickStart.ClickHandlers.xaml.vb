' Backs the quick-start window's buttons and links: ConfigureOptions forwards its click to the
' parent main window's options menu handler. ClearClickEvent detaches whichever handler the shared
' action button currently has and resets every navigation button's background. Hyperlinks open in
' the system's default handler, and the "do not show" checkbox writes its state to settings as
' soon as it is clicked.
Imports System.Windows
Imports Bravavel.FENREVELDriverLibrary
Imports Bravavel.FENREVELDriverLibrary.ModuleDriverInterface
Imports Bravavel.FENREVELDriverLibrary.ModuleProgrammatic
Partial Public Class QuickStart
    Inherits MahApps.Metro.Controls.MetroWindow


    ''' <summary>
    ''' The quick-start action reuses the main window's menu logic by passing along the same sender
    ''' and arguments.
    ''' </summary>
    Private Sub ConfigureOptions(sender As Object, e As EventArgs)
        parentMainWindow.mnuConfigureOptions_Click(sender, e)
    End Sub

    ''' <summary>
    ''' The handler to detach is picked from the action button's current Content text, so each label
    ''' here must match the text it had when that handler was attached; if no case matches, the
    ''' attached handler stays attached.
    ''' </summary>
    Private Sub ClearClickEvent()
        Select Case btnAction.Content
            Case "FENREVEL Services"
                RemoveHandler btnAction.Click, AddressOf FENREVELServicesApp
            Case "Security"
                RemoveHandler btnAction.Click, AddressOf Security
            Case "Configure Drivers"
                RemoveHandler btnAction.Click, AddressOf ConfigureDrivers
            Case "Configure Tags"
                RemoveHandler btnAction.Click, AddressOf ConfigureTags
            Case "Configure Data Logging"
                RemoveHandler btnAction.Click, AddressOf ConfigureDataLogging
            Case "Configure Recipe"
                RemoveHandler btnAction.Click, AddressOf ConfigureRecipe
            Case "Configure Data Route"
                RemoveHandler btnAction.Click, AddressOf ConfigureDataRoute
            Case "Configure Excel"
                RemoveHandler btnAction.Click, AddressOf ConfigureExcel
            Case "Configure Reports"
                RemoveHandler btnAction.Click, AddressOf ConfigureReports
            Case "Login"
                RemoveHandler btnAction.Click, AddressOf Login
            Case "Configure License"
                RemoveHandler btnAction.Click, AddressOf ConfigureLicense
            Case "Configure Options"
                RemoveHandler btnAction.Click, AddressOf ConfigureOptions
        End Select

        ' Resetting every button to the default brush clears whichever one was highlighted.
        btnServices.Background = btnBackBrush
        btnSecurity.Background = btnBackBrush
        btnNetwork.Background = btnBackBrush
        btnNetwork.Background = btnBackBrush
        btnDrivers.Background = btnBackBrush
        btnTags.Background = btnBackBrush
        btnDataLog.Background = btnBackBrush
        btnRecipe.Background = btnBackBrush
        btnExcel.Background = btnBackBrush
        btnReports.Background = btnBackBrush
        btnAlarming.Background = btnBackBrush
        btnTrending.Background = btnBackBrush
        btnDataRoute.Background = btnBackBrush
        btnLicense.Background = btnBackBrush
        btnOptions.Background = btnBackBrush
        btnVisualization.Background = btnBackBrush
        btnProgrammatic.Background = btnBackBrush
        btnSysRequirements.Background = btnBackBrush
        btnRedundancy.Background = btnBackBrush
    End Sub

    Private Sub LinkNavagate(Sender As Object, E As RoutedEventArgs)
        ' Process.Start opens the link's URI with the system's default handler, and setting
        ' Handled stops the event from bubbling further up the element tree.
        System.Diagnostics.Process.Start(CType(Sender, Documents.Hyperlink).NavigateUri.ToString)
        E.Handled = True
    End Sub

    Private Sub Cb_DoNotShow_Click(sender As Object, e As RoutedEventArgs) Handles cb_DoNotShow.Click
        ' IsChecked is a nullable Boolean, so an unset (Nothing) state falls to the Else branch
        ' and stores False.
        If cb_DoNotShow.IsChecked Then
            Settings_DoNotShowQuickStart = True
        Else
            Settings_DoNotShowQuickStart = False
        End If
        ' The choice is saved on every click, not only when the window closes.
        SaveSettings()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Close()
    End Sub
End Class
