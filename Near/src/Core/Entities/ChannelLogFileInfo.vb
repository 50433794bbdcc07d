' Tracks one chat channel's log file for a listener and classifies it as Invalid, Exists or
' Current, based on when the session started relative to a daily 11:00 cutoff. AddLfi attaches a
' log file info, takes its channel name and starts a one-second dispatcher timer. Each timer tick
' recomputes State and raises a change notification only when the value differs from the last one
' seen. RemoveChatLog closes the file, clears the reference and stops the timer. Instances sort by
' channel name, ignoring case.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports Talmedor.Util

Namespace Core.Entities
    <Serializable()>
    Public Class ChannelLogFileInfo
        Inherits NotifyPropertyChangedExtObject
        Implements IComparable(Of ChannelLogFileInfo)

        Public Function CompareTo(other As ChannelLogFileInfo) As Integer Implements IComparable(Of ChannelLogFileInfo).CompareTo

            ' Ordering ignores case under the invariant culture; other must not be Nothing,
            ' because its field is read directly.
            Return String.Compare(_channelName, other._channelName, StringComparison.InvariantCultureIgnoreCase)
        End Function
        ''' <summary>
        ''' This field is not serialized, so a deserialized instance has no log file info and
        ''' reports Invalid until AddLfi runs again.
        ''' </summary>
        <NonSerialized()> Private _lfi As LogFileInfo
        Private _channelName As String
        Private _owner As Listener

        Public Property ChannelName As String
            Set(value As String)
                ' VB string equality treats Nothing and an empty string as equal, so switching
                ' between those two values raises no notification.
                If _channelName = value Then Return
                _channelName = value
                OnPropertyChanged()
            End Set
            Get
                Return _channelName
            End Get
        End Property

        Public Property Owner As Listener
            Set(value As Listener)
                If _owner Is value Then Exit Property
                _owner = value
                OnPropertyChanged()
            End Set
            Get
                Return _owner
            End Get
        End Property

        Public Property Lfi As LogFileInfo
            Private Set(value As LogFileInfo)
                If _lfi Is value Then Exit Property
                _lfi = value
                OnPropertyChanged()
                ' State is computed from _lfi, so anything bound to State has to be told that it
                ' changed as well.
                OnPropertyChanged("State")
            End Set
            Get
                Return _lfi
            End Get
        End Property

        <NonSerialized()> Private _currentState As Enums.ChannelLogFileInfoStates
        Public ReadOnly Property State As Enums.ChannelLogFileInfoStates
            Get
                ' The cutoff is 11:00 on today's date, compared against UTC now; before that
                ' moment the previous day's 11:00 is used instead. For example, at 09:00 a session
                ' begun at 12:00 the day before is Current, while one begun at 10:00 the day
                ' before is Exists; at 13:00 both are Exists.
                Dim dayStart = DateTime.Today
                dayStart = dayStart.AddHours(11)
                Dim yesterday = dayStart - New TimeSpan(1, 0, 0, 0)
                ' A missing log info or a log file that no longer exists gives Invalid before any
                ' time comparison is made.
                If _lfi Is Nothing OrElse Not _lfi.FileInfo.Exists OrElse yesterday = DateTime.MinValue Then Return Enums.ChannelLogFileInfoStates.Invalid
                If dayStart > DateTime.UtcNow Then
                    If _lfi.SessionStarted < yesterday Then
                        Return Enums.ChannelLogFileInfoStates.Exists
                    Else
                        Return Enums.ChannelLogFileInfoStates.Current
                    End If

                Else
                    If _lfi.SessionStarted < dayStart Then
                        Return Enums.ChannelLogFileInfoStates.Exists
                    Else
                        Return Enums.ChannelLogFileInfoStates.Current
                    End If
                End If
            End Get
        End Property

        Public Sub New(chName As String, owner As Listener)
            ChannelName = chName
            Me.Owner = owner
        End Sub

        ''' <summary>
        ''' WithEvents plus the Handles clause wires up Tick automatically, and this also applies to
        ''' each new instance assigned to the field.
        ''' </summary>
        <NonSerialized()> Private WithEvents _stateCheckTimer As DispatcherTimer
        Public Sub AddLfi(logFileInfo As LogFileInfo)
            Lfi = logFileInfo
            ' Lfi is assigned even when it is Nothing; without a non-blank channel name, no timer
            ' is started.
            If _lfi Is Nothing OrElse String.IsNullOrWhiteSpace(_lfi.ChannelName) Then Return
            If _channelName <> _lfi.ChannelName Then ChannelName = _lfi.ChannelName
            ' The timer is created on the application dispatcher so its ticks run on the UI
            ' thread. Any previous timer is stopped first, so only one timer drives this instance.
            Application.Current.Dispatcher.BeginInvoke(
                Sub()
                    If _stateCheckTimer IsNot Nothing Then _stateCheckTimer.Stop()
                    _stateCheckTimer = New DispatcherTimer() With {.Interval = New TimeSpan(0, 0, 1)}
                    _stateCheckTimer.Start()
                End Sub)
        End Sub

        Public Sub RemoveChatLog()
            ' The file is closed before the reference is dropped; clearing Lfi also raises State,
            ' which then reads Invalid.
            If _lfi IsNot Nothing Then _lfi.CloseLogFile()
            Lfi = Nothing
            Application.Current.Dispatcher.BeginInvoke(
                Sub()
                    If _stateCheckTimer IsNot Nothing Then _stateCheckTimer.Stop()
                End Sub)
        End Sub

        Private Sub _stateCheckTimer_Tick(sender As Object, e As EventArgs) Handles _stateCheckTimer.Tick
            ' State is recomputed from the clock on every read, so this poll is what turns the
            ' 11:00 rollover into a notification. Comparing against the cached value avoids
            ' raising the notification every second.
            If _currentState = State Then Return
            _currentState = State
            OnPropertyChanged("State")
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0} - {1}", State.ToString(), _channelName)
        End Function
    End Class
End Namespace
