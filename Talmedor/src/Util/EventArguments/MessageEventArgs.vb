Namespace Util.EventArguments
    ''' <summary>
    ''' EventArgs carrying a text message.
    ''' </summary>
    Public Class MessageEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The message of the event.
        ''' </summary>
        Public ReadOnly Property Message As String

        Public Sub New(msg As String)
            Message = msg
        End Sub
    End Class
End Namespace
