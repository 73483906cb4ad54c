' Starts the WPF desktop app, logs it, and stops early if a required assembly is broken. First it
' logs the three global unhandled-exception sources, the version, the masked user name and the
' machine name. Then it checks that a shared assembly loads before any window exists. A file, load
' or image-format failure there shows a dialog and shuts down with exit code 1, while other
' failures are only logged. After that check, chrome theming is initialized, the saved theme is
' applied, and the main window is restored to its saved placement and shown.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Threading
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell
Imports NLog

''' <summary>
''' Represents the main application class for the Alverix.Studio application.
''' </summary>
''' <remarks>
''' This class inherits from the Application class and contains the entry point of the application.
''' </remarks>
Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' One NLog logger, named after this class, serves every handler and helper.
    ''' </summary>
    Private Shared ReadOnly Logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#Region " --- --- OnStartup --- --- "

    Protected Overrides Sub OnStartup(e As StartupEventArgs)

        ' Handlers are added first so that exceptions later in startup are logged as well.
        AddExceptionLoggingHandlers()
        Logger.Info("Alverix Studio starting. StudioVersion={0}, User={1}, MachineName={2}",
                    GetStudioVersion(),
                    LogPrivacy.MaskUsername(Environment.UserName),
                    Environment.MachineName)
        ' A failed check returns before MyBase.OnStartup and before any window is created.
        If Not TryLogRuntimeAssemblyContext() Then
            Shutdown(1)
            Return
        End If
        MyBase.OnStartup(e)

        NativeWindowChromeThemeService.Initialize()

        ' Apply the persisted UI theme before windows create their content.
        Dim settings = New StudioSettingsStore().Load()
        StudioThemeManager.ApplyTheme(settings.ThemeMode)
        Logger.Info($"Alverix Studio settings loaded. ThemeMode={settings.ThemeMode}")

        Dim mainWindow = New MainWindow()
        ' Process lifetime follows this window, so closing it ends the app even while other
        ' windows, such as a floating console, are open.
        ShutdownMode = ShutdownMode.OnMainWindowClose
        ' Restore the last saved size, position, and window state before the window is first shown.
        mainWindow.RestoreWindowPlacement()
        mainWindow.Show()
    End Sub

    Protected Overrides Sub OnExit(e As ExitEventArgs)
        Logger.Info($"Alverix Studio exiting. ExitCode={e.ApplicationExitCode}")
        MyBase.OnExit(e)
        ' NLog is shut down last, so the exit line above is flushed before the process ends.
        LogManager.Shutdown()
    End Sub

#End Region

    Private Sub AddExceptionLoggingHandlers()
        AddHandler DispatcherUnhandledException, AddressOf ApplicationDispatcherUnhandledException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomainUnhandledException
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf TaskSchedulerUnobservedTaskException
    End Sub

    ''' <summary>
    ''' This only logs. e.Handled stays False, so WPF still treats the exception as unhandled.
    ''' </summary>
    Private Sub ApplicationDispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs)
        Logger.Error(e.Exception, "Unhandled WPF dispatcher exception.")
    End Sub

    Private Sub CurrentDomainUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        ' ExceptionObject may be any object, so a non-Exception value is logged through its string
        ' form, or empty when it is Nothing.
        Dim exception As Exception = TryCast(e.ExceptionObject, Exception)
        If exception Is Nothing Then
            Logger.[Error]($"Unhandled AppDomain exception. IsTerminating={e.IsTerminating}, ExceptionObject={If(e.ExceptionObject, String.Empty)}")
        Else
            Logger.[Error](exception, $"Unhandled AppDomain exception. IsTerminating={e.IsTerminating}")
        End If
    End Sub

    Private Sub TaskSchedulerUnobservedTaskException(sender As Object, e As UnobservedTaskExceptionEventArgs)
        Logger.Error(e.Exception, "Unobserved task exception.")
    End Sub

    Private Shared Function GetStudioVersion() As String


        Dim entryAssembly = Assembly.GetEntryAssembly()
        ' There is no entry assembly in some hosting cases. That case, or a missing version, gives
        ' an empty string instead of an exception.
        If entryAssembly Is Nothing OrElse entryAssembly.GetName().Version Is Nothing Then
            Return String.Empty
        End If

        Return entryAssembly.GetName().Version.ToString()

    End Function

    ''' <summary>
    ''' True means startup continues. Only dependency-load failures return False, after the dialog
    ''' has been shown.
    ''' </summary>
    Private Shared Function TryLogRuntimeAssemblyContext() As Boolean
        Try
            Logger.Info("Alverix Studio base directory: {0}", AppContext.BaseDirectory)
            ' Loading Alverix.Common here makes a mismatched or missing shared assembly fail
            ' at startup rather than later.
            Dim commonAssembly As System.Reflection.Assembly = GetLoadedOrLoadAssembly("Alverix.Common")
            Logger.Info("Loaded Alverix.Common assembly. Version={0}; Location={1}", commonAssembly.GetName().Version, commonAssembly.Location)
            Return True
        Catch ex As Exception When IsLocalRuntimeDependencyException(ex)
            Logger.[Error](ex, "Alverix Studio failed to load a required local runtime assembly during startup. This usually indicates mixed build output or a Studio/Server/shared assembly version mismatch. BaseDirectory={0}", AppContext.BaseDirectory)
            ShowStartupDependencyFailure(ex)
            Return False
        Catch ex As Exception
            Logger.Warn(ex, "Could not log Alverix Studio runtime assembly context.")
            Return True
        End Try
    End Function

    ''' <summary>
    ''' An assembly that is already loaded is matched by its simple name, ignoring case, and reused.
    ''' Otherwise Assembly.Load probes for it and throws on failure.
    ''' </summary>
    Private Shared Function GetLoadedOrLoadAssembly(assemblyName As String) As System.Reflection.Assembly
        Dim loadedAssembly = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(item) String.Equals(item.GetName().Name, assemblyName, StringComparison.OrdinalIgnoreCase))

        If loadedAssembly IsNot Nothing Then
            Return loadedAssembly
        End If

        Return System.Reflection.Assembly.Load(New AssemblyName(assemblyName))
    End Function

    ''' <summary>
    ''' Walks the exception and each InnerException in turn. For example, a
    ''' TypeInitializationException that wraps a FileNotFoundException returns True.
    ''' </summary>
    Private Shared Function IsLocalRuntimeDependencyException(ex As Exception) As Boolean
        Dim current = ex
        While current IsNot Nothing
            If TypeOf current Is FileNotFoundException OrElse
                TypeOf current Is FileLoadException OrElse
                TypeOf current Is BadImageFormatException Then
                Return True
            End If

            current = current.InnerException
        End While

        Return False
    End Function

    Private Shared Sub ShowStartupDependencyFailure(ex As Exception)
        Dim message As String = "Alverix Studio failed to load a required local component." & Environment.NewLine & Environment.NewLine &
                                 "This usually means Studio, Server, or shared Alverix assemblies were rebuilt while another Alverix process was still running, leaving mixed versions on disk." & Environment.NewLine & Environment.NewLine &
                                 "Stop Studio and Server, rebuild the solution, then start Server and Studio again." & Environment.NewLine & Environment.NewLine &
                                 $"Details: {ex.GetType().Name}: {ex.Message}"

        ' If the dialog itself throws, that is only logged at Debug, so the caller still returns
        ' False and shuts down.
        Try
            System.Windows.MessageBox.Show(message, "Alverix Studio startup error", MessageBoxButton.OK, MessageBoxImage.[Error])
        Catch dialogEx As Exception
            Logger.Debug(dialogEx, "Alverix Studio startup dependency failure dialog could not be shown.")
        End Try
    End Sub

End Class
