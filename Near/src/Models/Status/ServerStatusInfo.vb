' Tracks game server status for UI binding: status text, player count, a status image and a
' running UTC clock, each raising PropertyChanged only when its value changes. The constructor
' shows the embedded Unknown.png image and seeds the clock. If periodic checks are on, it starts a
' one-second timer whose single tick awaits the first status query and then starts the five-minute
' poll timer and the one-second clock timer. CheckServerStatus maps the ESI response code, or a
' failure, to the text and an embedded image.
Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports Near.ESI

Namespace Models.Status
Public Class ServerStatusInfo
    Implements ComponentModel.INotifyPropertyChanged

#Region "implementation of INotifyPropertyChanged"

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills propName with the calling property's name, so each setter calls this
    ''' with no argument.
    ''' </summary>
    Protected Sub OnPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

#End Region 'implementation of INotifyPropertyChanged

#Region "status properties"

    Private _serverStatus As String = "Unknown"

    Public Property ServerStatus As String
        Get
            Return _serverStatus
        End Get
        Private Set(value As String)
            ' Notifies bindings only on a real change, so repeated polls that return the same
            ' status raise no event.
            If _serverStatus <> value Then
                _serverStatus = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Private _onlinePlayers As String = "Unknown"

    Public Property OnlinePlayers As String
        Get
            Return _onlinePlayers
        End Get
        Private Set(value As String)
            If _onlinePlayers <> value Then
                _onlinePlayers = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Private _statusImage As BitmapImage
    ''' <summary>
    ''' _second serves as both the first-check delay and the clock step; _period is the five-minute
    ''' polling interval.
    ''' </summary>
    Private ReadOnly _second As New TimeSpan(0, 0, 1)
    Private ReadOnly _period As New TimeSpan(0, 5, 0)

    Public Property StatusImage As BitmapImage
        Get
            Return _statusImage
        End Get
        Private Set(value As BitmapImage)
            ' This is a reference comparison, and each check builds a new BitmapImage, so the
            ' event fires on every check even when the status is unchanged.
            If _statusImage IsNot value Then
                _statusImage = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Private _eveTime As Date

    Public Property EveTime As Date
        Get
            Return _eveTime
        End Get
        Set(value As Date)
            ' Unlike the other properties, this setter is public, so callers can also set the
            ' clock directly.
            If _eveTime <> value Then
                _eveTime = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to the Tick events. The clock timer's
    ''' interval is set here, while the other two get theirs when they are started.
    ''' </summary>
    Private WithEvents _initialTimer As New DispatcherTimer
    Private WithEvents _periodTimer As New DispatcherTimer
    Private WithEvents _eveTimeTimer As New DispatcherTimer With {.Interval = _second}
    ''' <summary>
    ''' Captured once at construction from the constructing thread; it is used to format the player
    ''' count with group separators.
    ''' </summary>
    Private ReadOnly _currentCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
    Private ReadOnly _myAssembly As Assembly = Assembly.GetExecutingAssembly

#End Region 'status properties

#Region "constructor"

    Public Sub New(Optional checkPeriodically As Boolean = True)
        Dim initialImage = New BitmapImage
        initialImage.BeginInit()
        ' The resource name is the assembly name plus ".Unknown.png", so an assembly named Near
        ' reads Near.Unknown.png.
        initialImage.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Unknown.png", _myAssembly.GetName.Name))
        ' OnLoad reads the whole image into memory at EndInit, so the bitmap no longer needs the
        ' stream afterwards.
        initialImage.CacheOption = BitmapCacheOption.OnLoad
        initialImage.EndInit()
        StatusImage = initialImage

        ' The clock is read from the system only here. After this it moves forward solely by timer
        ' ticks.
        EveTime = TimeZoneInfo.ConvertTimeToUtc(Date.Now)

        ' With checkPeriodically False, no timer starts. Status then stays Unknown and EveTime
        ' stays fixed unless the caller calls CheckServerStatus or sets EveTime.
        If checkPeriodically Then
            _initialTimer.Interval = _second
            _initialTimer.Start()
        End If
    End Sub

