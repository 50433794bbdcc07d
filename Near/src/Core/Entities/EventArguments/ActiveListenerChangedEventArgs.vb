' Event data carrying the listener that was active before a switch and the one active after it,
' both fixed at construction.
Namespace Core.Entities.EventArguments
    Public Class ActiveListenerChangedEventArgs
        Inherits EventArgs

        Private ReadOnly _oldListener As Listener
        Public ReadOnly Property OldListener As Listener
            Get
                Return _oldListener
            End Get
        End Property

        Private ReadOnly _newListener As Listener
        Public ReadOnly Property NewListener As Listener
            Get
                Return _newListener
            End Get
        End Property

        Public Sub New(oldL As Listener, newL As Listener)
            _oldListener = oldL
            _newListener = newL
        End Sub

        Public Overrides Function ToString() As String
            ' Both listeners must be non-null here, because each one's character name is read
            ' directly.
            Return $"Old: {_oldListener.CharacterName}; New: {_newListener.CharacterName}"
        End Function
    End Class
End Namespace
