Namespace Core.Entities.EventArguments
    ''' <summary>
    ''' Totals from a log search. All three counts appear in ToString, e.g. "Listeners: 2 - Logs:
    ''' 15; invalid: 3".
    ''' </summary>
    Public Class LogSearchEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' UInteger, so each count is zero or more; all three fields are ReadOnly and fixed at
        ''' construction.
        ''' </summary>
        Private ReadOnly _listenerCount As UInteger
        Public ReadOnly Property ListenerCount As UInteger
            Get
                Return _listenerCount
            End Get
        End Property
        ''' <summary>
        ''' The class does not relate this value to InvalidLogCount, so whether invalid logs are
        ''' included in LogCount depends on the caller.
        ''' </summary>
        Private ReadOnly _logCount As UInteger
        Public ReadOnly Property LogCount As UInteger
            Get
                Return _logCount
            End Get
        End Property
        Private ReadOnly _invalidLogCount As UInteger
        Public ReadOnly Property InvalidLogCount As UInteger
            Get
                Return _invalidLogCount
            End Get
        End Property

        ''' <summary>
        ''' Arguments are stored in the order listener, log, invalid; because the parameters are
        ''' UInteger, a negative count cannot be passed.
        ''' </summary>
        Public Sub New(listenerCount As UInteger, logCount As UInteger, invalidLogCount As UInteger)
            _listenerCount = listenerCount
            _logCount = logCount
            _invalidLogCount = invalidLogCount
        End Sub

        ''' <summary>
        ''' The counts fill the placeholders in constructor order, so New LogSearchEventArgs(0, 0,
        ''' 0) gives "Listeners: 0 - Logs: 0; invalid: 0".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("Listeners: {0} - Logs: {1}; invalid: {2}", _listenerCount, _logCount, _invalidLogCount)
        End Function
    End Class
End Namespace
