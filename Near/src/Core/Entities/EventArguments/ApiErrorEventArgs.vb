' Event data wrapping a single API error message. ToString returns the message unchanged, so the
' args can be shown or logged directly.
Namespace Core.Entities.EventArguments
    Public Class ApiErrorEventArgs
        Inherits EventArgs

        Private ReadOnly _errorMessage As String
        Public ReadOnly Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get

        End Property


        Public Sub New(eMsg As String)
            _errorMessage = eMsg
        End Sub

        Public Overrides Function ToString() As String
            Return _errorMessage
        End Function

    End Class
End Namespace
