' Progress data for a chat log analysis pass: the total number of logs, the current log's
' position, how many channels and listeners have been added, and how many channels have been
' removed. All five counts are unsigned and set once in the constructor.
Namespace Core.Entities.EventArguments
    Public Class LogAnalysisEventArgs
        Inherits EventArgs

        Private ReadOnly _chatLogCount As UInteger
        Public ReadOnly Property ChatLogCount As UInteger
            Get
                Return _chatLogCount
            End Get

        End Property

        Private ReadOnly _currentLog As UInteger
        Public ReadOnly Property CurrentLog As UInteger
            Get
                Return _currentLog
            End Get

        End Property

        Private ReadOnly _channelsAdded As UInteger
        Public ReadOnly Property ChannelsAdded As UInteger
            Get
                Return _channelsAdded
            End Get

        End Property

        Private ReadOnly _listenersAdded As UInteger
        Public ReadOnly Property ListenersAdded As UInteger
            Get
                Return _listenersAdded
            End Get

        End Property

        Private ReadOnly _channelsRemoved As UInteger
        Public ReadOnly Property ChannelsRemoved As UInteger
            Get
                Return _channelsRemoved
            End Get
        End Property

        ''' <summary>
        ''' All five parameters are UInteger, so passing two of them in swapped order still compiles
        ''' without any warning.
        ''' </summary>
        Public Sub New(chatLogCount As UInteger, currentLog As UInteger, channelsAdded As UInteger, listenersAdded As UInteger, channelsRemoved As UInteger)
            _chatLogCount = chatLogCount
            _currentLog = currentLog
            _channelsAdded = channelsAdded
            _listenersAdded = listenersAdded
            _channelsRemoved = channelsRemoved
        End Sub

        Public Overrides Function ToString() As String
            ' Shows only progress through the logs, e.g. current 4 of 12 gives "Logs: 4 / 12"; the
            ' added and removed counts are left out.
            Return String.Format("Logs: {0} / {1}", _currentLog, _chatLogCount)
        End Function
    End Class
End Namespace
