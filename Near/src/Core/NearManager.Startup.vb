' Starts, saves and shuts down the application's subsystems, and passes their background events on
' to the WPF UI thread. InitializeSystems first builds the cache store, logger and updater, and
' applies stored update instructions that are newer than the last recorded version. It then loads
' saved objects through LoadSystems and creates and links the managers in a fixed order, because
' later constructors and Initialize calls take the ones built before them. Each persisted object
' is read and written through the cache store under a KnownCfis entry, and SaveSystems writes back
' under the keys that LoadSystems and InitializeSystems read. The event handlers for the core,
' listener and chat-log managers post each event to the dispatcher, where this class raises it
' again with the same sender and arguments.
Imports System.Runtime.InteropServices
Imports System.ServiceModel.Dispatcher
Imports System.Windows
Imports Essence.Core
Imports Essence.Core.Entities
Imports Essence.Core.Enums
Imports Essence.Evaluators.Dogma
Imports Essence.Screener.WindowManagement
Imports Near.Core.Enums
Imports Near.Core.Entities
Imports Near.Core.Entities.EventArguments
Imports Near.Models.Status
Imports Near.Models
Imports Talmedor.Deployment
Imports Talmedor.Util
Imports Talmedor.Styling
Imports Talmedor.MemoryManagement
Imports Talmedor.FileSystem
Imports Talmedor.Xml

Namespace Core
    Partial Public Class NearManager
        Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Members"

#End Region

