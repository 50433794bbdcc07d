' Drives the settings window. Button and key handlers forward user actions to the shared
' NearManager and its subsystems, and handlers for the manager's events write progress and outcome
' text into the window's status areas. Each status area has its own DispatcherTimer: a start event
' stops that timer and shows the area, an end event starts it, and its Tick stops it and hides the
' area a few seconds later. Texts come from application resources, with English fallbacks when a
' key is missing. Closing only hides the window unless CloseWindow is set, and active-listener
' updates wait until the data core has finished loading.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports System.Windows.Threading
Imports Near.Core
Imports Near.Core.Entities
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.ProfileEntities
Imports Near.Models
Imports Talmedor.Util
Imports Talmedor.Util.Commands
Imports Talmedor.Deployment.EventArguments
Imports Near.Core.Entities.KillBoardEntities

''' <summary>
''' Interaction logic for SettingsWindow.xaml
''' </summary>
Public Class SettingsWindow
    Inherits Window

#Region "Constructors/Fields..."

    ''' <summary>
    ''' Every handler below uses this manager. WithEvents lets the Handles clauses subscribe to its
    ''' events, and assigning it in the constructor is what attaches them.
    ''' </summary>
    Private WithEvents _nearManager As NearManager

    ''' <summary>
    ''' The manager must be supplied here, because every handler dereferences it without a null
    ''' check.
    ''' </summary>
    Public Sub New(nearManager As NearManager)
        ' This call is required by the designer.
        InitializeComponent()

        _nearManager = nearManager
    End Sub

    ''' <summary>
    ''' Current directory in which the program is located where the
    ''' application starts
    ''' </summary>
    Private ReadOnly _currentLocation As String = System.Reflection.Assembly.GetExecutingAssembly.Location _
        .Substring(0, System.Reflection.Assembly.GetExecutingAssembly _
                       .Location.LastIndexOf("\", StringComparison.CurrentCulture))

    ''' <summary>
    ''' Must be True for Closing to let the window actually close. While it is False, a close is
    ''' turned into a hide and WindowTrayed is raised.
    ''' </summary>
    Property CloseWindow As Boolean
    ''' <summary>
    ''' Both commands are created together with the window. LogOutCommand expects the listener to
    ''' log out as its command parameter.
    ''' </summary>
    Property LogOutCommand As New VoidRelayCommand(AddressOf LogOutCommand_Execute)
    Property AuthorizeCommand As New VoidRelayCommand(AddressOf AuthorizeCommand_Execute)
    ''' <summary>
    ''' AuthorizeCommand_Execute builds the authorize URL from these five constants. The callback
    ''' uses a custom URI scheme, and that method checks and repairs a registry entry before it
    ''' sends the user to the login page.
    ''' </summary>
    Private Const _auth As String = "https://login.eveonline.com/oauth/authorize/"
    Private Const _clientId As String = "YOUR_EVE_SSO_CLIENT_ID"
    Private Const _callbackUrl As String = "eveauth-near://callback"
    ''' <summary>
    ''' The scopes are separated by spaces and go into the URL exactly as written here.
    ''' </summary>
    Private Const _scopes As String = "esi-location.read_location.v1 esi-universe.read_structures.v1 esi-ui.write_waypoint.v1 esi-location.read_online.v1"
    Private Const _responseType As String = "code"

    ''' <summary>
    ''' TryCast makes a null or non-Listener parameter do nothing. After a log-out,
    ''' ListenerAuthorizationStatusChanged is raised with no event data.
    ''' </summary>
    Private Sub LogOutCommand_Execute(p As Object)
        Dim selectedListener = TryCast(p, Listener)
        If Not selectedListener Is Nothing
            selectedListener.LogOut()
            RaiseEvent ListenerAuthorizationStatusChanged(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs two guarded stages before the browser opens: first the registry entry must exist, then
    ''' it must point to the current path. At each stage, if the entry is wrong and the process
    ''' lacks registry access, a message asks for a restart with admin rights and the method
    ''' returns. Otherwise the entry is created or repaired. The authorize URL is opened only when
    ''' both stages pass.
    ''' </summary>
    Private Sub AuthorizeCommand_Execute()
        Dim message As String
        Dim caption As String
        ' Both conditions must hold to stop here. A missing entry with registry access falls
        ' through and is created below.
        If RegistryHelper.EveAuthExists() = False AndAlso RegistryHelper.HasAccessToRegistry() = False
            Try
                ' FindResource throws when the key is not found, so the catch supplies the English
                ' message and caption instead.
                message = CType(Application.Current.FindResource("St_Auth1"), String)
                caption = CType(Application.Current.FindResource("St_Auth1_Title"), String)
            Catch ex As Exception
                message = "N.E.A.R. 2 needs to make a change to the registry. This is only necessary on the first authorization attempt or when the location of N.E.A.R. 2 changes. Please restart N.E.A.R. 2 with admin rights."
                caption = "Admin rights needed!"
            End Try
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' This line is reached with a missing entry only when registry access exists, so
        ' CreateEveAuth runs only when it can write.
        If RegistryHelper.EveAuthExists() = False
            RegistryHelper.CreateEveAuth()
        End If
        ' This check runs after a possible CreateEveAuth, so an entry created just above is also
        ' tested for its path.
        If RegistryHelper.EveAuthCorrectPath() = False AndAlso RegistryHelper.HasAccessToRegistry() = False
            Try
                message = CType(Application.Current.FindResource("St_Auth2"), String)
                caption = CType(Application.Current.FindResource("St_Auth1_Title"), String)
            Catch ex As Exception
                message = "N.E.A.R. 2 needs to fix the registry because the location of N.E.A.R. 2 has changed. Please restart N.E.A.R. 2 with admin rights."
                caption = "Admin rights needed!"
            End Try
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If
        ' As with creation, this line is reached with a wrong path only when the registry is
        ' writable.
        If RegistryHelper.EveAuthCorrectPath() = False
            RegistryHelper.FixEveAuth()
        End If


        ' The URL is the authorize address followed by ?, then response_type, redirect_uri,
        ' client_id and scope, joined by &.
        Dim authUrl As String = $"{_auth}?response_type={_responseType}&redirect_uri={_callbackUrl}&client_id={_clientId}&scope={_scopes}"
        ' Starting a URL string hands it to the shell, which opens the default browser. The login
        ' result does not come back to this method, which returns nothing.
        System.Diagnostics.Process.Start(authUrl)

    End Sub

    ''' <summary>
    ''' CloseApplication is raised after the patcher starts. WindowTrayed is raised when a close
    ''' becomes a hide. SaveSettings is raised by both save buttons.
    ''' </summary>
    Public Event CloseApplication(sender As Object, e As EventArgs)
    Public Event WindowTrayed(sender As Object, e As EventArgs)
    Public Event SaveSettings(sender As Object, e As EventArgs)
    Public Event ListenerAuthorizationStatusChanged(sender As Object, e As EventArgs)

#End Region


#Region "Window State Property..."
    Private Sub SettingsWindow_SourceInitialized(sender As System.Object, e As System.EventArgs) _
    Handles MyBase.SourceInitialized
    End Sub

    ''' <summary>
    ''' The window state is saved after the close decision. When the close becomes a hide, the
    ''' stored Visibility is therefore Hidden, not Visible.
    ''' </summary>
    Private Sub SettingsWindow_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) _
        Handles MyBase.Closing
        ' Cancelling keeps the window object alive, so the same instance can be shown again later.
        If Not CloseWindow Then
            e.Cancel = True
            Visibility = Visibility.Hidden
            RaiseEvent WindowTrayed(Me, Nothing)
        End If


        ' ScreenLocation is the client-area origin converted to screen pixels. RelativeLocation
        ' holds Left and Top in device-independent units. Both values are kept in the snapshot.
        _nearManager.AppSettings.SettingsWindowState = New Talmedor.Display.WindowStateInfo With _
                {
                    .Maximized = (WindowState = WindowState.Maximized),
                    .Visibility = Visibility,
                    .RelativeLocation = New Point(Left, Top),
                    .ScreenLocation = PointToScreen(New Point(0, 0)),
                    .Size = New Size(Width, Height)
                }
    End Sub

    ''' <summary>
    ''' Takes the same snapshot as Closing, for callers that need the state stored without closing
    ''' the window.
    ''' </summary>
    Public Sub SaveWindowState()
        _nearManager.AppSettings.SettingsWindowState = New Talmedor.Display.WindowStateInfo With _
                {
                    .Maximized = (WindowState = WindowState.Maximized),
                    .Visibility = Visibility,
                    .RelativeLocation = New Point(Left, Top),
                    .ScreenLocation = PointToScreen(New Point(0, 0)),
                    .Size = New Size(Width, Height)
                }
    End Sub

