Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports Services.EveOnline.EndPoints

Namespace EveOnline.Util

    ''' <summary>
    ''' Exposes the game server status for data binding: a status text, a player count, a status
    ''' image and a UTC clock. Each of these raises PropertyChanged only when its value changes.
    ''' </summary>
    Public Class ServerStatusInfo
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' CallerMemberName supplies the calling property's name, so the setters below call this
        ''' with no argument.
        ''' </summary>
        Protected Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Shown until a check succeeds, and restored whenever a check returns errors.
        ''' </summary>
        Private _serverStatus As String = "Unknown"
        Private _onlinePlayers As String = "Unknown"
        Private _statusImage As BitmapImage

        Public Property ServerStatus() As String
            Get
                Return _serverStatus
            End Get
            Private Set(ByVal value As String)
                If _serverStatus <> value Then
                    _serverStatus = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property OnlinePlayers() As String
            Get
                Return _onlinePlayers
            End Get
            Private Set(ByVal value As String)
                If _onlinePlayers <> value Then
                    _onlinePlayers = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public Property StatusImage() As BitmapImage
            Get
                Return _statusImage
            End Get
            Private Set(ByVal value As BitmapImage)
                ' This is a reference comparison. Every check builds a new BitmapImage, so
                ' StatusImage raises PropertyChanged on each check even when the picture is the
                ' same.
                If _statusImage IsNot value Then
                    _statusImage = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        Private _eveTime As Date
        ''' <summary>
        ''' One second drives both the clock step and the delay before the first check; _period
        ''' spaces later checks five minutes apart.
        ''' </summary>
        Private ReadOnly _second As New TimeSpan(0, 0, 1)
        Private ReadOnly _period As New TimeSpan(0, 5, 0)

        Public Property EveTime() As Date
            Get
                Return _eveTime
            End Get
            Set(value As Date)
                If _eveTime <> value Then
                    _eveTime = value
                    OnPropertyChanged()
                End If
            End Set
        End Property

        ReadOnly _serverEndPoint As New ServerEndPoint()

        ''' <summary>
        ''' DispatcherTimer raises Tick on the dispatcher of the thread that creates this object.
        ''' The handlers, and the PropertyChanged events they cause, therefore run there.
        ''' </summary>
        Private WithEvents _initialTimer As New DispatcherTimer
        Private WithEvents _periodTimer As New DispatcherTimer
        Private WithEvents _eveTimeTimer As New DispatcherTimer With {.Interval = _second}
        ''' <summary>
        ''' Captured at construction and used for the "n0" player count. For example, 23456 becomes
        ''' "23,456" under en-US.
        ''' </summary>
        ReadOnly _currentCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ReadOnly _myAssembly As Assembly = Reflection.Assembly.GetExecutingAssembly

        Public Sub New(Optional ByVal checkPeriodically As Boolean = True)
            ' Set default image.

            Dim bg = New BitmapImage
            bg.BeginInit()
            bg.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Unknown.png", _myAssembly.GetName().Name))
            ' OnLoad decodes the whole stream during EndInit, so the image no longer needs the
            ' resource stream afterwards.
            bg.CacheOption = BitmapCacheOption.OnLoad
            bg.EndInit()

            StatusImage = bg
            ' Read from the clock only once, here. Afterwards the clock advances only by one
            ' second per _eveTimeTimer tick.
            EveTime = TimeZoneInfo.ConvertTimeToUtc(Date.Now)

            ' With False, no timer runs, neither the checks nor the clock, so the caller must call
            ' CheckServerStatus itself.
            If checkPeriodically Then
                ' Set and start the initial timer when initialized.
                ' Will fire one second after Start() is called.

                _initialTimer.Interval = _second
                _initialTimer.Start()
            End If
        End Sub

        Private Sub _eveTimeTimer_Tick(sender As Object, e As EventArgs) Handles _eveTimeTimer.Tick
            ' Update eve time when _eveTimeTimer fires.

            EveTime += _second
        End Sub

        ''' <summary>
        ''' Always returns True; a failed request shows up only as the "Unknown" values and image.
        ''' </summary>
        Public Async Function CheckServerStatus() As Task(Of Boolean)
            ' Check the server status.

            Dim serverResponse = Await _serverEndPoint.GetServerStatusResponseAsync(False, Nothing)

            ' Return server status and number of online players.

            If serverResponse.Errors.Count <> 0 Then

                ServerStatus = "Unknown"
                OnlinePlayers = "Unknown"

                Dim bg = New BitmapImage
                bg.BeginInit()
                bg.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Unknown.png", _myAssembly.GetName().Name))
                bg.CacheOption = BitmapCacheOption.OnLoad
                bg.EndInit()

                StatusImage = bg

            Else

                ' IIf returns Object, hence the CType back to String.
                ServerStatus = CType(IIf(serverResponse.ResponseData.ServerOpen, "Online", "Offline"), String)
                OnlinePlayers = serverResponse.ResponseData.OnlinePlayers.ToString("n0", _currentCulture)

                Dim bg = New BitmapImage
                bg.BeginInit()
                If serverResponse.ResponseData.ServerOpen Then
                    bg.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Online.png", _myAssembly.GetName().Name))
                    bg.CacheOption = BitmapCacheOption.OnLoad
                    bg.EndInit()

                    StatusImage = bg
                Else
                    bg.StreamSource = _myAssembly.GetManifestResourceStream(String.Format("{0}.Offline.png", _myAssembly.GetName().Name))
                    bg.CacheOption = BitmapCacheOption.OnLoad
                    bg.EndInit()

                    StatusImage = bg
                End If
            End If

            Return True
        End Function

        Private Async Sub _initialTimer_Tick(sender As Object, e As EventArgs) Handles _initialTimer.Tick
            ' Stop the current timer.

            _initialTimer.Stop()

            ' The periodic timer and the clock start only after this first check finishes. The
            ' next check therefore comes five minutes after this one completes.
            Await CheckServerStatus()

            ' Start the period timer.

            _periodTimer.Interval = _period
            _periodTimer.Start()

            ' Start the eve time timer.

            _eveTimeTimer.Start()
        End Sub

        Private Async Sub _periodTimer_Tick(sender As Object, e As EventArgs) Handles _periodTimer.Tick
            Await CheckServerStatus()
        End Sub

    End Class

End Namespace
