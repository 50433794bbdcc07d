Namespace Core

    ''' <summary>
    ''' Recognizes the names the game gives its local channel and its game log in the client
    ''' languages (English, German, French, Russian).
    ''' </summary>
    Public NotInheritable Class ApplicationHelper

#Region "Fields"
        Private Shared ReadOnly _localNames As String() = {"Local", "Lokal", "Локальный"}
        Private Shared ReadOnly _gameLogNames As String() = {"GameLog", "Spielprotokoll", "Journal de jeu", "Игровой журнал"}
#End Region

        Private Sub New()
        End Sub

#Region "Methods"

        ''' <summary>
        ''' Returns whether the channel name is the game log, in any client language.
        ''' </summary>
        Public Shared Function IsGameLogName(channelName As String) As Boolean
            Return channelName IsNot Nothing AndAlso
                _gameLogNames.Any(Function(n) String.Equals(n, channelName.Trim(), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Returns whether the channel name is the local channel, in any client language.
        ''' </summary>
        Public Shared Function IsLocalName(channelName As String) As Boolean
            Return channelName IsNot Nothing AndAlso
                _localNames.Any(Function(n) String.Equals(n, channelName.Trim(), StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Returns whether a log file name belongs to the local channel: chat log files are named
        ''' "&lt;channel&gt;_&lt;date&gt;_&lt;time&gt;....txt".
        ''' </summary>
        Public Shared Function ContainsLocalName(fileName As String) As Boolean
            Return fileName IsNot Nothing AndAlso
                _localNames.Any(Function(n) fileName.StartsWith(n & "_", StringComparison.OrdinalIgnoreCase))
        End Function

#End Region

    End Class

End Namespace