#Region "Application Loading Notification..."

    ''' <summary>
    ''' Stays False until the data core reports completion and is never reset in this class.
    ''' Active-listener updates are skipped while it is False.
    ''' </summary>
    Private _loaded As Boolean
    ''' <summary>
    ''' Three seconds after loading completes, its Tick hides the loading status.
    ''' </summary>
    WithEvents _appLoadingTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 3)}

    ''' <summary>
    ''' Runs once per linked table. The bar is rescaled each time from the event's totals, so 4 of
    ''' 12 tables fills a third of it.
    ''' </summary>
    Private Sub _nearManager_DataTableLink(sender As Object, e As Essence.Core.DataTableLinkEventArgs) _
    Handles _nearManager.DataTableLink
        StatusProgressBar.Maximum = e.TotalTablesToLinkCount
        StatusProgressBar.Value = e.AllLinkTablesCount

        Dim txt As String
        '"Linking static data tables:"
        Try
            txt = CType(Application.Current.FindResource("Stx_DataCore1"), String)
        Catch ex As Exception
            txt = "Linking static data tables:"
        End Try
        ' Example text: "Linking static data tables: <table> 4 / 12...", with the table name taken
        ' from e.LinkTable.
        StatusTxtBl.Text = $"{txt} {e.LinkTable.ToString}" & $" {e.AllLinkTablesCount.ToString} / {e.TotalTablesToLinkCount.ToString}..."
    End Sub

    ''' <summary>
    ''' Only this read handler makes the bar and text visible. The link handler relies on them
    ''' already being shown.
    ''' </summary>
    Private Sub _nearManager_DataTableRead(sender As Object, e As Essence.Core.DataTableReadEventArgs) _
    Handles _nearManager.DataTableRead
        StatusProgressBar.Visibility = Windows.Visibility.Visible
        StatusTxtBl.Visibility = Windows.Visibility.Visible

        StatusProgressBar.Maximum = e.TotalTablesToReadCount
        StatusProgressBar.Value = e.AllReadTablesCount

        Dim txt As String
        '"Reading static data tables:"
        Try
            txt = CType(Application.Current.FindResource("Stx_DataCore2"), String)
        Catch ex As Exception
            txt = "Reading static data tables:"
        End Try
        ' Reads as, for example, "Reading static data tables: <table> 3 / 12...", while the bar
        ' follows the same two counts.
        StatusTxtBl.Text = $"{txt} {e.ReadTable.ToString}" & $" {e.AllReadTablesCount.ToString} / {e.TotalTablesToReadCount.ToString}..."
    End Sub

    ''' <summary>
    ''' Fills the bar, marks the data core as loaded, which allows active-listener updates, and
    ''' starts the three-second timer that clears the status area.
    ''' </summary>
    Private Sub _nearManager_ModifyDataCoreComplete(sender As Object, e As Essence.Core.ModifyDataCoreCompleteEventArgs) _
        Handles _nearManager.ModifyDataCoreComplete
        '"Loading of the datacore complete!"
        Dim txt As String
        Try
            txt = CType(Application.Current.FindResource("Stx_DataCore3"), String)
        Catch ex As Exception
            txt = "Loading of the datacore complete!"
        End Try
        'Loading of the datacore complete!
        StatusProgressBar.Value = StatusProgressBar.Maximum
        StatusTxtBl.Text = String.Format(txt)
        _loaded = True
        _appLoadingTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops first so the reset fires only once. The bar goes back to its minimum so the next load
    ''' starts from empty.
    ''' </summary>
    Private Sub _appLoadingTimer_Tick(sender As Object, e As EventArgs) Handles _appLoadingTimer.Tick
        _appLoadingTimer.Stop()
        StatusProgressBar.Value = StatusProgressBar.Minimum
        StatusProgressBar.Visibility = Windows.Visibility.Hidden
        StatusTxtBl.Text = String.Empty
        StatusTxtBl.Visibility = Windows.Visibility.Hidden
    End Sub

#End Region

#End Region

#Region "Listener GUI Notifications..."

    ''' <summary>
    ''' One-second timer whose Tick retries an active-listener update. It stops itself only after a
    ''' listener is active and loading is done.
    ''' </summary>
    Private WithEvents _updateActiveListenerQueue As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 1)}

    ''' <summary>
    ''' Skipped before the data core finishes loading. The update is started without being awaited.
    ''' </summary>
    Private Sub ActiveListenerComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles ActiveListenerComboBox.SelectionChanged
        If _nearManager.Listeners.ActiveListener IsNot Nothing AndAlso _loaded
            _nearManager.Listeners.UpdateActiveListenerInfoAsync()
        End If
    End Sub

    ''' <summary>
    ''' While either condition is false, the timer keeps ticking every second, so the update runs at
    ''' the first tick where both hold.
    ''' </summary>
    Private Sub _updateActiveListenerQueue_Tick(sender As Object, e As EventArgs) _
        Handles _updateActiveListenerQueue.Tick
        If _nearManager.Listeners.ActiveListener IsNot Nothing AndAlso _loaded
            _updateActiveListenerQueue.Stop()
            _nearManager.Listeners.UpdateActiveListenerInfoAsync()
        End If
    End Sub

    ''' <summary>
    ''' Shared by the name-validation, duplicate-listener and listener-info handlers. Each start
    ''' handler stops it, so a reset queued by an earlier message cannot hide the new one.
    ''' </summary>
    Private WithEvents _listenerGuiTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 5)}
    ''' <summary>
    ''' Resets the active-listener info area five seconds after its update ends.
    ''' </summary>
    Private WithEvents _listenerInfoGuiTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 5)}


    ''' <summary>
    ''' No per-name progress is reported while validating, so the bar runs indeterminate. The text
    ''' reads, for example, "Started validation for 3 name(s)...".
    ''' </summary>
    Private Sub _nearManager_NameValidationStarted(sender As Object, e As NameValidationEventArgs) _
        Handles _nearManager.NameValidationStarted
        _listenerGuiTimer.Stop()
        ListenerUpdateProgressBar.Visibility = Windows.Visibility.Visible
        ListenerUpdateProgressBar.IsIndeterminate = True
        ListenerUpdateTxtBl.Visibility = Windows.Visibility.Visible

        Dim txt1, txt2 As String

        '"Started validation for"
        '"name(s)..."
        Try
            txt1 = CType(Application.Current.FindResource("Stx_NameValidation1"), String)
            txt2 = CType(Application.Current.FindResource("Stx_NameValidation2"), String)
        Catch ex As Exception
            txt1 = "Started validation for"
            txt2 = "name(s)..."
        End Try
        ListenerUpdateTxtBl.Text = $"{txt1} {e.NamesCount} {txt2}"
    End Sub

    ''' <summary>
    ''' Example: 9 names with 7 valid and 1 duplicate gives "7 / 9 names are valid - 1 duplicates!".
    ''' The bar is filled and the five-second reset starts.
    ''' </summary>
    Private Sub _nearManager_NameValidationEnded(sender As Object, e As NameValidationEventArgs) _
        Handles _nearManager.NameValidationEnded
        ListenerUpdateProgressBar.IsIndeterminate = False
        ListenerUpdateProgressBar.Value = ListenerUpdateProgressBar.Maximum

        Dim txt1, txt2 As String
        '"names are valid -"
        '"duplicates!"
        Try
            txt1 = CType(Application.Current.FindResource("Stx_NameValidation3"), String)
            txt2 = CType(Application.Current.FindResource("Stx_NameValidation4"), String)
        Catch ex As Exception
            txt1 = "names are valid -"
            txt2 = "duplicates!"
        End Try
        ListenerUpdateTxtBl.Text = $"{e.ValidNamesCount} / {e.NamesCount} {txt1} {e.DuplicateNamesCount} {txt2}"
        _listenerGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' Puts the bar back into indeterminate mode, so the next run starts that way even when a
    ''' handler does not set it.
    ''' </summary>
    Private Sub _listenerGuiTimer_Tick(sender As Object, e As EventArgs) Handles _listenerGuiTimer.Tick
        _listenerGuiTimer.Stop()
        ListenerUpdateProgressBar.Visibility = Windows.Visibility.Hidden
        ListenerUpdateProgressBar.IsIndeterminate = True
        ListenerUpdateTxtBl.Visibility = Windows.Visibility.Hidden
        ListenerUpdateTxtBl.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Shows only the text, not the bar, and reuses the listener timer to clear it after five
    ''' seconds.
    ''' </summary>
    Private Sub _nearManager_DuplicateListener(sender As Object, e As Listener) _
            Handles _nearManager.DuplicateListener
        Dim txt As String
        '"Duplicate listener name:"
        Try
            txt = CType(Application.Current.FindResource("Stx_Listener1"), String)
        Catch ex As Exception
            txt = "Duplicate listener name:"
        End Try
        ListenerUpdateTxtBl.Visibility = Windows.Visibility.Visible
        ListenerUpdateTxtBl.Text = $"{txt} '{e.CharacterName}'..."
        _listenerGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops a pending reset before showing the bar, since a previous message may still be counting
    ''' down.
    ''' </summary>
    Private Sub _nearManager_RetrieveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs) _
            Handles _nearManager.RetrieveListenerInfoStarted
        _listenerGuiTimer.Stop()
        ListenerUpdateProgressBar.Visibility = Windows.Visibility.Visible
        ListenerUpdateProgressBar.IsIndeterminate = True
        Dim txt1, txt2 As String
        '"Retrieving public info for"
        '"listeners..."
        Try
            txt1 = CType(Application.Current.FindResource("Stx_Listener2"), String)
            txt2 = CType(Application.Current.FindResource("Stx_Listener3"), String)
        Catch ex As Exception
            txt1 = "Retrieving public info for"
            txt2 = "listeners..."
        End Try
        ListenerUpdateTxtBl.Visibility = Windows.Visibility.Visible
        ListenerUpdateTxtBl.Text = $"{txt1} {e.ListenerCount} {txt2}"
    End Sub

    ''' <summary>
    ''' Reuses the "Retrieving public info for" resource as the first half of the completion
    ''' message.
    ''' </summary>
    Private Sub _nearManager_RetrieveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs) _
            Handles _nearManager.RetrieveListenerInfoEnded
        ListenerUpdateProgressBar.IsIndeterminate = False
        ListenerUpdateProgressBar.Value = ListenerUpdateProgressBar.Maximum
        Dim txt1, txt2 As String
        '"Retrieving public info for"
        '"listeners complete!"
        Try
            txt1 = CType(Application.Current.FindResource("Stx_Listener2"), String)
            txt2 = CType(Application.Current.FindResource("Stx_Listener4"), String)
        Catch ex As Exception
            txt1 = "Retrieving public info for"
            txt2 = "listeners complete!"
        End Try
        ListenerUpdateTxtBl.Text = $"{txt1} {e.ListenerCount} {txt2}"
        _listenerGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' Switches the bar to determinate per listener: Maximum is the listener count and Value is the
    ''' number retrieved so far, so 3 of 10 shows 30 percent. The text names the listener just
    ''' processed, so CurrentListener must be set.
    ''' </summary>
    Private Sub _nearManager_ListenerInfoRetrieved(sender As Object, e As GetListenerInfoEventArgs) _
            Handles _nearManager.ListenerInfoRetrieved
        ListenerUpdateProgressBar.IsIndeterminate = False
        ListenerUpdateProgressBar.Maximum = e.ListenerCount
        ListenerUpdateProgressBar.Value = e.RetrievedInfoCount
        Dim txt1 As String
        '"Retrieving public info for"
        Try
            txt1 = CType(Application.Current.FindResource("Stx_Listener2"), String)
        Catch ex As Exception
            txt1 = "Retrieving public info for"
        End Try
        ListenerUpdateTxtBl.Text = $"{txt1} '{e.CurrentListener.CharacterName}'!"
    End Sub

    ''' <summary>
    ''' Clears only the active-listener info area, which has its own bar, text and timer.
    ''' </summary>
    Private Sub _listenerInfoGuiTimer_Tick(sender As Object, e As EventArgs) Handles _listenerInfoGuiTimer.Tick
        _listenerInfoGuiTimer.Stop()
        ListenerInfoProgressBar.Visibility = Windows.Visibility.Hidden
        ListenerInfoProgressBar.IsIndeterminate = True
        ListenerInfoStatusTextBl.Visibility = Windows.Visibility.Hidden
        ListenerInfoStatusTextBl.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Uses its own bar, text and timer, so it can run alongside the listener-list messages without
    ''' one hiding the other.
    ''' </summary>
    Private Sub _nearManager_UpdateActiveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs) _
            Handles _nearManager.UpdateActiveListenerInfoStarted
        _listenerInfoGuiTimer.Stop()
        ListenerInfoProgressBar.Visibility = Windows.Visibility.Visible
        ListenerInfoProgressBar.IsIndeterminate = True
        ListenerInfoStatusTextBl.Visibility = Windows.Visibility.Visible
        Dim txt As String
        '"Updating active listener's public info..."
        Try
            txt = CType(Application.Current.FindResource("Stx_Listener5"), String)
        Catch ex As Exception
            txt = "Updating active listener's public info..."
        End Try
        ListenerInfoStatusTextBl.Text = String.Format(txt)
    End Sub

    Private Sub _nearManager_UpdateActiveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs) _
            Handles _nearManager.UpdateActiveListenerInfoEnded
        ListenerInfoProgressBar.IsIndeterminate = False
        ListenerInfoProgressBar.Value = ListenerInfoProgressBar.Maximum
        Dim txt As String
        '"Updating of the active listener's public info complete!"
        Try
            txt = CType(Application.Current.FindResource("Stx_Listener6"), String)
        Catch ex As Exception
            txt = "Updating of the active listener's public info complete!"
        End Try
        ListenerInfoStatusTextBl.Text = txt
        _listenerInfoGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' The text is taken and cleared before the await, and the box stays disabled until the call
    ''' completes, so the input cannot change mid-run. The whole text is passed on as one string.
    ''' </summary>
    Private Async Sub AddListenerButton_Click(sender As Object, e As RoutedEventArgs) Handles AddListenerButton.Click
        Dim names As String = ListenerNameTextBox.Text
        ListenerNameTextBox.Text = String.Empty
        ListenerNameTextBox.IsEnabled = False
        Await _nearManager.Listeners.AddAndValidateListenersAsync(names)
        ListenerNameTextBox.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Only awaits the analysis. The status area is driven by the manager's LogAnalysis events, not
    ''' by this handler.
    ''' </summary>
    Private Async Sub AnalyzeChatLogsButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles AnalyzeChatLogsButton.Click
        Await _nearManager.ChatLogs.AnalyzeChatLogsAsync()
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only where markup attaches it. The row's Listener comes
    ''' from the button's DataContext and the channel TextBox from its CommandParameter. The box is
    ''' cleared before the channel is added.
    ''' </summary>
    Private Sub AddChannelButton_Click(sender As Object, e As RoutedEventArgs)
        If Not e.OriginalSource Is Nothing Then
            Dim btn As Button = CType(e.OriginalSource, Button)
            Dim rowListener As Listener = CType(btn.DataContext, Listener)
            Dim channelTextBox As TextBox = CType(btn.CommandParameter, TextBox)
            If rowListener IsNot Nothing AndAlso Not channelTextBox Is Nothing Then
                Dim channelName As String = channelTextBox.Text
                channelTextBox.Text = String.Empty
                _nearManager.Listeners.AddChannelToListener(channelName, rowListener)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only where markup attaches it. Selected logs are copied
    ''' into a list first because removing them can change SelectedItems while it is being
    ''' enumerated. The owner is looked up once, from the first log's owner name, and used for every
    ''' selected log.
    ''' </summary>
    Private Sub DataGrid_KeyDown(sender As Object, e As KeyEventArgs)
        If Not e Is Nothing Then
            If e.Key = Key.Delete Then
                Dim grid As DataGrid = CType(sender, DataGrid)
                If Not grid.SelectedItems Is Nothing Then
                    Dim logOwner As Listener = Nothing
                    Dim logs As New List(Of ChannelLogFileInfo)
                    For Each item In grid.SelectedItems
                        logs.Add(CType(item, ChannelLogFileInfo))
                    Next
                    For Each log In logs
                        If logOwner Is Nothing Then
                            logOwner = _nearManager.Listeners.FindListener(log.Owner.CharacterName)
                        End If
                        logOwner.RemoveLog(log)
                    Next
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks up from the clicked element to the nearest DataGrid to tell whether the click landed
    ''' in the listener grid itself or in a grid nested inside one of its rows.
    ''' </summary>
    Private Sub ListenerDataGrid_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) _
