' Runs an action once after a quiet period. Each Nudge restarts a DispatcherTimer's full interval,
' so the action fires only when no nudge arrives within the interval. A Tick, Complete or Cancel
' stops the timer and freezes RunTime. Complete also runs the action at once if a countdown was
' pending, while Cancel drops it. Ticks are raised on the dispatcher of the thread that created
' the instance.
Imports System.Windows.Threading

Namespace Util
    Public Class KeepAliveTimer

        Private WithEvents _timer As DispatcherTimer

        Private _startTime As Date
        Private _runTime As TimeSpan?

        Private ReadOnly _action As Action
        Private _isRunning As Boolean

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return _isRunning
            End Get
        End Property

        Public ReadOnly Property RunTime() As TimeSpan
            Get
                ' While a countdown is pending, _runTime is Nothing, so the time since the first
                ' nudge is reported. After a stop, the frozen value is returned.
                Dim running As Boolean? = If(_runTime Is Nothing, True, False)
                Return IIf(running, Date.UtcNow.Subtract(_startTime), _runTime)
            End Get
        End Property

        Public ReadOnly Property Interval As TimeSpan
            Get
                Return If(_timer IsNot Nothing, _timer.Interval, TimeSpan.Zero)
            End Get
        End Property

        Public Sub New(interval As TimeSpan, action As Action)


            _action = action
            _timer = New DispatcherTimer() With {
                .Interval = interval
            }

        End Sub

        ''' <summary>
        ''' Reuses the caller's timer when the interval matches, so the passed action is then
        ''' ignored. Otherwise the old timer is cancelled and replaced.
        ''' </summary>
        Public Shared Sub Nudge(ByRef kat As KeepAliveTimer, interval As TimeSpan, action As Action)
            If kat Is Nothing Then kat = New KeepAliveTimer(interval, action)
            If kat.Interval <> interval Then
                kat.Cancel()
                kat = New KeepAliveTimer(interval, action)
            End If
            kat.Nudge()
        End Sub

        Private Sub _timer_Tick(sender As Object, e As EventArgs) Handles _timer.Tick
            _isRunning = False
            _timer.Stop()
            _runTime = Date.UtcNow.Subtract(_startTime)
            _action.Invoke()
        End Sub

        Public Sub Nudge()

            If Not _isRunning Then
                ' Not running so start it.
                _startTime = Date.UtcNow
                _runTime = Nothing
                _timer.Start()
                _isRunning = True
            Else
                'Already running so increase run time by running from zero again.
                _timer.Stop()
                ' Stop then Start restarts the interval from zero. _startTime is left alone so
                ' RunTime covers the whole burst of nudges.
                _timer.Start()
            End If

        End Sub

        Public Sub Cancel()
            _timer.Stop()
            _isRunning = False
            _runTime = Date.UtcNow.Subtract(_startTime)
        End Sub

        Public Sub Complete()

            _timer.Stop()

            If _isRunning Then
                _isRunning = False
                _runTime = Date.UtcNow.Subtract(_startTime)
                _action.Invoke()
            End If

        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("Running: {0} - Running Time: {1}", _isRunning, RunTime.ToString)
        End Function

    End Class
End Namespace
