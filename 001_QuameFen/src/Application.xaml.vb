' The default templates of PropertyForm, FENREVELProp and OneClickDataLog are in Themes/Generic.xaml.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>

Class Application

    ''' <summary>
    ''' MainWindow is created first, so it is the main window before ModuleNetworkConnect's field
    ''' initialisers create their hidden browse windows. OEM settings are read before the settings
    ''' file, whose folder they name. The program ends only through Application.Current.Shutdown.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        MainWindow = New MainWindow
        ReadOEMSettings()
        ReadSettings()
        MainWindow.Show()
    End Sub

End Class