Handles ListenerDataGrid.PreviewMouseUp
        Dim element As DependencyObject = CType(e.OriginalSource, DependencyObject)
        ' GetParent returns Nothing at the root, which ends the walk when no DataGrid encloses the
        ' element.
        While (Not TypeOf element Is DataGrid) AndAlso Not element Is Nothing
            element = VisualTreeHelper.GetParent(element)
        End While

        If Not element Is Nothing Then
            Dim grid As DataGrid = CType(element, DataGrid)
            If grid.Name = "ListenerDataGrid" Then

                ' A click in the Chat Channels column clears the listener row selection, and
                ' clicks in other columns keep it. The header is matched by its text, so it must
                ' stay exactly "Chat Channels".
                If grid.CurrentColumn IsNot Nothing AndAlso Not grid.CurrentColumn.Header Is Nothing AndAlso _
                    grid.CurrentColumn.Header = "Chat Channels" Then
                    grid.UnselectAll()
                End If
            Else
                'Double-check whether the clicked item is part of the listener datagrid 
                'by going up in the visual tree once to check whether the parent is the listener datagrid and whether the header of the column is channels
                'if this was the case and the current column is the channels column, ignore
                element = VisualTreeHelper.GetParent(element)
                While (Not TypeOf element Is DataGrid) AndAlso Not element Is Nothing
                    element = VisualTreeHelper.GetParent(element)
                End While

                If Not element Is Nothing Then
                    grid = CType(element, DataGrid)
                    If grid.Name = "ListenerDataGrid" Then
                        grid.UnselectAll()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Log-search status clears five seconds after completion or cancellation.
    ''' </summary>
    Private WithEvents _logSearchGuiTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 5)}

    ''' <summary>
    ''' Reads as, for example, "Searching for 4 chat logs for 2 listeners...", where 4 is the
    ''' event's invalid-log count.
    ''' </summary>
    Private Sub _nearManager_LogSearchStart(sender As Object, e As LogSearchEventArgs) _
            Handles _nearManager.LogSearchStart
        _logSearchGuiTimer.Stop()
        LogSearchUpdateProgressBar.Visibility = Windows.Visibility.Visible
        LogSearchUpdateProgressBar.IsIndeterminate = True
        Dim txt1, txt2, txt3 As String
        '"Searching for"
        '"chat logs for"
        '"listeners..."
        Try
            txt1 = CType(Application.Current.FindResource("Stx_LogSearch1"), String)
            txt2 = CType(Application.Current.FindResource("Stx_LogSearch2"), String)
            txt3 = CType(Application.Current.FindResource("Stx_Listener3"), String)
        Catch ex As Exception
            txt1 = "Searching for"
            txt2 = "chat logs for"
            txt3 = "listeners..."
        End Try
        LogSearchUpdateTxtBl.Visibility = Windows.Visibility.Visible
        LogSearchUpdateTxtBl.Text = $"{txt1} {e.InvalidLogCount} {txt2} {e.ListenerCount} {txt3}"
    End Sub

    ''' <summary>
    ''' The total shown is found plus invalid logs: 8 found and 2 invalid reads "Found 8 / 10 chat
    ''' logs - 2 invalid...".
    ''' </summary>
    Private Sub _nearManager_LogSearchComplete(sender As Object, e As LogSearchEventArgs) _
            Handles _nearManager.LogSearchComplete
        LogSearchUpdateProgressBar.IsIndeterminate = False
        LogSearchUpdateProgressBar.Value = LogSearchUpdateProgressBar.Maximum
        Dim txt1, txt2, txt3 As String
        '"Found"
        '"chat logs -"
        '"invalid..."
        Try
            txt1 = CType(Application.Current.FindResource("Stx_LogSearch5"), String)
            txt2 = CType(Application.Current.FindResource("Stx_LogSearch6"), String)
            txt3 = CType(Application.Current.FindResource("Stx_LogSearch7"), String)
        Catch ex As Exception
            txt1 = "Found"
            txt2 = "chat logs -"
            txt3 = "invalid..."
        End Try
        LogSearchUpdateTxtBl.Text = $"{txt1} {e.LogCount} / {e.LogCount + e.InvalidLogCount} {txt2} {e.InvalidLogCount} {txt3}"




        _logSearchGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' A cancelled search still fills the bar and starts the reset timer, and reports how many
    ''' channels were left undetermined.
    ''' </summary>
    Private Sub _nearManager_LogSearchCancelled(sender As Object, e As LogSearchEventArgs) _
            Handles _nearManager.LogSearchCancelled
        LogSearchUpdateProgressBar.IsIndeterminate = False
        LogSearchUpdateProgressBar.Value = LogSearchUpdateProgressBar.Maximum
        Dim txt1, txt2 As String
        '"Search for chat logs cancelled -"
        '"undetermined chat channels..."
        Try
            txt1 = CType(Application.Current.FindResource("Stx_LogSearch8"), String)
            txt2 = CType(Application.Current.FindResource("Stx_LogSearch9"), String)
        Catch ex As Exception
            txt1 = "Search for chat logs cancelled -"
            txt2 = "undetermined chat channels..."
        End Try
        LogSearchUpdateTxtBl.Text = $"{txt1} {e.InvalidLogCount} {txt2}"
        _logSearchGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' Leaves the bar determinate because the search start handler switches it to indeterminate
    ''' itself.
    ''' </summary>
    Private Sub _logSearchGuiTimer_Tick(sender As Object, e As EventArgs) Handles _logSearchGuiTimer.Tick
        _logSearchGuiTimer.Stop()
        LogSearchUpdateProgressBar.Visibility = Windows.Visibility.Hidden
        LogSearchUpdateProgressBar.IsIndeterminate = False
        LogSearchUpdateTxtBl.Visibility = Windows.Visibility.Hidden
        LogSearchUpdateTxtBl.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Analysis results stay visible for ten seconds, longer than the other status areas.
    ''' </summary>
    Private WithEvents _logAnalysisGuiTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 10)}

    ''' <summary>
    ''' Initialization runs with an indeterminate bar because the log count is only known once
    ''' LogAnalysisStart sets Maximum.
    ''' </summary>
    Private Sub _nearManager_LogAnalysisInitialization(sender As Object, e As LogAnalysisEventArgs) _
            Handles _nearManager.LogAnalysisInitialization
        _logAnalysisGuiTimer.Stop()
        LogAnalysisUpdateProgressBar.Visibility = Windows.Visibility.Visible
        LogAnalysisUpdateProgressBar.IsIndeterminate = True
        LogAnalysisUpdateTxtBl.Visibility = Windows.Visibility.Visible
        Dim txt As String
        '"Initializing chat log analysis..."
        Try
            txt = CType(Application.Current.FindResource("Stx_LogSearch10"), String)
        Catch ex As Exception
            txt = "Initializing chat log analysis..."
        End Try
        LogAnalysisUpdateTxtBl.Text = txt
    End Sub

    ''' <summary>
    ''' Maximum becomes the number of logs, so LogAnalyzed can use the current log number directly
    ''' as the bar value.
    ''' </summary>
    Private Sub _nearManager_LogAnalysisStart(sender As Object, e As LogAnalysisEventArgs) _
            Handles _nearManager.LogAnalysisStart
        _logAnalysisGuiTimer.Stop()
        LogAnalysisUpdateProgressBar.Visibility = Windows.Visibility.Visible
        LogAnalysisUpdateProgressBar.IsIndeterminate = False
        LogAnalysisUpdateProgressBar.Maximum = e.ChatLogCount
        LogAnalysisUpdateTxtBl.Visibility = Windows.Visibility.Visible
        Dim txt As String

        '"Searching chat logs for channels and listeners..."
        Try
            txt = CType(Application.Current.FindResource("Stx_LogSearch11"), String)
        Catch ex As Exception
            txt = "Searching chat logs for channels and listeners..."
        End Try
        LogAnalysisUpdateTxtBl.Text = txt
    End Sub

    ''' <summary>
    ''' Channels are reported as a net count: 5 added and 2 removed shows 3. "Found" and the
    ''' listener text reuse the log-search resources.
    ''' </summary>
    Private Sub _nearManager_LogAnalysisComplete(sender As Object, e As LogAnalysisEventArgs) _
            Handles _nearManager.LogAnalysisComplete
        LogAnalysisUpdateProgressBar.IsIndeterminate = False
        LogAnalysisUpdateProgressBar.Value = LogAnalysisUpdateProgressBar.Maximum
        Dim txt1, txt2, txt3 As String

        '"Found"
        '"listeners and"
        '"logs for chat channels!"
        Try
            txt1 = CType(Application.Current.FindResource("Stx_LogSearch5"), String)
            txt2 = CType(Application.Current.FindResource("Stx_LogSearch3"), String)
            txt3 = CType(Application.Current.FindResource("Stx_LogSearch4"), String)
        Catch ex As Exception
            txt1 = "Found"
            txt2 = "listeners and"
            txt3 = "logs for chat channels!"
        End Try
        LogAnalysisUpdateTxtBl.Text = $"{txt1} {e.ListenersAdded} {txt2} {e.ChannelsAdded - e.ChannelsRemoved} {txt3}"

        _logAnalysisGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' The current log number is the bar value, so log 15 of 60 fills a quarter. The text also
    ''' carries the running listener count and net channel count.
    ''' </summary>
    Private Sub _nearManager_LogAnalyzed(sender As Object, e As LogAnalysisEventArgs) _
            Handles _nearManager.LogAnalyzed
        LogAnalysisUpdateProgressBar.Value = e.CurrentLog
        Dim txt1, txt2, txt3 As String
        '"Analyzing chat logs..."
        '"listeners;"
        '"chat channels."
        Try
            txt1 = CType(Application.Current.FindResource("Stx_LogSearch12"), String)
            txt2 = CType(Application.Current.FindResource("Stx_LogSearch13"), String)
            txt3 = CType(Application.Current.FindResource("Stx_LogSearch14"), String)
        Catch ex As Exception
            txt1 = "Analyzing chat logs..."
            txt2 = "listeners;"
            txt3 = "chat channels."
        End Try
        LogAnalysisUpdateTxtBl.Text = $"{txt1} {e.CurrentLog} / {e.ChatLogCount} - {e.ListenersAdded} {txt2} {e.ChannelsAdded - e.ChannelsRemoved} {txt3}"
    End Sub

    Private Sub _logAnalysisGuiTimer_Tick(sender As Object, e As EventArgs) Handles _logAnalysisGuiTimer.Tick
        _logAnalysisGuiTimer.Stop()
        LogAnalysisUpdateProgressBar.Visibility = Windows.Visibility.Hidden
        LogAnalysisUpdateProgressBar.IsIndeterminate = False
        LogAnalysisUpdateTxtBl.Visibility = Windows.Visibility.Hidden
        LogAnalysisUpdateTxtBl.Text = String.Empty
    End Sub