#Region "Initialization"

        ''' <summary>
        ''' Call this before any other member here that uses the managers, since it creates them.
        ''' trayHandle is only passed to the clipboard monitor, so when it is omitted that
        ''' constructor receives Nothing. The cache store is built first because the update pass,
        ''' LoadSystems and the known-names load all read from it.
        ''' </summary>
        Public Sub InitializeSystems(Optional trayHandle As System.Windows.Interop.HwndSource = Nothing)

            'Initialize the low level library interface and packager
            Me.CacheManager = New CacheStore(_cacheDirectories, _knownTypes, _knownGroups, Me.KnownCfis.Values, Nothing, Nothing)
            Me.LogManager = New Logger(_knownGroups, _applicationName, "\Logs\", True)
            ' The updater gets the monitored files, the download location and the server info
            ' here; its secondary-source check and PDB monitoring are set later from user
            ' settings, once those are loaded.
            Me.Patcher = New UpdateManager(_filesToMonitor, _downloadLocation, _serverInfo)
            ' Initialize has to follow the constructor and run before LoadUpdateInstructions,
            ' which loads into _patcher.UpdateInstructions.
            _patcher.Initialize(_remoteUpdateInfoFileName, _remoteUpdateInstructionsFileName, _listDirectoryScriptName, _fileDownloadScriptName, _patcherInfo, _iconInfo, _fileToRun, _listDirectoryScriptNameDev, _fileDownloadScriptNameDev)

            ' Runs only when a stored instruction list was found. LoadUpdateInstructions also sets
            ' _patchedFrom, the version each instruction set is compared against.
            If LoadUpdateInstructions() Then
                ' Walks the instruction sets from the last index down to the first. Example: with
                ' _patchedFrom 1.2 and sets for 1.1, 1.3 and 1.4 at indices 0 to 2, the loop
                ' visits 1.4, then 1.3, and skips 1.1, so the 1.4 line is added to UpdateMessage
                ' before the 1.3 line.
                For count As Integer = Me._patcher.UpdateInstructions.Count() - 1 To 0 Step -1
                    ' The test is strictly newer, so a set whose version equals _patchedFrom is
                    ' not applied.
                    If (Me._patchedFrom < Me._patcher.UpdateInstructions(count).ApplicationVersion) Then
                        For Each _instruction As Talmedor.Deployment.Instruction In _patcher.UpdateInstructions(count).Instructions
                            ' Remove deletes the cache entry keyed by the instruction's Id, so
                            ' that Id must be a KnownCfis key. LogOut only sets _logout, which is
                            ' later passed to the listener manager's Initialize. Other instruction
                            ' types are not handled here.
                            Select Case _instruction.InstructionType
                                Case Talmedor.Deployment.Enums.UpdateInstructions.Remove
                                    Me._cacheStore.Delete(Me.KnownCfis(_instruction.Id))
                                Case Talmedor.Deployment.Enums.UpdateInstructions.LogOut
                                    Me._logout = True
                            End Select
                        Next
                        ' Each applied set appends one line of the form "- 1.4: message" plus a
                        ' newline. UpdateMessage is added to here, never reset.
                        Me.UpdateMessage &= $"- {Me._patcher.UpdateInstructions(count).ApplicationVersion.ToString()}: {Me._patcher.UpdateInstructions(count).Message}{vbNewLine}"
                    End If
                Next
                ' Once the sets are applied, the stored patcher, instruction and version entries
                ' are removed, so the same sets are not applied again on the next start.
                Try
                    Me._cacheStore.Delete(Me.KnownCfis("NearPatcher"))
                    Me._cacheStore.Delete(Me.KnownCfis("UpdateInstructions"))
                    Me._cacheStore.Delete(Me.KnownCfis("UpdateVersion"))
                Catch ex As Exception
                    ' One retry after 100 ms. If the second attempt also throws, it is logged, the
                    ' current version is stored as the applied one, and start-up continues.
                    System.Threading.Thread.Sleep(100)
                    Try
                        Me._cacheStore.Delete(Me.KnownCfis("NearPatcher"))
                        Me._cacheStore.Delete(Me.KnownCfis("UpdateInstructions"))
                        Me._cacheStore.Delete(Me.KnownCfis("UpdateVersion"))
                    Catch ex2 As Exception
                        Me.Log($"Failed to remove stored update entries: {ex2.Message}")
                        ' Storing the running version makes the next start's _patchedFrom equal
                        ' the current version. Any instruction list left behind is then skipped by
                        ' the strictly-newer test.
                        Me._cacheStore.TrySave(Me.KnownCfis("UpdateVersion").Identifier, New Near.Core.Entities.UpdateVersion() With {.Version = Me._fileToRun?.FileVersion?.ToString()})
                    End Try

                End Try
            End If

            Me.ExtractDefaultAndExampleResources()


            'Create the Core which will handle the loading of systems
            Me._myCore = New DataCore()
            ' LoadSystems fills the user and application settings, the listeners, the profile
            ' manager and the style and resource managers. Everything below reads them, so this
            ' call has to stay ahead of the settings reads that follow.
            Me.LoadSystems()  'Load the current systems

            'Due to the implementation of the graph node type, loading the user settings, loads data tables and data table links.
            Me.ExtractDefaultTacticalMaps()  'Make sure the default tactical maps are in the root map folder

            ' From this point settings are available, so the updater's secondary-source check and
            ' PDB monitoring follow the user's choices.
            _patcher.CheckSecondarySource = _userSettings.CheckDevBuild

            If (_userSettings.RemovePdb) Then
                _patcher.RemovePdbFromMonitor()
            End If

            'Set the loggers enabled property
            _logger.LoggingEnabled = _userSettings.IsLoggingEnabled

            'Enable default language or selected language
            Me.ChooseLanguage()

            'Initialize rendering so that corrisponding systems can register for rendering updates
            Me.Renderer = New RadarRenderer(_myCore, _userSettings, Me.RadarCanvas, _listeners, _logger)

            'Initialize the Name resolver and killmail resolver
            Me.NameResolver = New Near.Models.NameResolver()
            Me.KillmailResolver = New Near.Models.KillmailResolver()

            'Initialize the various manager objects
            Me.TacticalMapMngr = New Near.Models.TacticalMap.TacticalMap(_myCore, _userSettings, _logger, Me.NameResolver, Me.KillmailResolver) 'needs to be initialized before intelmngr for tactical intel to register correctly
            Me.IntelMngr = New IntelManager(_myCore, _userSettings, _renderer, _tacticalMap, _stProfileMngr, _logger) ' Intel manager needs to be initialized before game log and chat log mngr.
            ' The tactical map is constructed before the intel manager but needs it, so it
            ' receives the intel manager and this NearManager through Initialize afterwards.
            Me._tacticalMap.Initialize(_intelMngr, Me)
            ' Raised before the game log, chat log and database managers exist, so handlers get a
            ' tactical map whose other collaborators are not yet built.
            RaiseEvent TacticalMapLoaded(Me, Me._tacticalMap)

            ' Takes _audio before AudioMngr is created further down. The audio manager is handed
            ' over again later through Initialize.
            Me.GameLogsMngr = New GameLogManager(_myCore, _userSettings, _audio, _logger)
            ' Takes the intel and game log managers, so it has to come after both.
            Me.ChatLogs = New ChatLogsManager(_myCore, _userSettings, _listeners, _intelMngr, _gameLogsMngr, _logger)

            'Initialize the Database/Knowledge manager to load in the known names
            Me.NigSystem = New Nigs(_myCore, _userSettings, _intelMngr, _renderer, _tacticalMap, KnownCfis("Database"), KnownCfis("DatabaseLog"), NameResolver, KillmailResolver, _logger)

            'Load in the known users list that was saved while closing.
            Dim appNames As Near.Core.Entities.NigsEntities.KnownNamesList = Nothing
            ' A missing entry is only logged. appNames then stays Nothing, and the
            ' null-conditional below passes Nothing to Initialize.
            If Not Me._cacheStore.TryLoad(Me.KnownCfis("KnownNames").Identifier, appNames) Then
                Me.Log("Failed to load KnownNames!")
            End If
            ' Nigs is initialised only after the intel manager, renderer and tactical map it was
            ' built with exist.
            Me._nigs.Initialize(appNames?.KnownNames)
            ' The chat log manager was created before Nigs existed, so it gets the instance here.
            Me._chatLogs.SetNis(Me._nigs)

            ' The intel manager likewise receives Nigs only now, after its constructor ran without
            ' it.
            Me._intelMngr.Initialize(Me._nigs)

            ' Receives _logout, so a LogOut instruction from the update pass reaches the listener
            ' manager here.
            Me._listeners.Initialize(Me._applicationSettings, Me._logger, Me._logout)
            Me.AudioMngr = New AudioManager()
            ' The audio manager gets this NearManager itself as one of its arguments, next to the
            ' core, settings and logger.
            Me._audio.Initialize(Me._myCore, Me._userSettings, Me._applicationSettings, Me, Me._logger)
            Me._gameLogsMngr.Initialize(Me._audio)






            Me.Server = New ServerStatusInfo(True)


            'Little bit of logic
            Dim listenerNames As String = String.Empty
            ' Builds a query-string fragment of listener character names separated by semicolons,
            ' with no trailing separator. Example: listeners A and B give "&listeners=A;B", a
            ' single listener A gives "&listeners=A", and no listeners leave the string empty.
            For i = 0 To _listeners.Listeners.Count() - 1
                If (i = 0) Then
                    listenerNames = "&listeners="
                End If

                If (i = Me._listeners.Listeners.Count() - 1) Then
                    listenerNames &= Me._listeners.Listeners(i).CharacterName
                Else
                    listenerNames &= Me._listeners.Listeners(i).CharacterName & ";"
                End If
            Next
            ' The version sent is that of the first monitored file, so _filesToMonitor needs at
            ' least one entry.
            ValidationAndRegistrationManager = New RegistrationSystem(_appName, _filesToMonitor(0).FileVersion.ToString(), _baseValidationUrl, listenerNames)

            Me.CheckStartUpRegistry()

            _clipBoardMonitor = New Near.Models.ClipboardMonitor(trayHandle)
            ' A failed start is logged, and start-up still finishes.
            If Not _clipBoardMonitor.StartMonitoring Then
                Me.Log("Could not start clipboard monitor.")
            End If
        End Sub

        ''' <summary>
        ''' Saves all systems only when the user enabled SaveOnClose; otherwise this method writes
        ''' nothing and only shuts down subsystems.
        ''' </summary>
        Public Sub OnClosing()
            If _userSettings.SaveOnClose Then
                Me.SaveSystems()
                Me.Log("Saving settings on closing!")
            End If
            ' Expects InitializeSystems to have run, since _clipBoardMonitor is created there.
            If Not _clipBoardMonitor.StopMonitoring() Then
                Me.Log("Could not stop clipboard monitor.")
            End If
            Me._audio.OnClosing()
            Me._chatLogs.OnClosing()
            ' The logger is closed last, after this method's own Log calls.
            Me._logger.OnClosing()
        End Sub

        ''' <summary>
        ''' Each persisted object is read from the cache store under its KnownCfis entry. When the
        ''' read does not succeed, a new default instance is used instead, so a first run or a
        ''' missing entry starts from defaults.
        ''' </summary>
        Private Sub LoadSystems()

            If Not Me._cacheStore.TryLoad(KnownCfis("UserSettings").Identifier, Me.Settings) Then
                Me.Settings = New UserSettings()
            End If
            ' Raised as soon as settings exist, before the other objects are loaded.
            RaiseEvent UserSettingsLoaded(Me, _userSettings)

            ' App Settings.
            Me.Settings.CurrentNamesFilterStrCharacterName = String.Empty
            'Load the last save of the application settings
            If Not Me._cacheStore.TryLoad(KnownCfis("ApplicationSettings").Identifier, Me.AppSettings) Then
                Me.AppSettings = New ApplicationSettings()
            End If

            ' Reset on each load so that a True value saved earlier does not carry into this run.
            Me.AppSettings.ImageBeingAccessed = False

            'Loas the last save of the listeners
            If Not Me._cacheStore.TryLoad(KnownCfis("ListenerData").Identifier, Me.Listeners) Then
                ' The default instance gets the logger at construction. Either way the listener
                ' manager receives the logger again through Initialize in InitializeSystems.
                Me.Listeners = New ListenerManager(_logger)
            End If

            'Load the last save of the ship type profile manager
            If Not Me._cacheStore.TryLoad(KnownCfis("ShipTypeProfileManager").Identifier, Me.StProfileMngr) Then
                ' The default profile manager's folder is the application location joined with the
                ' profile root, using the configured extension and type.
                Me.StProfileMngr = New ShipTypeProfileManager(_currentLocation + _stpRoot, _stpExt, _stpType)
            End If
            ' Runs for both the loaded and the new instance, passing the core and settings of this
            ' run.
            Me.StProfileMngr.Init(Me._myCore, Me._userSettings, Nothing)
            ' ApplicationStyleManager
            If Not Me._cacheStore.TryLoad(KnownCfis("ApplicationStyleManager").Identifier, Me.ApplicationStyleManager) Then
                ' A new application style manager starts from the default style and colour scheme
                ' names, with its styles folder under the application location.
                Me.ApplicationStyleManager = New Talmedor.Styling.GuiStyleManager(_defaultGuiStyleName, _defaultColorSchemeName, Me._currentLocation & _stylesRoot, Nothing)
            Else
                ' A loaded manager is reinitialised from its own saved style, its colour scheme
                ' (Nothing when none is set) and its style list.
                Me._applicationStyleManager.InitializeManager(Me._applicationStyleManager.CurrentGuiStyle.Name, Me._applicationStyleManager.CurrentColorScheme?.Name, Me._applicationStyleManager.ApplicationGuiStyles)
            End If
            'RadarStyleManager
            If Not Me._cacheStore.TryLoad(KnownCfis("RadarStyleManager").Identifier, Me.RadarStyleManager) Then
                Dim tmpRadarGuiStyles As New List(Of Talmedor.Styling.GuiStyle)


                ' The default radar style list holds one control set, built from the packed
                ' Radar.xaml page.
                Dim tmpRadarGuiStyle As New Talmedor.Styling.GuiStyle(New Talmedor.Styling.ResourceFile("/Resources/Themes/ControlSet/Radar.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ControlStyleSet))
                tmpRadarGuiStyles.Add(tmpRadarGuiStyle)
                Me.RadarStyleManager = New Talmedor.Styling.GuiStyleManager(_defaultRadarGuiStyleName, Me._defaultRadarColorSchemeName, Me._currentLocation & _stylesRoot, tmpRadarGuiStyles)
            Else
                ' A loaded radar manager keeps its saved style but is given the default radar
                ' colour scheme name.
                Me._radarStyleManager.InitializeManager(Me._radarStyleManager.CurrentGuiStyle.Name, Me._defaultRadarColorSchemeName, Me._radarStyleManager.ApplicationGuiStyles)
            End If

            'RadarStateResourceManager
            If Not Me._cacheStore.TryLoad(KnownCfis("RadarStateResourceManager").Identifier, Me.RadarStateResourceManager) Then
                Dim tmpRadarStateResources As List(Of Talmedor.Styling.ResourceFile) = New List(Of Talmedor.Styling.ResourceFile)

                ' Five built-in radar colour schemes make up the default list. The loader starts
                ' on the default radar scheme name, with its folder under the intel states root.
                tmpRadarStateResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Themes/ColorSchemes/Radar - Gallente.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))
                tmpRadarStateResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Themes/ColorSchemes/Radar - Green.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))
                tmpRadarStateResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Themes/ColorSchemes/Radar - DarkSky.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))
                tmpRadarStateResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Themes/ColorSchemes/Radar - Caldari.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))
                tmpRadarStateResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Themes/ColorSchemes/Radar - Nyx's Purple.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))

                Me.RadarStateResourceManager = New Talmedor.Styling.DynamicResourceLoader(_defaultRadarColorSchemeName, Me._currentLocation & _intelStatesRoot, tmpRadarStateResources)
            Else
                ' A loaded loader is reinitialised with its saved current resource and its
                ' resource list.
                Me._radarStateResourceManager.InitializeLoader(Me._radarStateResourceManager.CurrentResource.Name, Me._radarStateResourceManager.ApplicationResources)
            End If

            'LanguageResourceManager
            If Not Me._cacheStore.TryLoad(KnownCfis("LanguageResourceManager").Identifier, Me.LanguageResourceManager) Then
                Dim tmpLanguageResources As List(Of Talmedor.Styling.ResourceFile) = New List(Of Talmedor.Styling.ResourceFile)
                ' Three built-in language dictionaries are listed for the default loader, which
                ' starts on the default language.
                tmpLanguageResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Languages/en-US.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))
                tmpLanguageResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Languages/nl-NL.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))
                tmpLanguageResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Languages/zh-CN.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))
                Me.LanguageResourceManager = New Talmedor.Styling.DynamicResourceLoader(_defaultLanguage, Me._currentLocation & _languagesRoot, tmpLanguageResources)
            Else
                Me._languageResourceManager.InitializeLoader(Me._languageResourceManager.CurrentResource.Name, Me._languageResourceManager.ApplicationResources)
            End If
            ' SwitchResource runs only when the user's language differs from the loader's default,
            ' so the dictionary already in place is not loaded again.
            If Me._languageResourceManager.DefaultResourceName = Me._userSettings.CurrentLanguage Then
                ' No need to switch resource at start up as the desired starting resource is already set as the default resource.
            Else
                ' The user wants to start up with a different language, switch dictionary.
                Me._languageResourceManager.SwitchResource(Me._userSettings.CurrentLanguage)
            End If

            ' This fallback builds a loader with the English and Dutch dictionaries only.
            If Me._languageResourceManager Is Nothing Then
                ' If everything went wrong, set en as default dictionary
                Dim tmpLanguageResources As List(Of Talmedor.Styling.ResourceFile) = New List(Of Talmedor.Styling.ResourceFile)
                tmpLanguageResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Languages/en-US.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))
                tmpLanguageResources.Add(New Talmedor.Styling.ResourceFile("/Resources/Languages/nl-NL.xaml", Talmedor.Styling.Enums.ResourceFileTypes.Page, Talmedor.Styling.Enums.ResourceTypes.ColorScheme))
                Me.LanguageResourceManager = New Talmedor.Styling.DynamicResourceLoader(_defaultLanguage, Me._currentLocation & _languagesRoot, tmpLanguageResources)
            End If
        End Sub

        ''' <summary>
        ''' Writes only the listener data, not the rest of SaveSystems. The log text ties this call
        ''' to a listener's authorization change.
        ''' </summary>
        Public Sub SaveListenerData()
            Me._cacheStore.TrySave(Me.KnownCfis("ListenerData").Identifier, Me._listeners)
            Me.Log("ListenerData saved as part of an authorization status change for a listener.")
        End Sub

        ''' <summary>
        ''' Writes each object back under the same KnownCfis key it is read from: LoadSystems reads
        ''' most of them, and InitializeSystems reads KnownNames. The results of TrySave are not
        ''' checked here.
        ''' </summary>
        Public Sub SaveSystems()

            'Save the user settings
            Me.Settings.CurrentNamesFilterStrCharacterName = String.Empty
            ' The character-name filter is cleared just before this save, as it also is on load,
            ' so an empty value is what gets stored.
            Me._cacheStore.TrySave(Me.KnownCfis("UserSettings").Identifier, Me._userSettings)

            'Save the application settings
            Me._cacheStore.TrySave(Me.KnownCfis("ApplicationSettings").Identifier, Me._applicationSettings)

            'Save the listeners
            Me._cacheStore.TrySave(Me.KnownCfis("ListenerData").Identifier, Me._listeners)

            'Save the ship type profile manager
            Me._cacheStore.TrySave(Me.KnownCfis("ShipTypeProfileManager").Identifier, Me._stProfileMngr)

            'ApplicationStyleManager
            Me._cacheStore.TrySave(Me.KnownCfis("ApplicationStyleManager").Identifier, Me._applicationStyleManager)

            'RadarStyleManager
            Me._cacheStore.TrySave(Me.KnownCfis("RadarStyleManager").Identifier, Me._radarStyleManager)

            'RadarStateResourceManager
            Me._cacheStore.TrySave(Me.KnownCfis("RadarStateResourceManager").Identifier, Me._radarStateResourceManager)

            'LanguageResourceManager
            Me._cacheStore.TrySave(Me.KnownCfis("LanguageResourceManager").Identifier, Me._languageResourceManager)

            ' Copies the current known names into a list wrapper, the same type InitializeSystems
            ' loads back and passes to Nigs.
            Dim appNames As New Near.Core.Entities.NigsEntities.KnownNamesList With {.KnownNames = Me._nigs.KnownNames.ToList()}
            Me._cacheStore.TrySave(Me.KnownCfis("KnownNames").Identifier, appNames)

            ' Raised after all writes have been attempted, with Nothing as the event arguments.
            RaiseEvent SubSystemsSaved(Me, Nothing)
        End Sub

#End Region

#Region "Event handlers and threading of events for dispatcher objects"

        ''' <summary>
        ''' Core data-table events may arrive off the UI thread. BeginInvoke posts the re-raise to
        ''' the WPF dispatcher and returns without waiting, so subscribers run on the UI thread.
        ''' Application.Current must be set when this runs.
        ''' </summary>
        Private Sub _myCore_DataTableRead(sender As Object, e As DataTableReadEventArgs) Handles _myCore.DataTableRead

            Dim del As New DataTableReadDelegate(AddressOf OnDataTableRead)

            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})


        End Sub

        ''' <summary>
        ''' Runs on the dispatcher thread and raises this class's event with the original sender and
        ''' arguments.
        ''' </summary>
        Private Sub OnDataTableRead(sender As Object, e As DataTableReadEventArgs)

            RaiseEvent DataTableRead(sender, e)

        End Sub


        ''' <summary>
        ''' Uses the same dispatcher hand-off as DataTableRead, here for link events.
        ''' </summary>
        Private Sub _myCore_DataTableLink(sender As Object, e As DataTableLinkEventArgs) Handles _myCore.DataTableLink

            Dim del As New DataTableLinkDelegate(AddressOf OnDataTableLink)

            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})

        End Sub

        Private Sub OnDataTableLink(sender As Object, e As DataTableLinkEventArgs)

            RaiseEvent DataTableLink(sender, e)

        End Sub

