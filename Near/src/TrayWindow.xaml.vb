' Acts as the hidden host window of the tray application. On SourceInitialized it claims a named
' mutex and checks write access to the executable's folder, then builds the shared manager and
' every child window, hands the manager this window's handle and restores saved window positions.
' ContentRendered then waits for the settings and gates the run on the EULA. Tray icon and popup
' mouse events drive two 500 ms one-shot timers that show and hide the popup, and popup buttons
' toggle the child windows. Every shutdown path goes through CloseApplication, and _normalClose
' tells the Closing handler whether that teardown has already happened.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.AccessControl
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports System.Threading
Imports Microsoft.Win32
Imports Near.Views
Imports Talmedor.Controls
Imports Talmedor.Display
Imports Talmedor.Security
Imports Talmedor.Security.Enums
Imports Talmedor.Util.EventArguments

Public Class TrayWindow

#Region "Fields"
    ''' <summary>
    ''' NearManager instance
    ''' </summary>
    Private WithEvents _nearManager As Core.NearManager
    ''' <summary>
    ''' Window that displays the logging output
    ''' </summary>
    Private WithEvents _loggerWindow As LoggerWindow
    ''' <summary>
    ''' Setup window which contains the rough setup for the program
    ''' </summary>
    Private WithEvents _setupWindow As SetupWindow
    ''' <summary>
    ''' Window that contains the settings
    ''' </summary>
    Private WithEvents _settingsWindow As SettingsWindow
    ''' <summary>
    ''' Radar main window
    ''' </summary>
    Private WithEvents _radarWindow As RadarWindow
    ''' <summary>
    ''' Small window that pops up when the mouse hovers over the tray icon
    ''' </summary>
    Private WithEvents _trayPopupWindow As TrayPopupWindow
    ''' <summary>
    ''' Small eula window
    ''' </summary>
    Private WithEvents _eulaWindow As EulaWindow
    ''' <summary>
    ''' Extended information popup window
    ''' </summary>
    Private WithEvents _nisWindow As NisWindow
    ''' <summary>
    ''' Window that holds the fleetmap
    ''' </summary>
    Private WithEvents _tacticalMapWindow As TacticalMapView
    ''' <summary>
    ''' Tray icon handling
    ''' </summary>
    Private WithEvents _sysTrayIcon As NotifyIconExt
    ''' <summary>
    ''' Timer that delays the appearence of the popup window
    ''' </summary>
    Private WithEvents _delayedPopupTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 500)}
    ''' <summary>
    ''' Timer that delays the collapsing of the popup window
    ''' </summary>
    Private WithEvents _delayedPopupCollapseTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 500)}
    ''' <summary>
    ''' When we enter the confines of the popup we disable collapsing of the popup
    ''' </summary>
    Private _enteredPopup As Boolean = False
    ''' <summary>
    ''' Prevents the confirmation dialog from appearing when the program is closed
    ''' </summary>
    Private _normalClose As Boolean = False
    ''' <summary>
    ''' Current working directory
    ''' </summary>
    Private ReadOnly _currentLocation As String = System.Reflection.Assembly.GetExecutingAssembly().Location.Substring(0, System.Reflection.Assembly.GetExecutingAssembly().Location.LastIndexOf("\", StringComparison.CurrentCulture))
    ''' <summary>
    ''' Mutex to check for multiple instances
    ''' </summary>
    Private Shared _mutex As Mutex
    ''' <summary>
    ''' Name of the system-wide mutex; SourceInitialized and the multiple-instance handler both
    ''' create a mutex under this same name, so a second process finds it already owned.
    ''' </summary>
    Private Const _mutexGuid As String = "~5f4g-3we2r7-#1d5$-w6e5!7-1sdf09"
    ''' <summary>
    ''' Filled by the Mutex constructor: True only when this process created the mutex and received
    ''' initial ownership, False when another instance already holds it.
    ''' </summary>
    Private _mutexSuccess As Boolean
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Creates the tray icon and all windows once the window handle is available
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Async Sub TrayWindow_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        ' The constructor asks for initial ownership and reports through _mutexSuccess whether the
        ' mutex was newly created; a running instance makes it False, and the Else branch then
        ' closes this window.
        _mutex = New Mutex(True, _mutexGuid, _mutexSuccess)
        If _mutexSuccess = True Then
            ' Checks access to the folder that holds the executable; only the WriteAccess flag of
            ' the returned value is tested below.
            Dim accessResult As AccessReturn = SecurityHelper.AccessCheck(_currentLocation, CheckType.Directory, True, True, RegistryHive.CurrentUser)
            If accessResult.HasFlag(AccessReturn.WriteAccess) = False Then
                ' TryFindResource returns Nothing for a missing key, so If() falls back to the
                ' built-in English text when the localized string is absent.
                Dim message As String = CStr(If(Application.Current.TryFindResource("Sm_17"), "Rerun N.E.A.R. 2 with administrator privileges in this location. N.E.A.R. 2 creates files in the current directory for which it needs those. Or place N.E.A.R. 2 in a location where you have User- write access."))
                Dim caption As String = CStr(If(Application.Current.TryFindResource("Sm_18"), "N.E.A.R. 2 - insufficient access rights!"))
                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Information)
                ' _normalClose is set before Close so the Closing handler skips CloseApplication,
                ' which would otherwise dereference child windows that have not been created yet.
                Await Task.Delay(1500)
                _normalClose = True
                Me.Close()
                Return
            End If

            _sysTrayIcon = New NotifyIconExt("N.E.A.R. 2", "Resources/Images/General/near2.ico")
            ' The manager is taken from the application-level ObjectDataProvider resource, so this
            ' window works on the same instance that XAML bindings use.
            Dim nearManagerProvider As ObjectDataProvider = CType(Application.Current.FindResource("NearManager"), ObjectDataProvider)
            _nearManager = CType(nearManagerProvider.ObjectInstance, Core.NearManager)

            ' Any top-level AudioRadiusTemplate entry is removed first, then the AudioRadius
            ' dictionary is merged into the application resources.
            RemoveResourceByName("AudioRadiusTemplate")
            Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("/Resources/DataTemplates/AudioRadius.xaml", UriKind.RelativeOrAbsolute)})

            ' All windows share the one manager; the radar window is built before the setup window
            ' and the NIS view model because both receive it.
            _loggerWindow = New LoggerWindow(_nearManager)
            _settingsWindow = New SettingsWindow(_nearManager)
            _radarWindow = New RadarWindow(_nearManager)
            _trayPopupWindow = New TrayPopupWindow(_nearManager)
            _setupWindow = New SetupWindow(_nearManager, _radarWindow)
            _nisWindow = New NisWindow(New ViewModels.NisViewModel(_nearManager, _radarWindow))
            ' The tactical map view model is stored on the shared locator before the view is built
            ' from it, so other code reading the locator sees the same instance.
            Core.ViewModelLocator.TacticalMapViewModel = New ViewModels.TacticalMapViewModel(_nearManager)
            _tacticalMapWindow = New TacticalMapView(Core.ViewModelLocator.TacticalMapViewModel)

            ' InitializeSystems needs this window's HwndSource, which only exists once
            ' SourceInitialized has fired; this is why all construction happens in this handler.
            _nearManager.InitializeSystems(CType(PresentationSource.FromVisual(Me), HwndSource))

            ' When multiple instances are allowed, this process closes its mutex handle so a later
            ' launch can create and own the mutex itself.
            If _nearManager.Settings.AllowMultipleInstances = True AndAlso _mutex Is Nothing = False AndAlso _mutexSuccess = True Then
                _mutex.Dispose()
            End If

            ' The four windows with saved state are initialized and placed at their stored
            ' positions; the other three are only initialized here and positioned when first
            ' shown.
            MonitorHelper.InitializeAndPositionWindow(_settingsWindow, _nearManager.AppSettings.SettingsWindowState)
            MonitorHelper.InitializeAndPositionWindow(_radarWindow, _nearManager.AppSettings.RadarWindowState)
            MonitorHelper.InitializeAndPositionWindow(_nisWindow, _nearManager.AppSettings.NisWindowState)
            MonitorHelper.InitializeAndPositionWindow(_tacticalMapWindow, _nearManager.AppSettings.TacticalMapWindowState)
            MonitorHelper.InitializeWindow(_setupWindow)
            MonitorHelper.InitializeWindow(_loggerWindow)
            MonitorHelper.InitializeWindow(_trayPopupWindow)

            ' The popup is initialized after MonitorHelper has set it up.
            _trayPopupWindow.Initialize()

            ' With resizing enabled the radar window gets a resize grip, and its minimize and
            ' maximize buttons are disabled.
            If _nearManager.Settings.RadarResizeEnabled = True Then
                _radarWindow.ResizeMode = ResizeMode.CanResizeWithGrip
                WindowHelper.DisableMinimize(_radarWindow)
                WindowHelper.DisableMaximize(_radarWindow)
            End If

            If _nearManager.Settings.NigsResizeEnabled = True Then
                _nisWindow.ResizeMode = ResizeMode.CanResizeWithGrip
                WindowHelper.DisableMinimize(_nisWindow)
                WindowHelper.DisableMaximize(_nisWindow)
            End If

            ' In debug mode the logger appears at its saved position, the same steps the
            ' DebugModeChanged handler takes at run time.
            If _nearManager.Settings.DebugMode = True Then
                MonitorHelper.PositionWindow(_loggerWindow, _nearManager.AppSettings.LoggerWindowState)
                _loggerWindow.Visibility = Visibility.Visible
            End If

            ' While FirstTimeSetup is still False, the setup window is shown at its saved position
            ' on every start.
            If _nearManager.AppSettings.FirstTimeSetup = False Then
                MonitorHelper.PositionWindow(_setupWindow, _nearManager.AppSettings.SetupWindowState)
                _setupWindow.Visibility = Visibility.Visible
            End If

            ' UpdateMessage is read right after the update check, and any non-blank text is shown
            ' in a message box.
            If _nearManager.AppSettings.AutoCheckUpdate = True Then
                _nearManager.Patcher.CheckForUpdates()
            End If

            If String.IsNullOrWhiteSpace(_nearManager.UpdateMessage) = False Then
                MessageBox.Show(_nearManager.UpdateMessage, "N.E.A.R. 2 - Update", MessageBoxButton.OK, MessageBoxImage.Information)
            End If

            ' FirstTimeUse is cleared after the first completed start.
            If _nearManager.AppSettings.FirstTimeUse = True Then
                _nearManager.AppSettings.FirstTimeUse = False
            End If
        Else
            ' Second-instance path: nothing was created, so _normalClose keeps Closing from
            ' running the teardown.
            Await Task.Delay(1500)
            _normalClose = True
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Waits for the manager settings and shows the eula if it has not been accepted yet
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Async Sub TrayWindow_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        ' The loop always runs five passes and waits one second only on passes where the settings
        ' are still missing; e.g. if AppSettings appears after the second wait, passes three to
        ' five set the flag without waiting, about 2 s in total. After a failed mutex claim
        ' _nearManager stays Nothing, so the EULA step is skipped after about 5 s.
        Dim retryCount As Integer = 0
        Dim settingsLoaded As Boolean = False
        Do
            If _nearManager Is Nothing = False AndAlso _nearManager.AppSettings Is Nothing = False Then
                settingsLoaded = True
            Else
                Await Task.Delay(1000)
            End If
            retryCount += 1
        Loop Until retryCount = 5

        ' ShowDialog blocks until the EULA window closes; if it is still not accepted, Close runs
        ' with _normalClose False, so Closing tears down every window.
        If settingsLoaded = True AndAlso _nearManager.AppSettings.EulaAccepted = False Then
            _eulaWindow = New EulaWindow(_nearManager)
            _eulaWindow.ShowDialog()
            If _nearManager.AppSettings.EulaAccepted = False Then
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the selection of a command button on the tray popup window
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TrayButtonClicked(sender As Object, e As RoutedEventArgs) Handles _trayPopupWindow.ButtonClicked
        'Forward the keypress to each individual window
        Select Case CStr(CType(sender, HiddenButton).Content)

            ' The button's Content text is matched against localized resource strings, so button
            ' captions and these keys must agree; FindResource throws when a key is missing.
            Case CStr(Application.Current.FindResource("Bt_RadarToggle"))
                If _radarWindow.Visibility = Visibility.Visible Then
                    _radarWindow.Visibility = Visibility.Collapsed
                Else
                    _radarWindow.Visibility = Visibility.Visible
                End If

            Case CStr(Application.Current.FindResource("Bt_NigsToggle"))
                If _nisWindow.Visibility = Visibility.Visible Then
                    _nisWindow.Visibility = Visibility.Collapsed
                Else
                    _nisWindow.Visibility = Visibility.Visible
                End If

            Case CStr(Application.Current.FindResource("Bt_FleetMap"))
            Case CStr(Application.Current.FindResource("Bt_MapBuilder"))
            Case CStr(Application.Current.FindResource("Bt_TacticalMap"))
                If _tacticalMapWindow.Visibility = Visibility.Visible Then
                    _tacticalMapWindow.Visibility = Visibility.Collapsed
                Else
                    _tacticalMapWindow.Visibility = Visibility.Visible
                End If

            ' Setup, Settings and About only show their window and never hide it; About also
            ' switches the settings window to its About tab.
            Case CStr(Application.Current.FindResource("Bt_Setup"))
                _setupWindow.Visibility = Visibility.Visible

            Case CStr(Application.Current.FindResource("Bt_Settings"))
                _settingsWindow.Visibility = Visibility.Visible
                _settingsWindow.Focus()

            Case CStr(Application.Current.FindResource("Bt_About"))
                _settingsWindow.Visibility = Visibility.Visible
                _settingsWindow.SelectAboutTab()
                _settingsWindow.Focus()

            ' _normalClose is set first so the Close at the end of CloseApplication does not start
            ' a second teardown from Closing.
            Case CStr(Application.Current.FindResource("Bt_Exit"))
                _normalClose = True
                CloseApplication()

        End Select

    End Sub

    ''' <summary>
    ''' Handles the doubleclick event on the tray icon
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub _sysTrayIcon_TrayIconMouseDoubleClick(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles _sysTrayIcon.TrayIconMouseDoubleClick
        ' The tray icon exists before the windows are created, so a double-click can arrive while
        ' the radar window is still Nothing.
        If _radarWindow Is Nothing = False Then
            If _radarWindow.Visibility = Visibility.Visible Then
                _radarWindow.Visibility = Visibility.Collapsed
            Else
                _radarWindow.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switching the setting on closes the owned mutex; switching it off creates a new one and
    ''' refreshes _mutexSuccess, which becomes False if another instance holds the name at that
    ''' moment.
    ''' </summary>
    Private Sub _nearManager_AllowMultipleInstancesChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _nearManager.AllowMultipleInstancesChanged
        If e.NewValue = True Then
            If _mutex Is Nothing = False AndAlso _mutexSuccess = True Then
                _mutex.Dispose()
            End If
        Else
            _mutex = New Mutex(True, _mutexGuid, _mutexSuccess)
        End If
    End Sub

    ''' <summary>
    ''' Shows the logger window when DebugMode is switched on while running, as at start, and
    ''' hides it when it is switched off.
    ''' </summary>
    Private Sub _nearManager_DebugModeChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _nearManager.DebugModeChanged
        If _nearManager.Settings.DebugMode = True Then
            MonitorHelper.PositionWindow(_loggerWindow, _nearManager.AppSettings.LoggerWindowState)
            _loggerWindow.Visibility = Visibility.Visible
        Else
            ' The logger is hidden rather than closed, so the same window object can be shown
            ' again later.
            _loggerWindow.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Close the application
    ''' </summary>
    ''' <param name="self">If true, the main window will remain open. Use this value if the user closes the mainwindow</param>
    Private Sub CloseApplication(Optional self As Boolean = False)
        ' Each of the seven child windows gets CloseWindow = True immediately before its Close
        ' call.
        _loggerWindow.CloseWindow = True
        _loggerWindow.Close()

        _setupWindow.CloseWindow = True
        _setupWindow.Close()

        _settingsWindow.CloseWindow = True
        _settingsWindow.Close()

        _radarWindow.CloseWindow = True
        _radarWindow.Close()

        _trayPopupWindow.CloseWindow = True
        _trayPopupWindow.Close()

        _nisWindow.CloseWindow = True
        _nisWindow.Close()

        _tacticalMapWindow.CloseWindow = True
        _tacticalMapWindow.Close()

        ' The manager's closing logic runs after all child windows are closed, and the tray icon
        ' is disposed last so it leaves the notification area.
        _nearManager.OnClosing()
        _sysTrayIcon.Dispose()

        ' self is True when called from Closing, because the window is already closing and must
        ' not be closed again.
        If self = False Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' This event is only called when the user closes this window
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub _settingsWindow_CloseApplication(sender As Object, e As EventArgs) Handles _settingsWindow.CloseApplication
        ' _normalClose is set so the Close that ends CloseApplication does not run the teardown a
        ' second time.
        _normalClose = True
        CloseApplication()
    End Sub

    ''' <summary>
    ''' Reached on any close of this window; when no prior path set _normalClose (EULA refusal, user
    ''' block, user closing), the full teardown runs here without calling Close again.
    ''' </summary>
    Private Sub TrayWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If _normalClose = False Then
            CloseApplication(self:=True)
        End If
    End Sub

    ''' <summary>
    ''' Only the top-level keys are scanned; the loop exits right after the removal because changing
    ''' the collection would break the ongoing For Each enumeration.
    ''' </summary>
    Private Sub RemoveResourceByName(resourceName As String)
        For Each resourceKey In Application.Current.Resources.Keys
            If resourceKey = resourceName Then
                Application.Current.Resources.Remove(resourceName)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Entering the icon cancels a pending collapse and starts the show delay; e.g. a pass over the
    ''' icon shorter than 500 ms stops the timer before its tick, so the popup never appears.
    ''' </summary>
    Private Sub _sysTrayIcon_TrayIconMouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles _sysTrayIcon.TrayIconMouseEnter
        _delayedPopupCollapseTimer.Stop()
        _delayedPopupTimer.Start()
    End Sub

    ''' <summary>
    ''' Leaving the icon cancels a pending show and starts the collapse delay.
    ''' </summary>
    Private Sub _sysTrayIcon_TrayIconMouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles _sysTrayIcon.TrayIconMouseLeave
        _delayedPopupTimer.Stop()
        _delayedPopupCollapseTimer.Start()
    End Sub

    ''' <summary>
    ''' While the mouse is inside the popup, _enteredPopup keeps the collapse tick from hiding it.
    ''' </summary>
    Private Sub _trayPopupWindow_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles _trayPopupWindow.MouseEnter
        _enteredPopup = True
        _delayedPopupCollapseTimer.Stop()
    End Sub

    ''' <summary>
    ''' Leaving the popup restarts the 500 ms collapse delay.
    ''' </summary>
    Private Sub _trayPopupWindow_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles _trayPopupWindow.MouseLeave
        _enteredPopup = False
        _delayedPopupCollapseTimer.Start()
    End Sub

    ''' <summary>
    ''' Stopping the timer at the first tick makes it one-shot, so each mouse-enter produces at most
    ''' one show.
    ''' </summary>
    Private Sub _delayedPopupTimer_Tick(sender As Object, e As EventArgs) Handles _delayedPopupTimer.Tick
        If _delayedPopupTimer IsNot Nothing Then _delayedPopupTimer.Stop()

        If _trayPopupWindow Is Nothing = False Then
            ' The popup is only placed when it still has a presentation source, which
            ' GetWindowPositionRespectingTaskBar needs.
            If PresentationSource.FromVisual(_trayPopupWindow) Is Nothing = False Then
                Try
                    Dim location As New Point
                    ' The target point keeps a 10-unit margin from the taskbar; Left and Top are
                    ' only written when they differ, and every branch then calls ShowAnimate.
                    location = MonitorHelper.GetWindowPositionRespectingTaskBar(_trayPopupWindow, Nothing, New Thickness(10))

                    If location.X <> _trayPopupWindow.Left OrElse location.Y <> _trayPopupWindow.Top Then
                        _trayPopupWindow.Left = location.X
                        _trayPopupWindow.Top = location.Y
                        If MonitorHelper.GetMonitorFromMouse.IsPrimary = False Then
                            _trayPopupWindow.ShowAnimate()
                        Else
                            If _trayPopupWindow IsNot Nothing Then _trayPopupWindow.ShowAnimate()
                        End If
                    Else
                        If _trayPopupWindow IsNot Nothing Then _trayPopupWindow.ShowAnimate()
                    End If
                Catch ex As Exception
                    'If ex is COMException then _trayPopupWindow is already disposed due to the wpf.notifyicon class
                    'Exit. This occurs when the mouse moves faster than the delayedPopupTimer Tick event
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' One-shot like the show timer; the popup is hidden only when the mouse has not moved into it
    ''' in the meantime.
    ''' </summary>
    Private Sub _delayedPopupCollapseTimer_Tick(sender As Object, e As EventArgs) Handles _delayedPopupCollapseTimer.Tick
        If _delayedPopupCollapseTimer IsNot Nothing Then _delayedPopupCollapseTimer.Stop()
        If _enteredPopup = False Then
            If _trayPopupWindow IsNot Nothing Then _trayPopupWindow.HideAnimate()
        End If
    End Sub

    ''' <summary>
    ''' Close runs with _normalClose False, so Closing performs the full teardown.
    ''' </summary>
    Private Sub _nearManager_UserBlocked(sender As Object, e As EventArgs) Handles _nearManager.UserBlocked
        MessageBox.Show("You have been blocked from using this application.", "Blocked!", MessageBoxButton.OK, MessageBoxImage.Exclamation)
        Me.Close()
    End Sub

    ''' <summary>
    ''' The event arguments are not read; the NIS window is shown when not visible and focused
    ''' otherwise, the same handling as ShowNis.
    ''' </summary>
    Private Sub _nearManager_ShowExtendedInformation(sender As Object, e As EventArguments.ShowExtendedInfoEventArgs) Handles _nearManager.ShowExtendedInformation
        If _nisWindow.Visibility <> Visibility.Visible Then
            _nisWindow.Visibility = Visibility.Visible
        Else
            _nisWindow.Focus()
        End If
    End Sub

    Private Sub _nearManager_ShowNIS(sender As Object, e As EventArgs) Handles _nearManager.ShowNis
        If _nisWindow.Visibility <> Visibility.Visible Then
            _nisWindow.Visibility = Visibility.Visible
        Else
            _nisWindow.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Shared by the settings and tactical map windows: every window saves its own state first,
    ''' then the manager saves its systems; each reference is checked for Nothing before use.
    ''' </summary>
    Private Sub _settingsWindow_SaveSettings(sender As Object, e As EventArgs) Handles _settingsWindow.SaveSettings, _tacticalMapWindow.SaveSettings
        If _loggerWindow Is Nothing = False Then _loggerWindow.SaveWindowState()
        If _setupWindow Is Nothing = False Then _setupWindow.SaveWindowState()
        If _settingsWindow Is Nothing = False Then _settingsWindow.SaveWindowState()
        If _radarWindow Is Nothing = False Then _radarWindow.SaveWindowState()
        If _nisWindow Is Nothing = False Then _nisWindow.SaveWindowState()
        If _tacticalMapWindow Is Nothing = False Then _tacticalMapWindow.SaveWindowState()
        If _nearManager Is Nothing = False Then _nearManager.SaveSystems()
    End Sub

    ''' <summary>
    ''' A change in listener authorization is saved at once through the manager.
    ''' </summary>
    Private Sub _settingsWindow_ListenerAuthorizationStatusChanged(sender As Object, e As EventArgs) Handles _settingsWindow.ListenerAuthorizationStatusChanged
        _nearManager.SaveListenerData()
    End Sub
#End Region

End Class
