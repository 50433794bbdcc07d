' Routes events from the patcher, user settings, logger, renderer, tactical map, _nigs and
' clipboard components to NearManager's own events, mostly by re-raising them unchanged with the
' original sender and arguments. A few handlers act instead of forwarding: log messages are
' marshalled onto the WPF UI dispatcher, the logging and language settings drive the logger and
' the language resource manager, and resource-manager changes update the settings' language list.
' Startup helpers pick an initial language on first use and copy embedded resources to disk when
' their target files are missing. The RunOnStartUp handlers and CheckStartUpRegistry keep two
' settings in step with the Windows Run registry keys, using _silentCheck and _silentCheckAll so
' that their own corrective setting writes do not re-enter the handlers.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Timers
Imports System.Windows
Imports System.Windows.Media.Animation
Imports Exceptionless
Imports Microsoft.Win32
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.Utilities
Imports Near.Core.Internals
Imports Near.Core.ViewModels
Imports Near.EventArguments
Imports Near.Interfaces
Imports Near.Services
Imports Near.Services.ExceptionHandling
Imports Near.Util.ZkillWebsite
Imports Newtonsoft.Json
Imports Essence.Core
Imports Essence.EF.Context
Imports Essence.EF.Entities
Imports Talmedor.Deployment
Imports Talmedor.Deployment.EventArguments
Imports Talmedor.ExceptionHandling
Imports Talmedor.FileSystem
Imports Talmedor.MemoryManagement
Imports Talmedor.Security
Imports Talmedor.Security.Enums
Imports Talmedor.Styling
Imports Talmedor.Styling.Enums
Imports Talmedor.Styling.EventArguments
Imports Talmedor.Util.Commands
Imports Talmedor.Util.CustomEventArgs
Imports Talmedor.Util.EventArguments

Namespace Core
    Partial Public Class NearManager : Inherits Talmedor.Util.NotifyPropertyChangedExtObject




#Region "Patcher Event Handlers"

        ''' <summary>
        ''' Each patcher handler in this region re-raises the matching NearManager event with the
        ''' patcher's sender and arguments passed through unchanged, so subscribers receive the
        ''' patcher as sender, not this manager.
        ''' </summary>
        Private Sub _patcher_CheckForUpdatesEnded(ByVal sender As Object, ByVal e As EventArgs) Handles _patcher.CheckForUpdatesEnded
            RaiseEvent CheckForUpdatesEnded(sender, e)
        End Sub

        Private Sub _patcher_CheckForUpdatesStarted(ByVal sender As Object, ByVal e As EventArgs) Handles _patcher.CheckForUpdatesStarted
            RaiseEvent CheckForUpdatesStarted(sender, e)
        End Sub

        Private Sub _patcher_DownloadedNrOfBytes(ByVal sender As Object, ByVal e As DownloadEventArgs) Handles _patcher.DownloadedNrOfBytes
            RaiseEvent DownloadedNrOfBytes(sender, e)
        End Sub

        Private Sub _patcher_UpdateAvailable(ByVal sender As Object, ByVal e As UpdateAvailableEventArgs) Handles _patcher.UpdateAvailable
            RaiseEvent UpdateAvailable(sender, e)
        End Sub

        Private Sub _patcher_UpdateDownloadFinished(ByVal sender As Object, ByVal e As UpdateDownloadStartedEventArgs) Handles _patcher.UpdateDownloadFinished
            RaiseEvent UpdateDownloadFinished(sender, e)
        End Sub

        Private Sub _patcher_UpdateDownloadStarted(ByVal sender As Object, ByVal e As UpdateDownloadStartedEventArgs) Handles _patcher.UpdateDownloadStarted
            RaiseEvent UpdateDownloadStarted(sender, e)
        End Sub

        Private Sub _patcher_DownloadCancelled(ByVal sender As Object, ByVal e As Talmedor.Deployment.EventArguments.DownloadEventArgs) Handles _patcher.DownloadCancelled
            RaiseEvent DownloadCancelled(sender, e)
        End Sub

        Private Sub _patcher_DownloadedNrOfBytesText(ByVal sender As Object, ByVal e As Talmedor.Deployment.EventArguments.DownloadEventArgs) Handles _patcher.DownloadedNrOfBytesText
            RaiseEvent DownloadedNrOfBytesText(sender, e)
        End Sub

        Private Sub _patcher_UpdateErrorOccurred(ByVal sender As Object, ByVal e As Talmedor.Util.EventArguments.MessageEventArgs) Handles _patcher.UpdateErrorOccurred
            RaiseEvent UpdateErrorOccurred(sender, e)
        End Sub

#End Region

#Region "UserSettings Event handlers"

        ''' <summary>
        ''' Like the patcher handlers, these settings handlers pass sender and the old/new value
        ''' arguments straight through, so listeners of NearManager see the settings object as
        ''' sender.
        ''' </summary>
        Private Sub _userSettings_AllowMultipleInstancesChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.AllowMultipleInstancesChanged
            RaiseEvent AllowMultipleInstancesChanged(sender, e)
        End Sub

        Private Sub _userSettings_DebugModeChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.DebugModeChanged
            RaiseEvent DebugModeChanged(sender, e)
        End Sub