#End Region

#Region "Patcher Notifications..."

    ''' <summary>
    ''' Seven-second timer that hides the patcher text and bar. Every patcher outcome shares it, and
    ''' it is stopped when a download begins.
    ''' </summary>
    WithEvents _patcherUiResetTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 7)}

    ''' <summary>
    ''' Acts only when no update is available. Otherwise the text stays as the other patcher
    ''' handlers set it.
    ''' </summary>
    Private Sub _nearManager_CheckForUpdatesEnded(sender As Object, e As EventArgs) _
            Handles _nearManager.CheckForUpdatesEnded
        If Not _nearManager.Patcher.IsUpdateAvailable Then
            Dim txt As String
            '"No updates available..."
            Try
                txt = CType(Application.Current.FindResource("Stx_Update1"), String)
            Catch ex As Exception
                txt = "No updates available..."
            End Try
            PatcherTextBlock.Text = txt
            PatcherProgressBar.IsIndeterminate = False

            PatcherProgressBar.Value = PatcherProgressBar.Maximum
            _patcherUiResetTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Shows the bar as indeterminate because the check reports no progress count.
    ''' </summary>
    Private Sub _nearManager_CheckForUpdatesStarted(sender As Object, e As EventArgs) _
            Handles _nearManager.CheckForUpdatesStarted
        Dim txt As String
        '"Checking for updates..."
        Try
            txt = CType(Application.Current.FindResource("Stx_Update2"), String)
        Catch ex As Exception
            txt = "Checking for updates..."
        End Try
        PatcherTextBlock.Text = txt
        PatcherTextBlock.Visibility = Windows.Visibility.Visible
        PatcherProgressBar.IsIndeterminate = True
        PatcherProgressBar.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Fills the bar and starts the reset timer before asking the modal question. Yes stops the
    ''' timer and starts the download at once from the source the event names. No shows
    ''' UpdateNowButton in place of CheckNowButton.
    ''' </summary>
    Private Sub _nearManager_UpdateAvailable(sender As Object, e As UpdateAvailableEventArgs) _
        Handles _nearManager.UpdateAvailable
        Dim txt1, txt2, caption As String
        '"file(s) need to be updated..."
        '"Do you wish to start updating now?"
        '"Update available!"
        Try
            txt1 = CType(Application.Current.FindResource("Stx_Update3"), String)
            txt2 = CType(Application.Current.FindResource("Stx_Update8"), String)
            caption = CType(Application.Current.FindResource("Stx_Update9"), String)
        Catch ex As Exception
            txt1 = "file(s) need to be updated..."
            txt2 = "Do you wish to start updating now?"
            caption = "Update available!"
        End Try
        PatcherTextBlock.Text = $"{e.FilesToUpdate.Count} {txt1}"
        PatcherProgressBar.IsIndeterminate = False
        PatcherProgressBar.Value = PatcherProgressBar.Maximum
        _patcherUiResetTimer.Start()
        ' The prompt repeats the file count, then the question on a new line, for example "3
        ' file(s) need to be updated..." followed by the question.
        If MessageBox.Show($"{e.FilesToUpdate.Count} {txt1}{vbCrLf}{txt2}", caption, MessageBoxButton.YesNo, _
                           MessageBoxImage.Information) = MessageBoxResult.Yes Then
            _patcherUiResetTimer.Stop()
            _nearManager.Patcher.StartDownload(e.FromSecondarySource)
        Else
            UpdateNowButton.Visibility = Windows.Visibility.Visible
            CheckNowButton.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' The patcher executable must be written out before the patching process starts. Either
    ''' failure leaves the window open with UpdateNowButton shown for another attempt.
    ''' </summary>
    Private Sub _nearManager_UpdateDownloadFinished(sender As Object, e As UpdateDownloadStartedEventArgs) _
            Handles _nearManager.UpdateDownloadFinished
        Dim txt As String
        '"Downloading finished... Starting patch process...."
        Try
            txt = CType(Application.Current.FindResource("Stx_Update4"), String)
        Catch ex As Exception
            txt = "Downloading finished... Starting patch process...."
        End Try
        PatcherTextBlock.Text = txt
        PatcherProgressBar.Value = PatcherProgressBar.Maximum

        ' Extraction comes first because starting the patching process depends on the written
        ' file.
        If Not ExtractPatcher() Then
            '"Failed to start the patching process... Do you have write access to Near's root?"
            Try
                txt = CType(Application.Current.FindResource("Stx_Update5"), String)
            Catch ex As Exception
                txt = "Failed to start the patching process... Do you have write access to Near's root?"
            End Try
            PatcherTextBlock.Text = txt
            UpdateNowButton.Visibility = Windows.Visibility.Visible
            _patcherUiResetTimer.Start()
            Exit Sub
        End If


        ' The update instructions are saved and CloseApplication is raised only when the process
        ' starts. A failure shows the message and leaves the application running.
        If _nearManager.Patcher.StartPatchingProcess() Then
            'Also save the update instructions so all networkadapters and threads can be closed and disposed and won't be reopened and reset
            _nearManager.SaveUpdateInstructions()
            RaiseEvent CloseApplication(Me, Nothing)
        Else
            '"Failed to start the patching process..."
            Try
                txt = CType(Application.Current.FindResource("Stx_Update5"), String)
            Catch ex As Exception
                txt = "Failed to start the patching process..."
            End Try
            PatcherTextBlock.Text = txt
            UpdateNowButton.Visibility = Windows.Visibility.Visible
            _patcherUiResetTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Shows the manager's message as it is and swaps the buttons back so the user can check again.
    ''' </summary>
    Private Sub _nearManager_UpdateErrorOccurred(sender As Object, e As Talmedor.Util.EventArguments.MessageEventArgs) _
            Handles _nearManager.UpdateErrorOccurred
        PatcherTextBlock.Text = e.Message
        PatcherProgressBar.Value = PatcherProgressBar.Maximum
        UpdateNowButton.Visibility = Windows.Visibility.Hidden
        CheckNowButton.Visibility = Windows.Visibility.Visible
        _patcherUiResetTimer.Start()
    End Sub

    ''' <summary>
    ''' Set when a download starts and used as the total in every later progress text.
    ''' </summary>
    Private _totalDownloadSize As ULong

    ''' <summary>
    ''' Stops the reset timer that UpdateAvailable started, so the progress is not hidden
    ''' mid-download. The bar's Maximum becomes the byte total.
    ''' </summary>
    Private Sub _nearManager_UpdateDownloadStarted(sender As Object, e As UpdateDownloadStartedEventArgs) _
            Handles _nearManager.UpdateDownloadStarted
        _patcherUiResetTimer.Stop()
        Dim txt As String
        ' "Download size:"
        Try
            txt = CType(Application.Current.FindResource("Stx_Update6"), String)
        Catch ex As Exception
            txt = "Download size:"
        End Try
        PatcherTextBlock.Text = $"{txt} {Talmedor.Web.WebHelper.ByteValueConverter(e.TotalDownloadSize, 0UL)}..."
        PatcherTextBlock.Visibility = Windows.Visibility.Visible
        PatcherProgressBar.IsIndeterminate = False
        PatcherProgressBar.Value = 0
        PatcherProgressBar.Maximum = e.TotalDownloadSize
        PatcherProgressBar.Visibility = Windows.Visibility.Visible
        _totalDownloadSize = e.TotalDownloadSize
    End Sub

    ''' <summary>
    ''' Value is increased by each event's byte count, so it holds the running total. Chunks of 400
    ''' and 600 bytes give 1000, which is shown against the stored total.
    ''' </summary>
    Private Sub _nearManager_DownloadedNrOfBytes(sender As Object, e As DownloadEventArgs) _
            Handles _nearManager.DownloadedNrOfBytes
        PatcherProgressBar.Value += e.NrOfBytes
        Dim txt As String
        '"Downloading:"
        Try
            txt = CType(Application.Current.FindResource("Stx_Update7"), String)
        Catch ex As Exception
            txt = "Downloading:"
        End Try
        PatcherTextBlock.Text = $"{txt} {e.FileName} -- {Talmedor.Web.WebHelper.ByteValueConverter(CULng(PatcherProgressBar.Value), _totalDownloadSize)} @ {e.BandWidth}"
    End Sub

    Private Sub CheckNowButton_Click(sender As Object, e As RoutedEventArgs) Handles CheckNowButton.Click
        _nearManager.Patcher.CheckForUpdates()
    End Sub

    Private Sub UpdateNowButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateNowButton.Click
        ' Always downloads with False, whatever source the last UpdateAvailable event named.
        _nearManager.Patcher.StartDownload(False)
    End Sub

    Private Sub _patcherUiResetTimer_Tick(sender As Object, e As EventArgs) Handles _patcherUiResetTimer.Tick
        _patcherUiResetTimer.Stop()
        PatcherTextBlock.Text = String.Empty
        PatcherTextBlock.Visibility = Windows.Visibility.Hidden
        PatcherProgressBar.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing, both when the embedded resource is missing and when any
    ''' read or write fails, such as without write access to the program folder.
    ''' </summary>
    Private Function ExtractPatcher() As Boolean
        Try
            Dim asm = Reflection.Assembly.GetExecutingAssembly()
            ' The resource name is the assembly name followed by ".GenericPatcher.exe". A Nothing
            ' stream means the assembly has no such resource.
            Using manifestStream = asm.GetManifestResourceStream(asm.GetName().Name & ".GenericPatcher.exe")
                If manifestStream Is Nothing
                    Return False
                End If
                ' The file goes into the folder of the executing assembly, cut at its last
                ' backslash: for D:\Tools\App.exe that is D:\Tools, so the target is
                ' D:\Tools\NearPatcher.exe. FileMode.Create overwrites an older copy.
                Using fs As New FileStream(_currentLocation & "\NearPatcher.exe", FileMode.Create,
                                           FileAccess.ReadWrite, FileShare.Read)
                    ' A VB array bound is the last index, so data has Length + 1 elements. Writing
                    ' data.Length - 1 bytes writes exactly Length bytes, for example 1000 for a
                    ' 1000-byte resource.
                    Dim data(CInt(manifestStream.Length)) As Byte
                    manifestStream.Read(data, 0, CInt(manifestStream.Length))
                    fs.Write(data, 0, data.Length - 1)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Settings Gui Control..."

    ''' <summary>
    ''' Matches the tab by its header text, so the About tab must keep that exact header. If no tab
    ''' matches, the selection is left unchanged.
    ''' </summary>
    Public Sub SelectAboutTab()
        For Each tab As TabItem In SettingsTabControl.Items
            If tab.Header = "About" Then
                SettingsTabControl.SelectedItem = tab
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the link's absolute URI through the shell, and marking the event handled stops further
    ''' handling of the navigation request.
    ''' </summary>
    Private Sub Hyperlink_RequestNavigate(ByVal sender As Object, ByVal e As RequestNavigateEventArgs)
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Opens the donation page in the default browser through the shell.
    ''' </summary>
    Private Sub DonateButton_Click(sender As Object, e As RoutedEventArgs) Handles DonateButton.Click
        Process.Start("https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID")
    End Sub


#Region "Systems Search ComboBox..."

    ''' <summary>
    ''' Forwards the search box's inclusive filter to the manager's settings, which narrow the
    ''' system list.
    ''' </summary>
    Private Sub SystemsSearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) _
            Handles SystemsSearchComboBox.SetFilter
        _nearManager.Settings.SetSystemsFilter(e.InclusiveFilter)
    End Sub

#End Region

#Region "Sh Profile Auxilary..."

    ''' <summary>
    ''' Shared by the priority-entity and profile status texts. Its Tick clears both texts,
    ''' whichever one was set.
    ''' </summary>
    WithEvents _stpmUiResetTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 7)}

    ''' <summary>
    ''' Only the Boolean result of ResolveIds chooses the message, which goes to the priority-entity
    ''' status line.
    ''' </summary>
    Private Sub ResolveIdsButton_Click(sender As Object, e As RoutedEventArgs) Handles ResolveIdsButton.Click
        Dim txt As String
        If _nearManager.StProfileMngr.ResolveIds() Then
            '"Successfully resolved the IDs!"
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp9"), String)
            Catch ex As Exception
                txt = "Successfully resolved the IDs!"
            End Try
        Else
            '"Could not resolve any IDs..."
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp10"), String)
            Catch ex As Exception
                txt = "Could not resolve any IDs..."
            End Try
        End If
        AddPriorityEntityStatusTxtBl.Visibility = Windows.Visibility.Visible
        AddPriorityEntityStatusTxtBl.Text = txt
        _stpmUiResetTimer.Start()
    End Sub

    ''' <summary>
    ''' Success or failure text depends only on AddEntity's result and shares the priority-entity
    ''' status line with ResolveIds.
    ''' </summary>
    Private Sub AddPriorityEntityButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles AddPriorityEntityButton.Click
        Dim txt As String
        If _nearManager.StProfileMngr.AddEntity() Then
            '"Successfully added a new entity to the currently active profile!"
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp11"), String)
            Catch ex As Exception
                txt = "Successfully added a new entity to the currently active profile!"
            End Try
        Else
            '"Could not add this entity to the currently active profile..."
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp12"), String)
            Catch ex As Exception
                txt = "Could not add this entity to the currently active profile..."
            End Try
        End If
        AddPriorityEntityStatusTxtBl.Visibility = Windows.Visibility.Visible
        AddPriorityEntityStatusTxtBl.Text = txt
        _stpmUiResetTimer.Start()
    End Sub

    ''' <summary>
    ''' The profile handlers share one pattern: call the profile manager, pick a success or failure
    ''' text from its Boolean result, show it in StpmStatusTextBlock and start the seven-second
    ''' reset.
    ''' </summary>
    Private Sub CreateNewStpProfileButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles CreateNewStpProfileButton.Click
        Dim txt As String
        If _nearManager.StProfileMngr.CreateNewProfile() Then
            '"Successfully created a new profile!"
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp0"), String)
            Catch ex As Exception
                txt = "Successfully created a new profile!"
            End Try
        Else
            '"Did not create a new profile..."
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp1"), String)
            Catch ex As Exception
                txt = "Did not create a new profile..."
            End Try
        End If
        StpmStatusTextBlock.Visibility = Windows.Visibility.Visible
        StpmStatusTextBlock.Text = txt

        _stpmUiResetTimer.Start()
    End Sub

    ''' <summary>
    ''' A failed delete shows the failure text, and the seven-second reset clears it.
    ''' </summary>
    Private Sub DeleteStpProfileButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles DeleteStpProfileButton.Click
        Dim txt As String
        If _nearManager.StProfileMngr.DeleteProfile() Then
            '"Successfully deleted the currently active profile!"
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp2"), String)
            Catch ex As Exception
                txt = "Successfully deleted the currently active profile!"
            End Try
        Else
            '"Could not delete the currently active profile..."
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp3"), String)
            Catch ex As Exception
                txt = "Could not delete the currently active profile..."
            End Try
        End If
        StpmStatusTextBlock.Visibility = Windows.Visibility.Visible
        StpmStatusTextBlock.Text = txt
        _stpmUiResetTimer.Start()
    End Sub

    ''' <summary>
    ''' If txt is not blank after a failed call, it is shown as it is. Only a blank txt is replaced
    ''' by the generic failure text.
    ''' </summary>
    Private Sub DuplicateStpProfileButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles DuplicateStpProfileButton.Click
        Dim txt As String = String.Empty
        If _nearManager.StProfileMngr.DuplicateProfile(txt) Then
            '"Successfully duplicated the currently active profile!"
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp4"), String)
            Catch ex As Exception
                txt = "Successfully duplicated the currently active profile!"
            End Try
        Else
            If String.IsNullOrWhiteSpace(txt) Then
                '"Could not duplicate the currently active profile..."
                Try
                    txt = CType(Application.Current.FindResource("Stx_Stp5"), String)
                Catch ex As Exception
                    txt = "Could not duplicate the currently active profile..."
                End Try
            End If
        End If
        StpmStatusTextBlock.Visibility = Windows.Visibility.Visible
        StpmStatusTextBlock.Text = txt
        _stpmUiResetTimer.Start()
    End Sub

    ''' <summary>
    ''' ExportProfile receives Nothing, and its result only chooses between the success and failure
    ''' text.
    ''' </summary>
    Private Sub SaveStpProfileButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveStpProfileButton.Click
        Dim txt As String
        If _nearManager.StProfileMngr.ExportProfile(Nothing) Then
            '"Successfully saved the currently active profile!"
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp6"), String)
            Catch ex As Exception
                txt = "Successfully saved the currently active profile!"
            End Try
        Else
            '"Could not save the currently active profile..."
            Try
                txt = CType(Application.Current.FindResource("Stx_Stp7"), String)
            Catch ex As Exception
                txt = "Could not save the currently active profile..."
            End Try
        End If
        StpmStatusTextBlock.Visibility = Windows.Visibility.Visible
        StpmStatusTextBlock.Text = txt
        _stpmUiResetTimer.Start()
    End Sub


    ''' <summary>
    ''' ClearProfile returns no result, so the success text is always shown.
    ''' </summary>
    Private Sub ClearStpProfileButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearStpProfileButton.Click
        _nearManager.StProfileMngr.ClearProfile()
        Dim txt As String
        '"Successfully cleared the currently active profile!"
        Try
            txt = CType(Application.Current.FindResource("Stx_Stp8"), String)
        Catch ex As Exception
            txt = "Successfully cleared the currently active profile!"
        End Try
        StpmStatusTextBlock.Visibility = Windows.Visibility.Visible
        StpmStatusTextBlock.Text = txt

        _stpmUiResetTimer.Start()
    End Sub

    Private Sub BrowseToStpProfileButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles BrowseToStpProfileButton.Click
        _nearManager.StProfileMngr.BrowseToProfileFile()
    End Sub

    ''' <summary>
    ''' Clears both status texts at once, so a newer message in one area can be hidden early by a
    ''' timer started for the other.
    ''' </summary>
    Private Sub _stpmUiResetTimer_Tick(sender As Object, e As EventArgs) Handles _stpmUiResetTimer.Tick
        _stpmUiResetTimer.Stop()
        AddPriorityEntityStatusTxtBl.Visibility = Windows.Visibility.Hidden
        AddPriorityEntityStatusTxtBl.Text = String.Empty
        StpmStatusTextBlock.Visibility = Windows.Visibility.Hidden
        StpmStatusTextBlock.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Delete removes every selected entity in one call. Backspace copies the first selected
    ''' entity's name into the name box.
    ''' </summary>
    Private Sub ShipTypePriorityDataGrid_PreviewKeyUp(sender As Object, e As KeyEventArgs) _
            Handles ShipTypePriorityDataGrid.PreviewKeyUp
        If e.Key = Key.Delete Then
            If ShipTypePriorityDataGrid.SelectedItems.Count > 0 Then _
                _nearManager.StProfileMngr.RemoveEntities(
                    Linq.Enumerable.Cast(Of ShipTypeProfileEntity)(ShipTypePriorityDataGrid.SelectedItems))
        ElseIf e.Key = Key.Back Then
            If ShipTypePriorityDataGrid.SelectedItems.Count > 0 Then _
                PriorityEntityNameTextBox.Text = CType(ShipTypePriorityDataGrid.SelectedItems(0),
                                                       ShipTypeProfileEntity).Name
        End If
    End Sub

    ''' <summary>
    ''' Moves the entry within the profile's entity collection. Index 0 and no selection (-1) are
    ''' both excluded by the &gt; 0 test.
    ''' </summary>
    Private Sub EntityUpButton_Click(sender As Object, e As RoutedEventArgs) Handles EntityUpButton.Click
        If ShipTypePriorityDataGrid.SelectedIndex > 0 Then
            _nearManager.StProfileMngr.ProfileEntities.Move(ShipTypePriorityDataGrid.SelectedIndex,
                                                            ShipTypePriorityDataGrid.SelectedIndex - 1)
        End If
    End Sub

    ''' <summary>
    ''' With 5 entities the last index is 4, and 4 &lt; 4 fails, so the bottom row cannot move
    ''' further down. No selection (-1) fails the first test.
    ''' </summary>
    Private Sub EntityDownButton_Click(sender As Object, e As RoutedEventArgs) Handles EntityDownButton.Click
        If ShipTypePriorityDataGrid.SelectedIndex >= 0 AndAlso
           ShipTypePriorityDataGrid.SelectedIndex < _nearManager.StProfileMngr.ProfileEntities.Count - 1 Then
            _nearManager.StProfileMngr.ProfileEntities.Move(ShipTypePriorityDataGrid.SelectedIndex,
                                                            ShipTypePriorityDataGrid.SelectedIndex + 1)
        End If
    End Sub

