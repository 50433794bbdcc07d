' Turns the progress events of a NearManager into several status strips in a setup wizard:
' datacore loading, listener validation, active-listener info, log search and log analysis. Each
' strip is a progress bar and a text block, and each has a one-shot DispatcherTimer that hides it
' a few seconds after the matching "ended" or "complete" event. Status texts are looked up in the
' application resources by key, with English literals used when a key is missing. Closing the
' window is intercepted. While first-time setup is unfinished the user is asked to confirm. The
' window is hidden and WindowTrayed is raised unless CloseWindow is set. Either way, the window's
' placement is written to AppSettings.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Near.Core
Imports Near.Core.Entities
Imports Near.Core.Entities.EventArguments
Imports Talmedor.Controls.EventArguments
Imports Talmedor.Display

Public Class SetupWindow
    ''' <summary>
    ''' Supplies every progress event handled below and owns AppSettings. Because it is declared
    ''' WithEvents, the Handles clauses are attached when the constructor assigns it.
    ''' </summary>
    Private WithEvents _nearManager As NearManager
    ''' <summary>
    ''' The radar window that ShowRadarButton brings into view.
    ''' </summary>
    Private WithEvents _radarWindow As RadarWindow
    ''' <summary>
    ''' When False, any close request (Skip, Finish or the title bar) only hides the window. When
    ''' True, the close goes ahead.
    ''' </summary>
    Public Property CloseWindow As Boolean
    ''' <summary>
    ''' Raised each time a close is turned into a hide; the EventArgs passed is Nothing.
    ''' </summary>
    Public Event WindowTrayed(sender As Object, e As EventArgs)

    ''' <summary>
    ''' InitializeComponent runs first so the named controls exist before the WithEvents fields are
    ''' assigned and their handlers start receiving events.
    ''' </summary>
    Public Sub New(nearManager As NearManager, radar As RadarWindow)
        InitializeComponent()
        _nearManager = nearManager
        _radarWindow = radar
    End Sub

    Private Sub SetupWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The confirmation only appears while setup is unfinished and the close would otherwise
        ' only hide the window.
        If _nearManager.AppSettings.FirstTimeSetup = False Then

            If CloseWindow = False Then
                'First try to find a text, otherwise use the hard coded one.
                Dim res = Application.Current.TryFindResource("Sm_6")
                Dim message As String
                If res IsNot Nothing Then
                    message = CStr(res)
                Else
                    message = "Are you sure you want to exit setup? N.E.A.R. needs to be set up first. You can do this by setting up manually or by re-opening the setup window from the tray icon."
                End If
                res = Application.Current.TryFindResource("Sm_7")
                Dim caption As String
                If res IsNot Nothing Then
                    caption = CStr(res)
                Else
                    caption = "N.E.A.R. 2 - Setup"
                End If
                ' No cancels the close and exits before the placement snapshot below. Yes marks
                ' setup as done, so later closes skip this prompt.
                If MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                    e.Cancel = True
                    Exit Sub
                Else
                    _nearManager.AppSettings.FirstTimeSetup = True
                End If
            End If
        End If

        ' This runs even after the user confirmed above, so with CloseWindow False the confirmed
        ' exit still ends in a hidden window rather than a closed one.
        If CloseWindow = False Then
            e.Cancel = True
            Visibility = Visibility.Hidden
            RaiseEvent WindowTrayed(Me, Nothing)
        End If
        'Save last window state when closing.
        _nearManager.AppSettings.SetupWindowState = New WindowStateInfo With {
            .Maximized = (WindowState = WindowState.Maximized),
            .Visibility = Visibility,
            .RelativeLocation = New Point(Left, Top),
            .ScreenLocation = PointToScreen(New Point(0, 0)),
            .Size = New Size(Width, Height)
        }
    End Sub

    ''' <summary>
    ''' Takes the same snapshot as the closing handler, so callers can store placement without
    ''' closing. RelativeLocation holds Left/Top in device-independent units, while ScreenLocation
    ''' is the client origin converted to screen pixels by PointToScreen.
    ''' </summary>
    Public Sub SaveWindowState()
        _nearManager.AppSettings.SetupWindowState = New WindowStateInfo With {
            .Maximized = (WindowState = WindowState.Maximized),
            .Visibility = Visibility,
            .RelativeLocation = New Point(Left, Top),
            .ScreenLocation = PointToScreen(New Point(0, 0)),
            .Size = New Size(Width, Height)
        }
    End Sub

#Region "Datacore Statusbar"
    ''' <summary>
    ''' One-shot 3-second timer for the datacore strip. ModifyDataCoreComplete starts it and its
    ''' Tick stops it.
    ''' </summary>
    Private WithEvents _appLoadingTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 3)}
    ''' <summary>
    ''' The bar follows the link counts. For example, 4 of 10 tables puts the bar at 40% and shows
    ''' "Linking static data tables: &lt;table&gt; 4 / 10...". FindResource throws when the key is
    ''' missing, so the literal text is the fallback.
    ''' </summary>
    Private Sub _nearManager_DataTableLink(sender As Object, e As Essence.Core.DataTableLinkEventArgs) Handles _nearManager.DataTableLink
        StatusProgressBar.Maximum = e.TotalTablesToLinkCount
        StatusProgressBar.Value = e.AllLinkTablesCount
        Dim text As String
        Try
            text = CStr(Application.Current.FindResource("Stx_DataCore1"))
        Catch ex As Exception
            text = "Linking static data tables:"
        End Try
        StatusTxtBl.Text = text & " " & _
            e.LinkTable.ToString & " " & _
            e.AllLinkTablesCount.ToString & " / " & _
            e.TotalTablesToLinkCount.ToString & "..."
    End Sub

    ''' <summary>
    ''' Only this handler makes the datacore bar and text visible; the link and complete handlers
    ''' just update them.
    ''' </summary>
    Private Sub _nearManager_DataTableRead(sender As Object, e As Essence.Core.DataTableReadEventArgs) Handles _nearManager.DataTableRead
        StatusProgressBar.Visibility = Visibility.Visible
        StatusTxtBl.Visibility = Visibility.Visible
        StatusProgressBar.Maximum = e.TotalTablesToReadCount
        StatusProgressBar.Value = e.AllReadTablesCount
        Dim text As String
        Try
            text = CStr(Application.Current.FindResource("Stx_DataCore2"))
        Catch ex As Exception
            text = "Reading static data tables:"
        End Try
        StatusTxtBl.Text = text & " " & _
            e.ReadTable.ToString & " " & _
            e.AllReadTablesCount.ToString & " / " & _
            e.TotalTablesToReadCount.ToString & "..."
    End Sub

    ''' <summary>
    ''' Fills the bar to its Maximum and starts the 3-second timer that clears the strip. The text
    ''' is passed through String.Format without arguments.
    ''' </summary>
    Private Sub _nearManager_ModifyDataCoreComplete(sender As Object, e As Essence.Core.ModifyDataCoreCompleteEventArgs) Handles _nearManager.ModifyDataCoreComplete
        Dim text As String
        Try
            text = CStr(Application.Current.FindResource("Stx_DataCore3"))
        Catch ex As Exception
            text = "Loading of the datacore complete!"
        End Try
        StatusProgressBar.Value = StatusProgressBar.Maximum
        StatusTxtBl.Text = String.Format(text)

        _appLoadingTimer.Start()
    End Sub


    ''' <summary>
    ''' Stopping first makes the timer fire only once. The bar goes back to Minimum so the next load
    ''' starts from empty.
    ''' </summary>
    Private Sub _appLoadingTimer_Tick(sender As Object, e As EventArgs) Handles _appLoadingTimer.Tick
        _appLoadingTimer.Stop()
        StatusProgressBar.Value = StatusProgressBar.Minimum
        StatusProgressBar.Visibility = Visibility.Hidden
        StatusTxtBl.Text = String.Empty
        StatusTxtBl.Visibility = Visibility.Hidden
    End Sub