#End Region

        Private Sub _lohCompactionTimer_Tick(sender As Object, e As EventArgs) Handles _lohCompactionTimer.Tick

            If _userSettings.UseLohCompaction Then
            End If

        End Sub

        ''' <summary>
        ''' Listener events follow the same pattern: post to the dispatcher, then raise again from
        ''' the matching On method.
        ''' </summary>
        Private Sub _listeners_NameValidationStarted(sender As Object, e As NameValidationEventArgs) Handles _listeners.NameValidationStarted

            Dim del As New NameValidationDelegate(AddressOf OnNameValidationStarted)

            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})

        End Sub

        Private Sub _listeners_NameValidationEnded(sender As Object, e As NameValidationEventArgs) Handles _listeners.NameValidationEnded

            Dim del As New NameValidationDelegate(AddressOf OnNameValidationEnded)

            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})

        End Sub

        Private Sub OnNameValidationStarted(sender As Object, e As NameValidationEventArgs)

            RaiseEvent NameValidationStarted(sender, e)

        End Sub

        Private Sub OnNameValidationEnded(sender As Object, e As NameValidationEventArgs)

            RaiseEvent NameValidationEnded(sender, e)

        End Sub

        Private Sub _listeners_DuplicateListener(sender As Object, e As Listener) Handles _listeners.DuplicateListener
            ' A lambda takes the place of the typed delegate used elsewhere; it is still an
            ' asynchronous post to the dispatcher.
            Application.Current.Dispatcher.BeginInvoke(Sub() OnDuplicateListener(sender, e))
        End Sub

        Private Sub OnDuplicateListener(sender As Object, e As Listener)
            RaiseEvent DuplicateListener(sender, e)
        End Sub

        ''' <summary>
        ''' Listener-info retrieval events are marshalled the same way, so the UI sees them on its
        ''' own thread and in the order they were posted.
        ''' </summary>
        Private Sub _listeners_ListenerInfoRetrieved(sender As Object, e As GetListenerInfoEventArgs) Handles _listeners.ListenerInfoRetrieved

            Dim del As New ListenerInfoDelegate(AddressOf OnListenerInfoRetrieved)

            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})

        End Sub

        Private Sub _listeners_RetrieveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs) Handles _listeners.RetrieveListenerInfoEnded

            Dim del As New ListenerInfoDelegate(AddressOf OnRetrieveListenerInfoEnded)

            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})

        End Sub

        Private Sub _listeners_RetrieveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs) Handles _listeners.RetrieveListenerInfoStarted

            Dim del As New ListenerInfoDelegate(AddressOf OnRetrieveListenerInfoStarted)

            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})

        End Sub

        Private Sub OnListenerInfoRetrieved(sender As Object, e As GetListenerInfoEventArgs)
            RaiseEvent ListenerInfoRetrieved(sender, e)
        End Sub

        Private Sub OnRetrieveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs)
            RaiseEvent RetrieveListenerInfoStarted(sender, e)
        End Sub

        Private Sub OnRetrieveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs)
            RaiseEvent RetrieveListenerInfoEnded(sender, e)
        End Sub

        '###############################################################################################################################################################################################################################################################################################
        Private Sub _listeners_UpdateActiveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs) Handles _listeners.UpdateActiveListenerInfoStarted

            ' Active-listener update events also go through the dispatcher before being raised
            ' again.
            Dim del As New ListenerInfoDelegate(AddressOf OnUpdateActiveListenerInfoStarted)

            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})

        End Sub

        Private Sub OnUpdateActiveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs)
            RaiseEvent UpdateActiveListenerInfoStarted(sender, e)
        End Sub
        '##################################################################################################################################################################################################################################################################################################

        Private Sub _listeners_UpdateActiveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs) Handles _listeners.UpdateActiveListenerInfoEnded

            Dim del As New ListenerInfoDelegate(AddressOf OnUpdateActiveListenerInfoEnded)

            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})

        End Sub

        Private Sub OnUpdateActiveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs)
            RaiseEvent UpdateActiveListenerInfoEnded(sender, e)
        End Sub

        ''' <summary>
        ''' Chat log search events pass through the dispatcher in the same way, so UI subscribers
        ''' can update bound controls directly.
        ''' </summary>
        Private Sub _chatLogs_LogSearchComplete(ByVal sender As Object, ByVal e As LogSearchEventArgs) Handles _chatLogs.LogSearchComplete
            Dim del As New LogSearchDelegate(AddressOf OnLogSearchComplete)
            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})
        End Sub
        Private Sub OnLogSearchComplete(sender As Object, e As LogSearchEventArgs)
            RaiseEvent LogSearchComplete(sender, e)
        End Sub

        Private Sub _chatLogs_LogSearchStart(ByVal sender As Object, ByVal e As LogSearchEventArgs) Handles _chatLogs.LogSearchStart
            Dim del As New LogSearchDelegate(AddressOf OnLogSearchStart)
            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})
        End Sub
        Private Sub OnLogSearchStart(sender As Object, e As LogSearchEventArgs)
            RaiseEvent LogSearchStart(sender, e)
        End Sub

        Private Sub _chatLogs_LogSearchCancelled(ByVal sender As Object, ByVal e As LogSearchEventArgs) Handles _chatLogs.LogSearchCancelled
            Dim del As New LogSearchDelegate(AddressOf OnLogSearchCancelled)
            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})
        End Sub
        Private Sub OnLogSearchCancelled(sender As Object, e As LogSearchEventArgs)
            RaiseEvent LogSearchCancelled(sender, e)
        End Sub

        ''' <summary>
        ''' Log analysis events use the same hand-off: the LogAnalysisDelegate wraps the On method,
        ''' and the dispatcher invokes it with the original sender and arguments.
        ''' </summary>
        Private Sub _chatLogs_LogAnalysisStart(ByVal sender As Object, ByVal e As LogAnalysisEventArgs) Handles _chatLogs.LogAnalysisStart
            Dim del As New LogAnalysisDelegate(AddressOf OnLogAnalysisStart)
            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})
        End Sub
        Private Sub OnLogAnalysisStart(sender As Object, e As LogAnalysisEventArgs)
            RaiseEvent LogAnalysisStart(sender, e)
        End Sub

        Private Sub _chatLogs_LogAnalysisComplete(ByVal sender As Object, ByVal e As LogAnalysisEventArgs) Handles _chatLogs.LogAnalysisComplete
            Dim del As New LogAnalysisDelegate(AddressOf OnLogAnalysisComplete)
            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})
        End Sub
        Private Sub OnLogAnalysisComplete(sender As Object, e As LogAnalysisEventArgs)
            RaiseEvent LogAnalysisComplete(sender, e)
        End Sub

        Private Sub _chatLogs_LogAnalyzed(ByVal sender As Object, ByVal e As LogAnalysisEventArgs) Handles _chatLogs.LogAnalyzed
            Dim del As New LogAnalysisDelegate(AddressOf OnLogAnalyzed)
            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})
        End Sub
        Private Sub OnLogAnalyzed(sender As Object, e As LogAnalysisEventArgs)
            RaiseEvent LogAnalyzed(sender, e)
        End Sub

        Private Sub _chatLogs_LogAnalysisInitialization(ByVal sender As Object, ByVal e As LogAnalysisEventArgs) Handles _chatLogs.LogAnalysisInitialization
            Dim del As New LogAnalysisDelegate(AddressOf OnLogAnalysisInitialization)
            Application.Current.Dispatcher.BeginInvoke(del, New Object() {sender, e})
        End Sub
        Private Sub OnLogAnalysisInitialization(sender As Object, e As LogAnalysisEventArgs)
            RaiseEvent LogAnalysisInitialization(sender, e)
        End Sub