#End Region

#Region "Theme Auxilary..."

    ''' <summary>
    ''' Opens a new Explorer window with the example theme file selected. The path comes from the
    ''' manager's known-file table under its key.
    ''' </summary>
    Private Sub ApplicationThemeButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles ApplicationThemeButton.Click
        Process.Start("explorer.exe", "/n, /e, /select," & CType(_nearManager.KnownCfis("ExampleApplicationTheme"), Talmedor.FileSystem.FileInformation).FullPath)
    End Sub

    ''' <summary>
    ''' Works like the application-theme button, but selects the example radar theme file.
    ''' </summary>
    Private Sub RadarThemeButton_Click(sender As Object, e As RoutedEventArgs) Handles RadarThemeButton.Click
        Process.Start("explorer.exe", "/n, /e, /select," & CType(_nearManager.KnownCfis("ExampleRadarTheme"), Talmedor.FileSystem.FileInformation).FullPath)
    End Sub

    ''' <summary>
    ''' A style switch replaces the list of colour schemes, which empties the box's selection and
    ''' writes Nothing to the manager; the box then takes the style's first scheme, as the manager
    ''' does on a style switch.
    ''' </summary>
    Private Sub ColorSchemeComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
            Handles ApplicationColorSchemeComboBox.SelectionChanged
        Dim box = CType(sender, ComboBox)
        If box.SelectedItem Is Nothing Then box.SelectedIndex = 0
    End Sub

