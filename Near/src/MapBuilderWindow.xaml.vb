' Runs the map builder window and reports progress of the NearManager's data-core load in a status
' bar. It uses the same hide-on-close pattern as the logger window, and stores its state under
' MapBuilderWindowState. DataTableRead events make the progress bar and status text visible and
' report read progress. DataTableLink events then report link progress on the same controls.
' ModifyDataCoreComplete fills the bar and starts a three-second timer, and the first tick of that
' timer stops it, then clears and hides the status controls. Each status label is looked up in
' application resources and falls back to built-in English text if the lookup throws.
Imports System.Windows
Imports Near.Core
Imports System.ComponentModel
Imports Essence.Core

''' <summary>
''' Interaction logic for MapBuilderWindow.xaml
''' </summary>
Partial Public Class MapBuilderWindow
    Private WithEvents _nearManager As NearManager
    Private _CloseWindow As Boolean
    ''' <summary>
    ''' This timer is started only when loading completes and is stopped on its first tick, so it
    ''' acts as a one-shot three-second delay before the status area is hidden.
    ''' </summary>
    Private WithEvents _appLoadingTimer As New System.Windows.Threading.DispatcherTimer With {.Interval = New TimeSpan(0, 0, 3)}

    Property CloseWindow As Boolean
        Get
            Return _CloseWindow
        End Get
        Set(value As Boolean)
            _CloseWindow = value
        End Set
    End Property

    Public Sub New(nearManager As NearManager)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._nearManager = nearManager
    End Sub

    Public Event WindowTrayed(sender As Object, e As EventArgs)

    Private Sub MapBuilderWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Unless CloseWindow is True, the close is cancelled, the window is hidden and
        ' WindowTrayed is raised. The state below is saved in both cases.
        If Not Me.CloseWindow Then
            e.Cancel = True
            Me.Visibility = Windows.Visibility.Hidden

            RaiseEvent WindowTrayed(Me, Nothing)
        End If

        Me._nearManager.AppSettings.MapBuilderWindowState = New Talmedor.Display.WindowStateInfo With {.Maximized = Me.WindowState = Windows.WindowState.Maximized, .Visibility = Me.Visibility, .RelativeLocation = New Point(Me.Left, Me.Top), .ScreenLocation = Me.PointToScreen(New Point(0, 0)), .Size = New Size(Me.Width, Me.Height)}
    End Sub

    Public Sub SaveWindowState()
        Me._nearManager.AppSettings.MapBuilderWindowState = New Talmedor.Display.WindowStateInfo With {.Maximized = Me.WindowState = Windows.WindowState.Maximized, .Visibility = Me.Visibility, .RelativeLocation = New Point(Me.Left, Me.Top), .ScreenLocation = Me.PointToScreen(New Point(0, 0)), .Size = New Size(Me.Width, Me.Height)}
    End Sub

#Region "DataTable related"
    ''' <summary>
    ''' The bar's range is the total number of tables to link, and its value is the count linked so
    ''' far. For example, 4 of 10 fills the bar to 40% and shows "&lt;label&gt; &lt;table&gt; 4 /
    ''' 10...". Visibility is not changed here, so the controls stay as the read phase left them.
    ''' </summary>
    Private Sub _nearManager_DataTableLink(sender As Object, e As DataTableLinkEventArgs) Handles _nearManager.DataTableLink
        Me.StatusProgressBar.Maximum = e.TotalTablesToLinkCount
        Me.StatusProgressBar.Value = e.AllLinkTablesCount
        Dim statusText As String
        Try
            ' FindResource throws when the key is missing, so the catch supplies the default
            ' label.
            statusText = CStr(Application.Current.FindResource("Stx_DataCore1"))
        Catch ex As Exception
            statusText = "Linking static data tables:"
        End Try
        ' Static resource not working at the first iteration for this text
        Me.StatusTxtBl.Text = String.Format("{0} {1} {2} / {3}...", statusText, e.LinkTable.ToString, e.AllLinkTablesCount.ToString, e.TotalTablesToLinkCount.ToString)
    End Sub
    Private Sub _nearManager_DataTableRead(sender As Object, e As DataTableReadEventArgs) Handles _nearManager.DataTableRead
        ' The status controls are hidden at rest and become visible with the first read event.
        Me.StatusProgressBar.Visibility = Windows.Visibility.Visible
        Me.StatusTxtBl.Visibility = Windows.Visibility.Visible
        Me.StatusProgressBar.Maximum = e.TotalTablesToReadCount
        Me.StatusProgressBar.Value = e.AllReadTablesCount
        Dim statusText As String
        Try
            statusText = CStr(Application.Current.FindResource("Stx_DataCore2"))
        Catch ex As Exception
            statusText = "Reading static data tables:"
        End Try
        ' Static resource not working at the first iteration for this text
        Me.StatusTxtBl.Text = String.Format("{0} {1} {2} / {3}...", statusText, e.ReadTable.ToString, e.AllReadTablesCount.ToString, e.TotalTablesToReadCount.ToString)
    End Sub
    Private Sub _nearManager_ModifyDataCoreComplete(sender As Object, e As ModifyDataCoreCompleteEventArgs) Handles _nearManager.ModifyDataCoreComplete
        Dim statusText As String
        Try
            statusText = CStr(Application.Current.FindResource("Stx_DataCore3"))
        Catch ex As Exception
            statusText = "Loading of the datacore complete!"
        End Try
        ' The value is forced to the maximum so the bar shows full, whatever the last count was.
        Me.StatusProgressBar.Value = Me.StatusProgressBar.Maximum
        ' Static resource not working at the first iteration for this text
        Me.StatusTxtBl.Text = String.Format(statusText)
        Me._appLoadingTimer.Start()
    End Sub

    Private Sub _appLoadingTimer_Tick(sender As Object, e As EventArgs) Handles _appLoadingTimer.Tick
        ' The timer is stopped first so this cleanup runs once for each completion, then the bar
        ' is reset to its minimum for the next load.
        Me._appLoadingTimer.Stop()
        Me.StatusProgressBar.Value = Me.StatusProgressBar.Minimum
        Me.StatusProgressBar.Visibility = Windows.Visibility.Hidden
        Me.StatusTxtBl.Text = String.Empty
        Me.StatusTxtBl.Visibility = Windows.Visibility.Hidden
    End Sub


#End Region

End Class