#End Region 'constructor

#Region "eve time timer"

    ''' <summary>
    ''' Adds exactly one second per tick and never re-reads the system clock, so any tick delays
    ''' build up over time.
    ''' </summary>
    Private Sub _eveTimeTimer_Tick(sender As Object, e As EventArgs) Handles _eveTimeTimer.Tick
        EveTime = EveTime + _second
    End Sub

#End Region 'eve time timer

#Region "check server status methods"

    ''' <summary>
    ''' Uses the WithHttpInfo call so it can branch on the status code. It returns True on every
    ''' path because all exceptions are caught below.
    ''' </summary>
    Public Async Function CheckServerStatus() As Task(Of Boolean)
        Dim getStatusTask As Task(Of Near.ESI.Client.ApiResponse(Of Near.ESI.Model.GetStatusOk))
        Dim api = New ESI.Api.StatusApi(EsiHelper.Config)

        Try
            getStatusTask = api.GetStatusAsyncWithHttpInfo(Nothing, Nothing)
            Dim getStatus = Await getStatusTask
            Select Case getStatus.StatusCode
                ' A 503 reply is shown as Offline, the same as a failed call.
                Case 503
                    ServerStatus = "Offline"
                    OnlinePlayers = "Unknown"
                    Dim savedImage = New BitmapImage
                    savedImage.BeginInit()
                    savedImage.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Offline.png", _myAssembly.GetName.Name))
                    savedImage.CacheOption = BitmapCacheOption.OnLoad
                    savedImage.EndInit()
                    StatusImage = savedImage

                Case 200
                    ServerStatus = "Online"
                    ' Players is nullable. A 200 reply without a count shows "0", and 23456 under
                    ' en-US culture shows "23,456".
                    If getStatus.Data.Players.HasValue Then
                        OnlinePlayers = getStatus.Data.Players.Value.ToString("n0", _currentCulture)
                    Else
                        OnlinePlayers = "0"
                    End If
                    Dim savedImage = New BitmapImage
                    savedImage.BeginInit()
                    savedImage.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Online.png", _myAssembly.GetName.Name))
                    savedImage.CacheOption = BitmapCacheOption.OnLoad
                    savedImage.EndInit()
                    StatusImage = savedImage

                ' Any other status code leaves both texts as Unknown.
                Case Else
                    ServerStatus = "Unknown"
                    OnlinePlayers = "Unknown"
                    Dim savedImage = New BitmapImage
                    savedImage.BeginInit()
                    savedImage.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Unknown.png", _myAssembly.GetName.Name))
                    savedImage.CacheOption = BitmapCacheOption.OnLoad
                    savedImage.EndInit()
                    StatusImage = savedImage

            End Select
        Catch ex As Exception
            ' Any exception, whether from the request or from loading the image, is shown as
            ' Offline rather than Unknown.
            ServerStatus = "Offline"
            OnlinePlayers = "Unknown"
            Dim savedImage = New BitmapImage
            savedImage.BeginInit()
            savedImage.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Offline.png", _myAssembly.GetName.Name))
            savedImage.CacheOption = BitmapCacheOption.OnLoad
            savedImage.EndInit()
            StatusImage = savedImage
        End Try

        Return True
    End Function

#End Region 'check server status methods

#Region "timers"

    Private Async Sub _initialTimer_Tick(sender As Object, e As EventArgs) Handles _initialTimer.Tick
        ' Stopping first makes this a one-shot tick, so the initial check runs only once.
        _initialTimer.Stop()
        Await CheckServerStatus()
        ' The poll timer starts only after the first check has finished. The next check therefore
        ' comes five minutes after that one completes.
        _periodTimer.Interval = _period
        _periodTimer.Start()
        ' The clock starts ticking only here, so it stays at its seeded value until the first
        ' check completes.
        _eveTimeTimer.Start()
    End Sub

    Private Async Sub _periodTimer_Tick(sender As Object, e As EventArgs) Handles _periodTimer.Tick
        Await CheckServerStatus()
    End Sub

#End Region 'timers
End Class
End Namespace