#End Region

#Region "Audio Auxilary..."

    ''' <summary>
    ''' Both preview buttons only ask the audio manager to play. Nothing is shown in this window.
    ''' </summary>
    Private Sub PlayPreviewVoiceButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles PlayPreviewVoiceButton.Click
        _nearManager.AudioMngr.PlayPreview()
    End Sub

    Private Sub PlayPreviewPingButton_Click(sender As Object, e As RoutedEventArgs) Handles PlayPreviewPingButton.Click
        _nearManager.AudioMngr.PlaySystemPingPreview()
    End Sub

#End Region

#Region "Name Validator Auxilary..."

    ''' <summary>
    ''' Its Tick only stops the timer.
    ''' </summary>
    WithEvents _nigReloadUiResetTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 7)}

    ''' <summary>
    ''' The button stays disabled for the whole reload, so a second reload cannot start while one is
    ''' running.
    ''' </summary>
    Private Async Sub ReloadDbButton_Click(sender As Object, e As RoutedEventArgs) Handles ReloadDbButton.Click
        ReloadDbButton.IsEnabled = False
        Await _nearManager.NigSystem.ReloadAsync()
        ReloadDbButton.IsEnabled = True
    End Sub

    Private Sub _nigReloadUiResetTimer_Tick(sender As Object, e As EventArgs) Handles _nigReloadUiResetTimer.Tick
        _nigReloadUiResetTimer.Stop()
    End Sub