#End Region

#Region "Buttons"
    ''' <summary>
    ''' Goes through the closing handler, so it prompts during first-time setup and otherwise hides
    ''' the window unless CloseWindow is set.
    ''' </summary>
    Private Sub SkipButton_Click(sender As Object, e As RoutedEventArgs) Handles SkipButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Steps the wizard back one tab by moving SelectedIndex.
    ''' </summary>
    Private Sub BackButton_Click(sender As Object, e As RoutedEventArgs) Handles BackButton.Click
        SetupTabControl.SelectedIndex -= 1
    End Sub

    ''' <summary>
    ''' Steps the wizard forward one tab by moving SelectedIndex.
    ''' </summary>
    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs) Handles NextButton.Click
        SetupTabControl.SelectedIndex += 1
    End Sub

    ''' <summary>
    ''' FirstTimeSetup is set before Close so the closing handler skips the confirmation. The
    ''' systems are saved before the window is hidden or closed.
    ''' </summary>
    Private Sub FinishButton_Click(sender As Object, e As RoutedEventArgs) Handles FinishButton.Click
        _nearManager.AppSettings.FirstTimeSetup = True
        _nearManager.SaveSystems()
        Me.Close()
    End Sub
#End Region

#Region "Listeners Setup Statusbar"
    ''' <summary>
    ''' 5-second hide timer shared by the name-validation, duplicate-listener and listener-info
    ''' handlers. Every "started" handler stops it so a pending hide cannot blank a new status.
    ''' </summary>
    Private WithEvents _listenerGuiTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 5)}

    Private Sub _nearManager_NameValidationStarted(sender As Object, e As NameValidationEventArgs) Handles _nearManager.NameValidationStarted
        _listenerGuiTimer.Stop()
        ListenerUpdateProgressBar.Visibility = Visibility.Visible
        ListenerUpdateProgressBar.IsIndeterminate = True
        ListenerUpdateTxtBl.Visibility = Visibility.Visible
        Dim text1 As String
        Dim text2 As String
        Try
            text1 = CStr(Application.Current.FindResource("Stx_NameValidation1"))
            text2 = CStr(Application.Current.FindResource("Stx_NameValidation2"))
        Catch ex As Exception
            text1 = "Started validation for"
            text2 = "name(s)..."
        End Try
        ' Placeholders are reordered so the texts wrap the count. For example, 3 names gives
        ' "Started validation for 3 name(s)...".
        ListenerUpdateTxtBl.Text = String.Format(("{1} {0} {2}"), e.NamesCount, text1, text2)
    End Sub

    Private Sub _nearManager_NameValidationEnded(sender As Object, e As NameValidationEventArgs) Handles _nearManager.NameValidationEnded
        ListenerUpdateProgressBar.IsIndeterminate = False
        ListenerUpdateProgressBar.Value = ListenerUpdateProgressBar.Maximum
        Dim text1 As String
        Dim text2 As String
        Try
            text1 = CStr(Application.Current.FindResource("Stx_NameValidation3"))
            text2 = CStr(Application.Current.FindResource("Stx_NameValidation4"))
        Catch ex As Exception
            text1 = "names are valid -"
            text2 = "duplicates!"
        End Try
        ' Example: 2 valid out of 3 names with 1 duplicate gives "2 / 3 names are valid - 1
        ' duplicates!".
        ListenerUpdateTxtBl.Text = String.Format(("{0} / {1} {3} {2} {4}"), e.ValidNamesCount, e.NamesCount, e.DuplicateNamesCount, text1, text2)
        _listenerGuiTimer.Start()
    End Sub

    Private Sub _listenerGuiTimer_Tick(sender As Object, e As EventArgs) Handles _listenerGuiTimer.Tick
        _listenerGuiTimer.Stop()
        ListenerUpdateProgressBar.Visibility = Visibility.Hidden
        ListenerUpdateProgressBar.IsIndeterminate = True
        ListenerUpdateTxtBl.Visibility = Visibility.Hidden
        ListenerUpdateTxtBl.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Only the text block is shown here; the progress bar is left as it is. The shared timer then
    ''' hides the message along with the bar.
    ''' </summary>
    Private Sub _nearManager_DuplicateListener(sender As Object, e As Listener) Handles _nearManager.DuplicateListener
        Dim text As String
        Try
            text = CStr(Application.Current.FindResource("Stx_Listener1"))
        Catch ex As Exception
            text = "Duplicate listener name:"
        End Try
        ListenerUpdateTxtBl.Visibility = Visibility.Visible
        ListenerUpdateTxtBl.Text = String.Format("{1} '{0}'...", e.CharacterName, text)
        _listenerGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' Reuses the "listeners..." text key (Stx_Listener3) that the log search start also uses.
    ''' </summary>
    Private Sub _nearManager_RetrieveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs) Handles _nearManager.RetrieveListenerInfoStarted
        _listenerGuiTimer.Stop()
        ListenerUpdateProgressBar.Visibility = Visibility.Visible
        ListenerUpdateProgressBar.IsIndeterminate = True
        Dim text1 As String
        Dim text2 As String
        Try
            text1 = CStr(Application.Current.FindResource("Stx_Listener2"))
            text2 = CStr(Application.Current.FindResource("Stx_Listener3"))
        Catch ex As Exception
            text1 = "Retrieving public info for"
            text2 = "listeners..."
        End Try
        ListenerUpdateTxtBl.Visibility = Visibility.Visible
        ListenerUpdateTxtBl.Text = String.Format("{1} {0} {2}", e.ListenerCount, text1, text2)
    End Sub

    ''' <summary>
    ''' Builds its message from the same leading key, Stx_Listener2, as the start and per-listener
    ''' handlers, with a different closing text.
    ''' </summary>
    Private Sub _nearManager_RetrieveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs) Handles _nearManager.RetrieveListenerInfoEnded
        ListenerUpdateProgressBar.IsIndeterminate = False
        ListenerUpdateProgressBar.Value = ListenerUpdateProgressBar.Maximum
        Dim text1 As String
        Dim text2 As String
        Try
            text1 = CStr(Application.Current.FindResource("Stx_Listener2"))
            text2 = CStr(Application.Current.FindResource("Stx_Listener4"))
        Catch ex As Exception
            text1 = "Retrieving public info for"
            text2 = "listeners complete!"
        End Try
        ListenerUpdateTxtBl.Text = String.Format("{1} {0} {2}", e.ListenerCount, text1, text2)
        _listenerGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' Switches the bar to determinate and sets its Maximum on every event, so it tracks
    ''' RetrievedInfoCount out of ListenerCount. For example, 2 of 5 listeners puts it at 40%.
    ''' </summary>
    Private Sub _nearManager_ListenerInfoRetrieved(sender As Object, e As GetListenerInfoEventArgs) Handles _nearManager.ListenerInfoRetrieved
        ListenerUpdateProgressBar.IsIndeterminate = False
        ListenerUpdateProgressBar.Maximum = e.ListenerCount
        ListenerUpdateProgressBar.Value = e.RetrievedInfoCount
        Dim text As String
        Try
            text = CStr(Application.Current.FindResource("Stx_Listener2"))
        Catch ex As Exception
            text = "Retrieving public info for"
        End Try
        ListenerUpdateTxtBl.Text = String.Format("{1} '{0}'!", e.CurrentListener.CharacterName, text)
    End Sub

#End Region

#Region "Listeners Info Statusbar"
    ''' <summary>
    ''' One-shot 3-second timer for the active-listener info strip, started only by
    ''' UpdateActiveListenerInfoEnded.
    ''' </summary>
    Private WithEvents _listenerInfoGuiTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 3)}

    Private Sub _listenerInfoGuiTimer_Tick(sender As Object, e As EventArgs) Handles _listenerInfoGuiTimer.Tick
        _listenerInfoGuiTimer.Stop()
        ListenerInfoProgressBar.Visibility = Visibility.Hidden
        ListenerInfoProgressBar.IsIndeterminate = True
        ListenerInfoStatusTextBl.Visibility = Visibility.Hidden
        ListenerInfoStatusTextBl.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Stopping the timer keeps an earlier pending hide from clearing this new status.
    ''' </summary>
    Private Sub _nearManager_UpdateActiveListenerInfoStarted(sender As Object, e As GetListenerInfoEventArgs) Handles _nearManager.UpdateActiveListenerInfoStarted
        _listenerInfoGuiTimer.Stop()
        ListenerInfoProgressBar.Visibility = Visibility.Visible
        ListenerInfoProgressBar.IsIndeterminate = True
        ListenerInfoStatusTextBl.Visibility = Visibility.Visible
        Dim text As String
        Try
            text = CStr(Application.Current.FindResource("Stx_Listener5"))
        Catch ex As Exception
            text = "Updating active listener's public info..."
        End Try
        ListenerInfoStatusTextBl.Text = String.Format(text)
    End Sub

    ''' <summary>
    ''' Fills the bar, shows the completion text, then starts the 3-second hide.
    ''' </summary>
    Private Sub _nearManager_UpdateActiveListenerInfoEnded(sender As Object, e As GetListenerInfoEventArgs) Handles _nearManager.UpdateActiveListenerInfoEnded
        ListenerInfoProgressBar.IsIndeterminate = False
        ListenerInfoProgressBar.Value = ListenerInfoProgressBar.Maximum
        Dim text As String
        Try
            text = CStr(Application.Current.FindResource("Stx_Listener6"))
        Catch ex As Exception
            text = "Updating of the active listener's public info complete!"
        End Try
        ListenerInfoStatusTextBl.Text = text
        _listenerInfoGuiTimer.Start()
    End Sub

#End Region

#Region "Add new listeners"
    ''' <summary>
    ''' The name is captured and the box cleared and disabled before awaiting, so no second name can
    ''' be typed while validation runs. The box is re-enabled when the Await resumes on the UI
    ''' thread.
    ''' </summary>
    Private Async Sub AddListenerButton_Click(sender As Object, e As RoutedEventArgs) Handles AddListenerButton.Click
        Dim characterName = ListenerNameTextBox.Text
        ListenerNameTextBox.Text = String.Empty
        ListenerNameTextBox.IsEnabled = False
        Await _nearManager.Listeners.AddAndValidateListenersAsync(characterName)
        ListenerNameTextBox.IsEnabled = True
    End Sub

    ''' <summary>
    ''' The pressed button's DataContext is taken as the Listener of its row, and its
    ''' CommandParameter as the TextBox holding the channel name. Nothing is added unless both are
    ''' present.
    ''' </summary>
    Private Sub AddChannelButton_Click(sender As Object, e As RoutedEventArgs)
        If e.OriginalSource IsNot Nothing Then
            Dim pressedButton = CType(e.OriginalSource, Button)
            Dim listener = CType(pressedButton.DataContext, Listener)
            Dim channelTextBox = CType(pressedButton.CommandParameter, TextBox)
            If listener IsNot Nothing AndAlso channelTextBox IsNot Nothing Then
                Dim channel = channelTextBox.Text
                channelTextBox.Text = String.Empty
                _nearManager.Listeners.AddChannelToListener(channel, listener)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only starts the analysis. Progress reaches this window through the LogAnalysis events
    ''' handled further down.
    ''' </summary>
    Private Async Sub AnalyzeChatLogsButton_Click(sender As Object, e As RoutedEventArgs) Handles AnalyzeChatLogsButton.Click
        Await _nearManager.ChatLogs.AnalyzeChatLogsAsync()
    End Sub

    ''' <summary>
    ''' On Delete, the selected rows are copied into a list first, so removing logs does not change
    ''' the collection being iterated. The listener is resolved once, from the first selected log's
    ''' owner, and used for every selected log.
    ''' </summary>
    Private Sub DataGrid_KeyDown(sender As Object, e As KeyEventArgs)
        If e IsNot Nothing AndAlso e.Key = Key.Delete Then
            Dim grid = CType(sender, DataGrid)
            If grid.SelectedItems IsNot Nothing Then
                Dim listener As Listener = Nothing
                Dim allSelectedItems As New List(Of ChannelLogFileInfo)
                For Each logInfo As ChannelLogFileInfo In grid.SelectedItems
                    allSelectedItems.Add(logInfo)
                Next

                For Each logInfo In allSelectedItems
                    If listener Is Nothing Then
                        listener = _nearManager.Listeners.FindListener(logInfo.Owner.CharacterName)
                    End If
                    listener.RemoveLog(logInfo)
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from the click target to the nearest DataGrid. If that grid is
    ''' ListenerDataGrid and the current column is "Chat Channels", the selection is cleared. If the
    ''' click came from another grid, the walk continues to the next DataGrid above it, and the
    ''' selection is cleared if that one is ListenerDataGrid.
    ''' </summary>
    Private Sub ListenerDataGrid_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs) Handles ListenerDataGrid.PreviewMouseUp
        Dim obj As DependencyObject = CType(e.OriginalSource, DependencyObject)
        'Iterate the visual tree to get the parent (DataGrid) of this control
        While ((obj IsNot Nothing) AndAlso Not (TypeOf obj Is DataGrid))
            obj = VisualTreeHelper.GetParent(obj)
        End While

        If obj IsNot Nothing Then
            Dim parentGrid = CType(obj, DataGrid)
            If parentGrid.Name = "ListenerDataGrid" Then
                If parentGrid.CurrentColumn IsNot Nothing AndAlso parentGrid.CurrentColumn.Header = "Chat Channels" Then
                    parentGrid.UnselectAll()
                End If
            Else
                obj = VisualTreeHelper.GetParent(obj)
                While ((obj IsNot Nothing) AndAlso Not (TypeOf obj Is DataGrid))
                    obj = VisualTreeHelper.GetParent(obj)
                End While

                If obj IsNot Nothing Then
                    parentGrid = CType(obj, DataGrid)
                    If parentGrid.Name = "ListenerDataGrid" Then
                        parentGrid.UnselectAll()
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Log Search Statusbar"
    ''' <summary>
    ''' 5-second hide timer for the log search strip, started on complete or cancel and stopped when
    ''' a search starts.
    ''' </summary>
    Private WithEvents _logSearchGuiTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 5)}
    Private Sub _nearManager_LogSearchStart(sender As Object, e As LogSearchEventArgs) Handles _nearManager.LogSearchStart
        _logSearchGuiTimer.Stop()
        LogSearchUpdateProgressBar.Visibility = Visibility.Visible
        LogSearchUpdateProgressBar.IsIndeterminate = True
        Dim text1 As String
        Dim text2 As String
        Dim text3 As String
        Try
            text1 = CStr(Application.Current.FindResource("Stx_LogSearch1"))
            text2 = CStr(Application.Current.FindResource("Stx_LogSearch2"))
            text3 = CStr(Application.Current.FindResource("Stx_Listener3"))
        Catch ex As Exception
            text1 = "Searching for"
            text2 = "chat logs for"
            text3 = "listeners..."
        End Try
        LogSearchUpdateTxtBl.Visibility = Visibility.Visible
        ' Example: 4 invalid logs and 2 listeners give "Searching for 4 chat logs for 2
        ' listeners...".
        LogSearchUpdateTxtBl.Text = String.Format("{2} {0} {3} {1} {4}", e.InvalidLogCount, e.ListenerCount, text1, text2, text3)
    End Sub

    Private Sub _nearManager_LogSearchComplete(sender As Object, e As LogSearchEventArgs) Handles _nearManager.LogSearchComplete
        LogSearchUpdateProgressBar.IsIndeterminate = False
        LogSearchUpdateProgressBar.Value = LogSearchUpdateProgressBar.Maximum
        Dim text1 As String
        Dim text2 As String
        Dim text3 As String
        Try
            text1 = CStr(Application.Current.FindResource("Stx_LogSearch5"))
            text2 = CStr(Application.Current.FindResource("Stx_LogSearch6"))
            text3 = CStr(Application.Current.FindResource("Stx_LogSearch7"))
        Catch ex As Exception
            text1 = "Found"
            text2 = "chat logs -"
            text3 = "invalid..."
        End Try
        ' The total is valid plus invalid. For example, LogCount 10 and InvalidLogCount 3 give
        ' "Found 10 / 13 chat logs - 3 invalid...".
        LogSearchUpdateTxtBl.Text = String.Format("{3} {0} / {1} {4} {2} {5}", e.LogCount, e.LogCount + e.InvalidLogCount, e.InvalidLogCount, text1, text2, text3)
        _logSearchGuiTimer.Start()
    End Sub

    Private Sub _nearManager_LogSearchCancelled(sender As Object, e As LogSearchEventArgs) Handles _nearManager.LogSearchCancelled
        LogSearchUpdateProgressBar.IsIndeterminate = False
        LogSearchUpdateProgressBar.Value = LogSearchUpdateProgressBar.Maximum
        Dim text1 As String
        Dim text2 As String
        Try
            text1 = CStr(Application.Current.FindResource("Stx_LogSearch8"))
            text2 = CStr(Application.Current.FindResource("Stx_LogSearch9"))
        Catch ex As Exception
            text1 = "Search for chat logs cancelled -"
            text2 = "undetermined chat channels..."
        End Try
        ' Only the count of undetermined logs is shown. The bar is still filled so the strip reads
        ' as finished before the timer hides it.
        LogSearchUpdateTxtBl.Text = String.Format("{1} {0} {2}", e.InvalidLogCount, text1, text2)
        _logSearchGuiTimer.Start()
    End Sub

    ''' <summary>
    ''' Unlike the listener timers, this tick leaves the bar determinate rather than indeterminate.
    ''' </summary>
    Private Sub _logSearchGuiTimer_Tick(sender As Object, e As EventArgs) Handles _logSearchGuiTimer.Tick
        _logSearchGuiTimer.Stop()
        LogSearchUpdateProgressBar.Visibility = Visibility.Hidden
        LogSearchUpdateProgressBar.IsIndeterminate = False
        LogSearchUpdateTxtBl.Visibility = Visibility.Hidden
        LogSearchUpdateTxtBl.Text = String.Empty
    End Sub

#End Region

#Region "Log Analysis Statusbar"
    ''' <summary>
    ''' 5-second hide timer for the log analysis strip.
    ''' </summary>
    Private WithEvents _logAnalysisGuiTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 5)}

    ''' <summary>
    ''' The bar stays indeterminate until LogAnalysisStart provides the number of logs.
    ''' </summary>
    Private Sub _nearManager_LogAnalysisInitialization(sender As Object, e As LogAnalysisEventArgs) Handles _nearManager.LogAnalysisInitialization
        _logAnalysisGuiTimer.Stop()
        LogAnalysisUpdateProgressBar.Visibility = Visibility.Visible
        LogAnalysisUpdateProgressBar.IsIndeterminate = True
        LogAnalysisUpdateTxtBl.Visibility = Visibility.Visible
        Dim text As String
        Try
            text = CStr(Application.Current.FindResource("Stx_LogSearch10"))
        Catch ex As Exception
            text = "Initializing chat log analysis..."
        End Try
        LogAnalysisUpdateTxtBl.Text = text
    End Sub

    ''' <summary>
    ''' Setting Maximum to ChatLogCount lets LogAnalyzed use CurrentLog directly as the bar value.
    ''' </summary>
    Private Sub _nearManager_LogAnalysisStart(sender As Object, e As LogAnalysisEventArgs) Handles _nearManager.LogAnalysisStart
        _logAnalysisGuiTimer.Stop()
        LogAnalysisUpdateProgressBar.Visibility = Visibility.Visible
        LogAnalysisUpdateProgressBar.IsIndeterminate = False
        LogAnalysisUpdateProgressBar.Maximum = e.ChatLogCount
        LogAnalysisUpdateTxtBl.Visibility = Visibility.Visible
        Dim text As String
        Try
            text = CStr(Application.Current.FindResource("Stx_LogSearch11"))
        Catch ex As Exception
            text = "Searching chat logs for channels and listeners..."
        End Try
        LogAnalysisUpdateTxtBl.Text = text
    End Sub

    Private Sub _nearManager_LogAnalysisComplete(sender As Object, e As LogAnalysisEventArgs) Handles _nearManager.LogAnalysisComplete
        LogAnalysisUpdateProgressBar.IsIndeterminate = False
        LogAnalysisUpdateProgressBar.Value = LogAnalysisUpdateProgressBar.Maximum
        Dim text1 As String
        Dim text2 As String
        Dim text3 As String
        Try
            text1 = CStr(Application.Current.FindResource("Stx_LogSearch5"))
            text2 = CStr(Application.Current.FindResource("Stx_LogSearch3"))
            text3 = CStr(Application.Current.FindResource("Stx_LogSearch4"))
        Catch ex As Exception
            text1 = "Found"
            text2 = "listeners and"
            text3 = "logs for chat channels!"
        End Try
        ' Channels are reported as a net figure, added minus removed. For example, 2 listeners, 5
        ' added and 1 removed give "Found 2 listeners and 4 logs for chat channels!".
        LogAnalysisUpdateTxtBl.Text = String.Format("{2} {0} {3} {1} {4}", e.ListenersAdded, e.ChannelsAdded - e.ChannelsRemoved, text1, text2, text3)
        _logAnalysisGuiTimer.Start()
    End Sub

    Private Sub _nearManager_LogAnalyzed(sender As Object, e As LogAnalysisEventArgs) Handles _nearManager.LogAnalyzed
        LogAnalysisUpdateProgressBar.Value = e.CurrentLog
        Dim text1 As String
        Dim text2 As String
        Dim text3 As String
        Try
            text1 = CStr(Application.Current.FindResource("Stx_LogSearch12"))
            text2 = CStr(Application.Current.FindResource("Stx_LogSearch13"))
            text3 = CStr(Application.Current.FindResource("Stx_LogSearch14"))
        Catch ex As Exception
            text1 = "Analyzing chat logs..."
            text2 = "listeners;"
            text3 = "chat channels."
        End Try
        ' Example: log 3 of 8 with 1 listener and a net 2 channels gives "Analyzing chat logs... 3
        ' / 8 - 1 listeners; 2 chat channels.".
        LogAnalysisUpdateTxtBl.Text = String.Format("{4} {0} / {1} - {2} {5} {3} {6}", e.CurrentLog, e.ChatLogCount, e.ListenersAdded, e.ChannelsAdded - e.ChannelsRemoved, text1, text2, text3)

    End Sub

    ''' <summary>
    ''' Stops the timer first so it fires once, then hides and empties the analysis strip.
    ''' </summary>
    Private Sub _logAnalysisGuiTimer_Tick(sender As Object, e As EventArgs) Handles _logAnalysisGuiTimer.Tick
        _logAnalysisGuiTimer.Stop()
        LogAnalysisUpdateProgressBar.Visibility = Visibility.Hidden
        LogAnalysisUpdateProgressBar.IsIndeterminate = False
        LogAnalysisUpdateTxtBl.Visibility = Visibility.Hidden
        LogAnalysisUpdateTxtBl.Text = String.Empty
    End Sub
#End Region

#Region "Filter Systems"

    ''' <summary>
    ''' Shows the radar window and moves focus to it without changing this window's visibility.
    ''' </summary>
    Private Sub ShowRadarButton_Click(sender As Object, e As RoutedEventArgs) Handles ShowRadarButton.Click
        _radarWindow.Visibility = Visibility.Visible
        _radarWindow.Focus()
    End Sub

    ''' <summary>
    ''' Passes the combo box's inclusive filter on to the manager's settings.
    ''' </summary>
    Private Sub SystemsSearchComboBox_SetFilter(sender As Object, e As SetFilterEventArgs) Handles SystemsSearchComboBox.SetFilter
        _nearManager.Settings.SetSystemsFilter(e.InclusiveFilter)
    End Sub

#End Region

End Class