#Region "Public Methods"

        ''' <summary>
        ''' Stores the updater's instruction list together with the running file version. On the
        ''' next start, LoadUpdateInstructions reads that version as _patchedFrom, so only sets
        ''' newer than it are applied.
        ''' </summary>
        Public Sub SaveUpdateInstructions()
            Me._cacheStore.TrySave(Me.KnownCfis("UpdateInstructions").Identifier, Me._patcher.UpdateInstructions)
            Me._cacheStore.TrySave(Me.KnownCfis("UpdateVersion").Identifier, New Near.Core.Entities.UpdateVersion() With {.Version = Me._fileToRun?.FileVersion?.ToString()})
        End Sub

        Private Function LoadUpdateInstructions() As Boolean
            Dim lastUpdate As Near.Core.Entities.UpdateVersion = Nothing

            If Me._cacheStore.TryLoad(Me.KnownCfis("UpdateVersion").Identifier, lastUpdate) Then
                If Not Version.TryParse(lastUpdate.Version, Me._patchedFrom) Then
                    Me._patchedFrom = Me._fileToRun.FileVersion
                End If
            Else
                Me._patchedFrom = Me._fileToRun.FileVersion
            End If

            Return Me._cacheStore.TryLoad(Me.KnownCfis("UpdateInstructions").Identifier, Me._patcher.UpdateInstructions)
        End Function

#End Region

    End Class

End Namespace