#End Region

#Region "Save Auxilary..."

    ''' <summary>
    ''' Clears both save status texts five seconds after a save.
    ''' </summary>
    WithEvents _savingUiResetTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 5)}

    ''' <summary>
    ''' Only raises SaveSettings. The confirmation appears when the manager reports SubSystemsSaved.
    ''' </summary>
    Private Sub SaveSettingsButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles SaveSettingsButton.Click, SaveSettingsStatusBarButton.Click
        RaiseEvent SaveSettings(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Uses TryFindResource, which returns Nothing instead of throwing for a missing key, so no Try
    ''' block is needed. Both the tab text and the status-bar text are set.
    ''' </summary>
    Private Sub _nearManager_SubSystemsSaved(sender As Object, e As EventArgs) _
            Handles _nearManager.SubSystemsSaved
        Dim txt As Object = Application.Current.TryFindResource("Sm_9")
        If txt IsNot Nothing Then
            SaveStatusTextBlock.Text = CType(txt, String)
            SaveStatusStBarTextBlock.Text = CType(txt, String)
        Else
            SaveStatusTextBlock.Text = "Successfully saved the settings!"
            SaveStatusStBarTextBlock.Text = "Successfully saved the settings!"
        End If
        SaveStatusTextBlock.Visibility = Windows.Visibility.Visible
        SaveStatusStBarTextBlock.Visibility = Windows.Visibility.Visible
        _savingUiResetTimer.Start()
    End Sub

    Private Sub _savingUiResetTimer_Tick(sender As Object, e As EventArgs) Handles _savingUiResetTimer.Tick
        _savingUiResetTimer.Stop()
        SaveStatusTextBlock.Text = String.Empty
        SaveStatusTextBlock.Visibility = Windows.Visibility.Hidden
        SaveStatusStBarTextBlock.Text = String.Empty
        SaveStatusStBarTextBlock.Visibility = Windows.Visibility.Hidden
    End Sub

#End Region

#Region "NameValidator Auxilary..."

    ''' <summary>
    ''' Seven seconds after a known name is added, its Tick hides the status and clears the status
    ''' text kept by the name system.
    ''' </summary>
    WithEvents _addKnownNameResetTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 7)}

    ''' <summary>
    ''' An empty name is ignored. The add is started without being awaited, and the box stays
    ''' disabled until NisAddKnownNameCompleted enables it again.
    ''' </summary>
    Private Sub AddKnownNameButton_Click(sender As Object, e As RoutedEventArgs) Handles AddKnownNameButton.Click
        If Not String.IsNullOrEmpty(_nearManager.NigSystem.NigsAddKnownName) Then
            KnownNameStatusTextBlock.Visibility = Windows.Visibility.Visible
            KnownNameTextBox.IsEnabled = False
            _nearManager.NigSystem.AddKnownNameAsync(_nearManager.NigSystem.NigsAddKnownName, True)
        End If
    End Sub

    Private Sub _addKnownNameResetTimer_Tick(sender As Object, e As EventArgs) Handles _addKnownNameResetTimer.Tick
        _addKnownNameResetTimer.Stop()
        KnownNameStatusTextBlock.Visibility = Windows.Visibility.Hidden
        _nearManager.NigSystem.NigsAddKnownNameStatus = String.Empty
    End Sub

    ''' <summary>
    ''' Starting the reset timer here keeps the status shown during the add visible for seven
    ''' seconds after it finishes.
    ''' </summary>
    Private Sub _nearManager_NisValidateKnownNameCompleted(sender As Object, e As EventArgs) _
            Handles _nearManager.NisAddKnownNameCompleted
        _addKnownNameResetTimer.Start()
        KnownNameTextBox.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Selected names are copied into a list before removal, since removing items from the bound
    ''' collection changes SelectedItems.
    ''' </summary>
    Private Sub KnownNamesDataGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs) _
            Handles KnownNamesDataGrid.PreviewKeyDown
        If Not e Is Nothing Then
            If e.Key = Key.Delete Then
                Dim grid As DataGrid = CType(sender, DataGrid)
                If Not grid.SelectedItems Is Nothing Then
                    Dim knList As New List(Of KnownName)
                    For Each item In grid.SelectedItems
                        knList.Add(CType(item, KnownName))
                    Next
                    For Each kn In knList
                        _nearManager.NigSystem.KnownNames.Remove(kn)
                    Next
                End If
            End If
        End If
    End Sub