#End Region

#Region "Logging Callbacks."

        ''' <summary>
        ''' The logger may raise NewLogMessage from any thread, so the message is queued onto the
        ''' application's UI dispatcher before NearManager re-raises it, letting UI subscribers
        ''' touch WPF objects directly.
        ''' </summary>
        Private Sub _logger_NewLogMessage(ByVal sender As Object, e As Talmedor.Deployment.EventArguments.LogMessageEventArgs) Handles _logger.NewLogMessage
            Dim invoker As New NewLogMessageDelegate(AddressOf OnNewLogMessage)

            ' BeginInvoke queues the call and returns at once, so the logger is not blocked by UI
            ' work. The array order must match OnNewLogMessage's (sender, e) parameters.
            Application.Current.Dispatcher.BeginInvoke(invoker, {sender, e})
        End Sub

        ''' <summary>
        ''' When reached through _logger_NewLogMessage this runs on the UI thread; a direct call
        ''' raises NewLogMessage on the caller's thread instead.
        ''' </summary>
        Public Sub OnNewLogMessage(ByVal sender As Object, e As Talmedor.Deployment.EventArguments.LogMessageEventArgs)
            RaiseEvent NewLogMessage(sender, e)
        End Sub

        Private Sub _userSettings_LoggingStateChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.LoggingStateChanged
            ' Toggling the logging setting switches the logger itself on or off; no NearManager
            ' event is raised for this change.
            _logger.LoggingEnabled = e.NewValue
        End Sub

#End Region

        Private Sub _userSettings_RadarResizeEnabledChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.RadarResizeEnabledChanged
            RaiseEvent RadarResizeEnabledChanged(sender, e)
        End Sub

        Private Sub _userSettings_RadarTopMostChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.RadarTopMostChanged
            RaiseEvent RadarTopMostChanged(sender, e)
        End Sub

        ''' <summary>
        ''' Handles re-rendering of the Intel Feed if StateManager detects a loading of a resource.
        ''' </summary>
        Private Sub _radarStateResourceManager_ResourceLoaded(sender As Object, e As EventArgs) Handles _radarStateResourceManager.ResourceLoaded
            ' The radar resource can load before _intelMngr is assigned, so the re-render is
            ' skipped in that case.
            If _intelMngr IsNot Nothing Then
                _intelMngr.RerenderIntel(Nothing, False)
            End If
        End Sub

        ''' <summary>
        ''' Runs only while FirstTimeUse is set, so a language the user picked later is never
        ''' overridden by the OS culture.
        ''' </summary>
        Private Sub ChooseLanguage()
            If _applicationSettings.FirstTimeUse Then
                'Try to set us up according to OS preferences.
                Dim osLanguage = CultureInfo.CurrentCulture.IetfLanguageTag

                ' The OS culture's IETF tag, for example "en-US", is compared with the current
                ' language; when they already match nothing changes.
                If osLanguage <> _userSettings.CurrentLanguage Then
                    Select Case osLanguage
                        Case "nl-NL"
                            ' Only "nl-NL" is taken from the OS. FirstOrDefault yields Nothing if
                            ' Languages lacks that tag, so CurrentLanguage becomes Nothing in that
                            ' case.
                            _userSettings.CurrentLanguage = _userSettings.Languages.FirstOrDefault(Function(x) x = osLanguage)

                        Case Else
                            ' Any other OS tag, for example "de-DE", falls back to the entry equal
                            ' to _defaultLanguage.
                            _userSettings.CurrentLanguage = _userSettings.Languages.FirstOrDefault(Function(x) x = _defaultLanguage)
                    End Select
                End If
            End If
        End Sub

        Private Sub _userSettings_LanguageChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of String)) Handles _userSettings.LanguageChanged
            ' Changing CurrentLanguage makes the language resource manager switch to the resource
            ' named by the new value; _languageResourceManager_ResourceChanged keeps the list of
            ' choosable names in step.
            _languageResourceManager.SwitchResource(e.NewValue)
        End Sub

        Private Sub _languageResourceManager_ResourceChanged(sender As Object, e As ResourceChangeEventArgs) Handles _languageResourceManager.ResourceChanged
            ' Added resources are appended to Languages by name, so the settings list follows what
            ' the resource manager holds.
            If e.Change = ResourceChanges.Add Then
                _userSettings.Languages.Add(e.ResourceName)
            ElseIf e.Change = ResourceChanges.Remove Then
                For Each language In _userSettings.Languages
                    If language = e.ResourceName Then
                        _userSettings.Languages.Remove(language)
                        ' Exit For ends the enumeration right after the removal, so the loop never
                        ' continues over the collection it just changed; only the first matching
                        ' name is removed.
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Each known file is extracted only when it does not exist, so existing files, including
        ''' ones the user edited, are left as they are.
        ''' </summary>
        Private Sub ExtractDefaultAndExampleResources()
            'Set a default STP.
            If Not KnownCfis("DefaultStp").Exists Then
                ExtractResource(KnownCfis("DefaultStp").NameAndExtension, KnownCfis("DefaultStp").FullPath)
            End If

            'Set an example RadarTheme + default ApplicationStyle.
            If Not KnownCfis("ExampleRadarTheme").Exists Then
                ExtractResource(KnownCfis("ExampleRadarTheme").NameAndExtension, KnownCfis("ExampleRadarTheme").FullPath)
            End If

            If Not KnownCfis("ExampleApplicationTheme").Exists Then
                ExtractResource(KnownCfis("ExampleApplicationTheme").NameAndExtension, KnownCfis("ExampleApplicationTheme").FullPath)
            End If
        End Sub

        Private Sub ExtractDefaultTacticalMaps()
            If _userSettings.ExtractExampleTacticalMaps Then
                ' The loop indexes TacticalMapCfis again by the current key, which yields the same
                ' entry as the loop variable's value; a map is extracted only when
                ' ExtractExampleTacticalMaps is on and its file is missing.
                For Each tacticalMapCfi In TacticalMapCfis
                    If Not TacticalMapCfis(tacticalMapCfi.Key).Exists Then
                        ExtractResource(TacticalMapCfis(tacticalMapCfi.Key).NameAndExtension, TacticalMapCfis(tacticalMapCfi.Key).FullPath)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Copies an embedded manifest resource to filePath. The resource name is the executing
        ''' assembly's name, a dot and name; for an assembly named App and name Map.xml it looks up
        ''' App.Map.xml.
        ''' </summary>
        Friend Sub ExtractResource(ByVal name As String, ByVal filePath As String)
            Dim executingAssembly = Assembly.GetExecutingAssembly()

            Using extResourceStream As Stream = executingAssembly.GetManifestResourceStream(executingAssembly.GetName().Name & "." & name)
                ' An unknown resource name gives no stream, so the method returns without creating
                ' any file or directory.
                If extResourceStream Is Nothing Then Return

                Dim extResourceInfo As FileInformationExtended = New FileInformationExtended(filePath)
                ' The target folder is created first so the FileStream below does not fail on a
                ' missing directory.
                If Not extResourceInfo.ParentDirectoryExists Then extResourceInfo.CreateParentDirectory()

                ' FileMode.Create truncates an existing file, so the target is fully replaced by
                ' the resource contents.
                Using fs As New FileStream(filePath, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
                    ' A VB array bound is the last index, so the buffer holds Length + 1 bytes: a
                    ' 1000-byte resource gives 1001 elements, indices 0 to 1000.
                    Dim buffer = New Byte(CInt(extResourceStream.Length)) {}
                    extResourceStream.Read(buffer, 0, CInt(extResourceStream.Length))
                    ' Writing buffer.Length - 1 bytes writes exactly the resource length: 1001 - 1
                    ' = 1000 bytes, leaving out the spare last element.
                    fs.Write(buffer, 0, buffer.Length - 1)
                End Using
            End Using
        End Sub

#Region "Visual related callbacks"
        ''' <summary>
        ''' Renderer, settings and _nigs events below are forwarded the same way, with sender and
        ''' arguments passed through.
        ''' </summary>
        Private Sub _renderer_NewIntelRendered(sender As Object, e As NewIntelRenderedEventArgs) Handles _renderer.NewIntelRendered
            RaiseEvent NewIntelRendered(sender, e)
        End Sub

        Private Sub _userSettings_RadarAutoHideTimeChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of UInt64)) Handles _userSettings.RadarAutoHideTimeChanged
            RaiseEvent RadarAutoHideTimeChanged(sender, e)
        End Sub

        ''' <summary>
        ''' One handler serves both the renderer and the tactical map; subscribers can tell the
        ''' source apart only by sender.
        ''' </summary>
        Private Sub _renderer_ShowExtendedInformation(sender As Object, e As ShowExtendedInfoEventArgs) Handles _renderer.ShowExtendedInformation, _tacticalMap.ShowExtendedInformation
            RaiseEvent ShowExtendedInformation(sender, e)
        End Sub

        Private Sub _userSettings_NigsResizeEnabledChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.NigsResizeEnabledChanged
            RaiseEvent NigsResizeEnabledChanged(sender, e)
        End Sub

        Private Sub _userSettings_NigsTopMostChanged(sender As Object, e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.NigsTopMostChanged
            RaiseEvent NigsTopMostChanged(sender, e)
        End Sub

        ''' <summary>
        ''' The _nigs search and known-name events are re-raised under Nis-prefixed NearManager
        ''' event names.
        ''' </summary>
        Private Sub _nigs_SearchForCharacterCompleted(sender As Object, e As EventArgs) Handles _nigs.SearchForCharacterCompleted
            RaiseEvent NisSearchForCharacterCompleted(sender, e)
        End Sub

        Private Sub _nigs_AddKnownNameCompleted(sender As Object, e As EventArgs) Handles _nigs.AddKnownNameCompleted
            RaiseEvent NisAddKnownNameCompleted(sender, e)
        End Sub

        Private Sub _nigs_LastActivityDbQueryCompleted(sender As Object, e As EventArgs) Handles _nigs.LastActivityDbQueryCompleted
            RaiseEvent LastActivityDbQueryCompleted(sender, e)
        End Sub

        Private Sub _nigs_NewSessionLocation(sender As Object, e As EventArgs) Handles _nigs.NewSessionLocation
            RaiseEvent NewSessionLocation(sender, e)
        End Sub

        Private Sub _nigs_ActiveCharacterChanged(sender As Object, e As PropertyChangedExtEventArgs(Of NigsCharacter)) Handles _nigs.ActiveCharacterChanged
            RaiseEvent ActiveCharacterChanged(sender, e)
        End Sub

#End Region

        Private Sub _nigs_ShowNIS(sender As Object, e As EventArgs) Handles _nigs.ShowNis
            RaiseEvent ShowNis(sender, e)
        End Sub

        Private Sub _renderer_HandleSound(sender As Object, e As HandleAudioEventArgs) Handles _renderer.HandleSound
            RaiseEvent HandleSound(sender, e)
        End Sub

#Region "RunOnStartUp related callbacks"
        ''' <summary>
        ''' Writes or removes this application's value under the current user's Run key, which
        ''' Windows reads at that user's logon, whenever the user toggles RunOnStartUp.
        ''' </summary>
        Private Sub _userSettings_RunOnStartUpChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.RunOnStartUpChanged
            ' When this handler or CheckStartUpRegistry set the property itself, it sets
            ' _silentCheck first; this consumes that flag once and skips the registry work, so a
            ' corrective write does not trigger another write or message.
            If _silentCheck Then
                _silentCheck = False
                Return
            End If

            ' Write access to the current user's Run key is checked before any change is tried;
            ' the returned flags are tested for WriteAccess.
            Dim ret = SecurityHelper.AccessCheck("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", CheckType.Registry, True, True, RegistryHive.CurrentUser)

            If ret.HasFlag(AccessReturn.WriteAccess) Then
                Try
                    If e.NewValue Then
                        Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                        ' The value is named _appName and holds the full path of Near.exe in
                        ' _currentLocation; CheckStartUpRegistry compares against this same
                        ' string.
                        rk.SetValue(_appName, _currentLocation & "\Near.exe")
                        rk.Close()
                    Else
                        Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                        ' Passing False means a value that is already absent is not treated as an
                        ' error.
                        rk.DeleteValue(_appName, False)
                        rk.Close()
                    End If
                Catch ex As Exception
                    ' On any registry failure the setting is put back to the opposite of what was
                    ' asked for, its value before the toggle, under _silentCheck, so the UI
                    ' matches the registry again.
                    If e.NewValue Then
                        _silentCheck = True
                        _userSettings.RunOnStartUp = False
                    Else
                        _silentCheck = True
                        _userSettings.RunOnStartUp = True
                    End If
                End Try
            Else
                ' Without write access the setting is forced off, even when the user was turning
                ' it off, and the user is told why.
                _silentCheck = True
                _userSettings.RunOnStartUp = False

                Dim str = DirectCast(Application.Current.TryFindResource("Sm_10"), String)
                ' TryFindResource returns Nothing for a missing key, so localized text is used
                ' when the language resources provide Sm_10 and Sm_11, and fixed English text
                ' otherwise.
                Dim header = If(str IsNot Nothing, str, "Rerun N.E.A.R. 2 with administrator privileges to check this.")

                str = DirectCast(Application.Current.TryFindResource("Sm_11"), String)
                Dim title = If(str IsNot Nothing, str, "N.E.A.R. 2 - insufficient privileges!")

                MessageBox.Show(header, title, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Sub

        ''' <summary>
        ''' Same flow as _userSettings_RunOnStartUpChanged but for the machine-wide Run key under
        ''' LocalMachine, which applies to all users, with its own flag _silentCheckAll so the two
        ''' settings never swallow each other's changes.
        ''' </summary>
        Private Sub _userSettings_RunOnStartUpAllChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.RunOnStartUpAllChanged
            If _silentCheckAll Then
                _silentCheckAll = False
                Return
            End If

            Dim ret = SecurityHelper.AccessCheck("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", CheckType.Registry, True, True, RegistryHive.LocalMachine)

            If ret.HasFlag(AccessReturn.WriteAccess) Then
                Try
                    If e.NewValue Then
                        Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                        rk.SetValue(_appName, _currentLocation & "\Near.exe")
                        rk.Close()
                    Else
                        Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                        rk.DeleteValue(_appName, False)
                        rk.Close()
                    End If
                Catch ex As Exception
                    If e.NewValue Then
                        _silentCheckAll = True
                        _userSettings.RunOnStartUpAll = False
                    Else
                        _silentCheckAll = True
                        _userSettings.RunOnStartUpAll = True
                    End If
                End Try
            Else
                _silentCheckAll = True
                _userSettings.RunOnStartUpAll = False

                Dim str = DirectCast(Application.Current.TryFindResource("Sm_10"), String)
                Dim header = If(str IsNot Nothing, str, "Rerun N.E.A.R. 2 with administrator privileges to check this.")

                str = DirectCast(Application.Current.TryFindResource("Sm_11"), String)
                Dim title = If(str IsNot Nothing, str, "N.E.A.R. 2 - insufficient privileges!")

                MessageBox.Show(header, title, MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Sub

        ''' <summary>
        ''' Reconciles both startup settings with the actual Run key values, first for the current
        ''' user and then for the local machine. Every setting change here is made under the
        ''' matching silent flag, so it never writes to the registry through the change handlers.
        ''' </summary>
        Private Sub CheckStartUpRegistry()
            Try
                Dim rk As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", False)
                Dim regVal = rk?.GetValue(_appName)
                rk?.Close()

                ' A setting that is on while no registry value exists is turned off; the registry
                ' is left untouched.
                If regVal Is Nothing AndAlso _userSettings.RunOnStartUp Then
                    _silentCheck = True
                    _userSettings.RunOnStartUp = False
                    Log("Fixed setting RunOnStartUp.")
                ElseIf regVal IsNot Nothing AndAlso Not _userSettings.RunOnStartUp Then
                    ' A stored path such as an older install folder differs from the current
                    ' Near.exe path, so the value is rewritten to the current location if the key
                    ' is writable; otherwise only a log entry is made and the setting stays off.
                    If regVal <> _currentLocation & "\Near.exe" Then
                        Dim ret = SecurityHelper.AccessCheck("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", CheckType.Registry, True, True, RegistryHive.CurrentUser)

                        If ret.HasFlag(AccessReturn.WriteAccess) Then
                            rk = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                            rk.SetValue(_appName, _currentLocation & "\Near.exe")
                            rk.Close()
                            Log("Fixed registry value RunOnStartUp.")

                            _silentCheck = True
                            _userSettings.RunOnStartUp = True
                            Log("Fixed setting RunOnStartUp.")
                        Else
                            Log("Couldn't fix setting RunOnStartUp.")
                        End If
                    Else
                        ' The stored path already matches, so only the setting is corrected.
                        _silentCheck = True
                        _userSettings.RunOnStartUp = True
                        Log("Fixed setting RunOnStartUp.")
                    End If
                End If

                ' The same reconciliation is repeated for the machine-wide key and
                ' RunOnStartUpAll, using _silentCheckAll.
                rk = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", False)
                regVal = rk?.GetValue(_appName)
                rk?.Close()

                If regVal Is Nothing AndAlso _userSettings.RunOnStartUpAll Then
                    _silentCheckAll = True
                    _userSettings.RunOnStartUpAll = False
                    Log("Fixed setting RunOnStartUpAll.")
                ElseIf regVal IsNot Nothing AndAlso Not _userSettings.RunOnStartUpAll Then
                    If regVal <> _currentLocation & "\Near.exe" Then
                        Dim ret = SecurityHelper.AccessCheck("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", CheckType.Registry, True, True, RegistryHive.LocalMachine)

                        If ret.HasFlag(AccessReturn.WriteAccess) Then
                            rk = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                            rk.SetValue(_appName, _currentLocation & "\Near.exe")
                            rk.Close()
                            Log("Fixed registry RunOnStartUpAll.")

                            _silentCheckAll = True
                            _userSettings.RunOnStartUpAll = True
                            Log("Fixed setting RunOnStartUpAll.")
                        Else
                            Log("Couldn't fix setting RunOnStartUpAll.")
                        End If
                    Else
                        _silentCheckAll = True
                        _userSettings.RunOnStartUpAll = True
                        Log("Fixed setting RunOnStartUpAll.")
                    End If
                End If

                rk?.Close()
            Catch ex As Exception
                ' Any failure, such as a denied read, is only logged, and both settings keep
                ' whatever values they had reached by then.
                Log($"Cannot verify registry validity. The following error occurred: {ex.Message}")
            End Try
        End Sub

#End Region

        Private Sub _userSettings_TacticalMapTopMostChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.TacticalMapTopMostChanged
            RaiseEvent TacticalMapTopMostChanged(sender, e)
        End Sub

        Private Sub _userSettings_TacticalMapFullScreenChanged(ByVal sender As Object, ByVal e As PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.TacticalMapFullScreenChanged
            RaiseEvent TacticalMapFullScreenChanged(sender, e)
        End Sub

        Private Sub _listeners_ListenerAuthorizationStatusChanged(sender As Object, e As EventArgs) Handles _listeners.ListenerAuthorizationStatusChanged
            ' Any change in a listener's authorization status is persisted at once through
            ' SaveListenerData.
            SaveListenerData()
        End Sub


        Private Sub ChangeForAllListenersCommand_Execute()
            For Each listener In _listeners.Listeners
                For Each listenerChatInfo In listener.SubscribedLogs
                    If listenerChatInfo.Lfi?.LogFileType = LogFileTypes.Local Then
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' The command is enabled only when listeners exist and a non-blank new local name has been
        ''' entered, so an empty or whitespace-only name cannot be applied.
        ''' </summary>
        Private Function ChangeForAllListenersCommand_CanExecute() As Boolean
            Return _listeners IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_newLocalName)
        End Function

        ''' <summary>
        ''' The local Name of the currently active Listener.
        ''' </summary>
        ''' <value>The name of the Listener.</value>
        ''' <returns>The name of the currently Listener.</returns>
        Public Property ListenerName() As String
            Set(ByVal value As String)
                ' Stored through the base class's SetProperty, like NewLocalName below.
                SetProperty(_listenerName, value)
            End Set
            Get
                Return _listenerName
            End Get
        End Property

        Public Property NewLocalName As String
            Set(value As String)
                SetProperty(_newLocalName, value)
            End Set
            Get
                Return _newLocalName
            End Get
        End Property

        Private Sub Log(ByVal msg As String)
            ' All log calls in this partial class go through here; when _logger is Nothing the
            ' message is dropped without an error.
            _logger?.Log(msg, 8, 3)
        End Sub

        Private Sub _clipBoardMonitor_OnClipboardContentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _clipBoardMonitor.OnClipboardContentChanged
            ' Clipboard changes are handed to _nigs only when it exists; NearManager raises no
            ' event of its own here.
            _nigs?.OnClipBoardChange()
        End Sub

    End Class
End Namespace
