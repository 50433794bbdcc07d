' Shows the shared NearManager's log messages in a console text box, and hides the window instead
' of closing it unless CloseWindow is set. Each NewLogMessage event appends one timestamped line,
' and the TextChanged handler scrolls to the end so the newest line stays in view. The window's
' maximized flag, visibility, position, screen origin and size are written to the manager's
' AppSettings both while it is closing and whenever SaveWindowState is called.
Imports System.Windows
Imports System.Windows.Controls
Imports Near.Core
Imports Talmedor.Deployment.EventArguments

''' <summary>
''' Interaction logic for LoggerWindow.xaml
''' </summary>
Partial Public Class LoggerWindow
    Private WithEvents _nearManager As NearManager
    Private _CloseWindow As Boolean
    Public Event WindowTrayed(sender As Object, e As EventArgs)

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

    Private Sub LoggerWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Unless CloseWindow was set to True beforehand, the close is cancelled, the window is
        ' hidden and WindowTrayed is raised with no event args.
        If Not Me.CloseWindow Then
            e.Cancel = True
            Me.Visibility = Windows.Visibility.Hidden
            RaiseEvent WindowTrayed(Me, Nothing)
        End If

        ' This runs whether or not the close was cancelled, so a hidden window is saved with
        ' Visibility Hidden.
        Me._nearManager.AppSettings.LoggerWindowState = New Talmedor.Display.WindowStateInfo With {.Maximized = Me.WindowState = Windows.WindowState.Maximized, .Visibility = Me.Visibility, .RelativeLocation = New Point(Me.Left, Me.Top), .ScreenLocation = Me.PointToScreen(New Point(0, 0)), .Size = New Size(Me.Width, Me.Height)}
    End Sub

    Public Sub SaveWindowState()
        Me._nearManager.AppSettings.LoggerWindowState = New Talmedor.Display.WindowStateInfo With {.Maximized = Me.WindowState = Windows.WindowState.Maximized, .Visibility = Me.Visibility, .RelativeLocation = New Point(Me.Left, Me.Top), .ScreenLocation = Me.PointToScreen(New Point(0, 0)), .Size = New Size(Me.Width, Me.Height)}
    End Sub

    Private Sub _nearManager_NewLogMessage(sender As Object, e As LogMessageEventArgs) Handles _nearManager.NewLogMessage
        ' Each message becomes one line, formatted as "<day-month-year 24-hour time>: message".
        Me.ConsoleTxtB.Text &= String.Format("<{0}>: {1}" & vbCrLf, e.Message.LogTime.ToString("dd-MM-yyyy HH:mm:ss"), e.Message.Message)
    End Sub

    Private Sub ConsoleTxtB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles ConsoleTxtB.TextChanged
        Me.ConsoleTxtB.ScrollToEnd()
    End Sub
End Class
