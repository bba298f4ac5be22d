Imports System.Globalization
Imports System.Reflection
Imports Infralution.Localization.Wpf
Imports NLog

Class Application

    Public Enum Apps
        AttendantPro
        CallMonitorPro
    End Enum

    Private Shared ReadOnly logger As Logger = LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Closed by MainWindow_Loaded. Stays Nothing: the project holds no splash image for
    ''' ShowSplashScreen to show.
    ''' </summary>
    Public Shared splashsc As SplashScreen

    Public Shared Property ShuttingDown As Boolean

    Public Property DataRepository As TalsaRen.Repo.IRepository

    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        Get
            Return New ApplicationServices.AssemblyInfo(Assembly.GetExecutingAssembly())
        End Get
    End Property

    ''' <summary>The program is the one its assembly is named after.</summary>
    Public Shared Function AppIs(app As Apps) As Boolean
        Return app.ToString() = Assembly.GetExecutingAssembly().GetName().Name
    End Function

    Public Shared Function GetAppVersion() As Version
        Return Assembly.GetExecutingAssembly().GetName().Version
    End Function

    Public Shared Function GetUserAgentString() As String
        Return $"{Assembly.GetExecutingAssembly().GetName().Name}/{GetAppVersion()}"
    End Function

    Public Shared Sub ShutdownApp()
        ShuttingDown = True
        Current.Shutdown()
    End Sub

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Settings: repair unreadable files, then carry the previous version's values over once.
        HelperFunctions.FixConfigSections()
        If SettingsFileRecovery.IsUserSettingsCorrupt() Then SettingsFileRecovery.HealUserSettingsFiles()
        If My.Settings.UpgradeSettings Then
            My.Settings.Upgrade()
            My.Settings.UpgradeSettings = False
        End If

        CultureManager.UICulture = New CultureInfo(My.Settings.DefaultLanguage)
        CultureInfo.DefaultThreadCurrentCulture = CultureManager.UICulture
        CultureInfo.DefaultThreadCurrentUICulture = CultureManager.UICulture

        ' NLog.config holds the file log; the trace log follows the setting.
        HelperFunctions.EnableTraceLogging(My.Settings.EnableTraceLogging)
        logger.Info("Starting version {0}.", GetAppVersion())

        DataRepository = New TalsaRen.Repo.SqliteRepository(LyncHelpers.GetFolderPath_TalsaRen())

        MainWindow = New MainWindow With {.DataContext = MainViewModel.Current}
        MainWindow.Show()
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        ShuttingDown = True
    End Sub
End Class
