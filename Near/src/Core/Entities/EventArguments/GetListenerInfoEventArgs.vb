' Progress data for retrieving listener info: the total number of listeners, how many have had
' their info retrieved so far, and the listener currently being processed. Both counts are
' unsigned.
Namespace Core.Entities.EventArguments
    Public Class GetListenerInfoEventArgs
        Inherits EventArgs

        Private ReadOnly _listenerCount As UInteger
        Public ReadOnly Property ListenerCount As UInteger
            Get
                Return _listenerCount
            End Get

        End Property

        Private ReadOnly _retrievedInfoCount As UInteger
        Public ReadOnly Property RetrievedInfoCount As UInteger
            Get
                Return _retrievedInfoCount
            End Get

        End Property

        Private ReadOnly _currentListener As Listener
        Public ReadOnly Property CurrentListener As Listener
            Get
                Return _currentListener
            End Get

        End Property


        Public Sub New(listenerCount As UInteger, retrievedInfoCount As UInteger, cl As Listener)
            _listenerCount = listenerCount
            _retrievedInfoCount = retrievedInfoCount
            _currentListener = cl
        End Sub

        Public Overrides Function ToString() As String
            ' Renders the retrieved count over the total, e.g. 3 and 10 give "3 / 10"; the current
            ' listener is left out.
            Return String.Format("{0} / {1}", _retrievedInfoCount, _listenerCount)
        End Function
    End Class
End Namespace