#End Region

#Region "ZkbFilter Auxilary..."

    ''' <summary>
    ''' The entity and group search boxes each pass their inclusive filter to a matching setter in
    ''' the manager's settings.
    ''' </summary>
    Private Sub ZkbEntitySearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) _
            Handles ZkbEntitySearchComboBox.SetFilter
        _nearManager.Settings.SetZkbEntityFilter(e.InclusiveFilter)
    End Sub

    Private Sub ZkbGroupSearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) _
            Handles ZkbGroupSearchComboBox.SetFilter
        _nearManager.Settings.SetZkbGroupFilter(e.InclusiveFilter)
    End Sub

    ''' <summary>
    ''' Copies the selection into a list first for the same reason as the other delete handlers,
    ''' then removes each entity from the settings collection.
    ''' </summary>
    Private Sub ZkbFilterDataGrid_PreviewKeyDown(sender As Object, e As KeyEventArgs) _
            Handles ZkbFilterDataGrid.PreviewKeyDown
        If Not e Is Nothing Then
            If e.Key = Key.Delete Then
                Dim grid As DataGrid = CType(sender, DataGrid)
                If Not grid.SelectedItems Is Nothing Then
                    Dim filterEntities As New List(Of ZkbFilterEntity)
                    For Each item In grid.SelectedItems
                        filterEntities.Add(CType(item, ZkbFilterEntity))
                    Next
                    For Each filterEntity In filterEntities
                        _nearManager.Settings.ZkbFilterEntities.Remove(filterEntity)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The entity and group add buttons read nothing from the window. They add what the settings
    ''' object currently holds.
    ''' </summary>
    Private Sub AddZkbEntityButton_Click(sender As Object, e As RoutedEventArgs) Handles AddZkbEntityButton.Click
        _nearManager.Settings.AddCurrentZkbEntity()
    End Sub

    Private Sub AddZkbGroupButton_Click(sender As Object, e As RoutedEventArgs) Handles AddZkbGroupButton.Click
        _nearManager.Settings.AddCurrentZkbGroup()
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Has no Handles clause, so it runs only where markup attaches it. It gives that element the
    ''' shared tactical map view model as its DataContext.
    ''' </summary>
    Private Sub Tactical_UserSettings_Loaded(sender As Object, e As RoutedEventArgs)
        CType(sender, FrameworkElement).DataContext = Core.ViewModelLocator.TacticalMapViewModel
    End Sub
End Class
