Namespace Deployment
    Public Class ServerInformation

        ''' <summary>
        ''' The username associated with the server.
        ''' </summary>
        Public ReadOnly Property UserName As String

        ''' <summary>
        ''' The password of the <see cref="UserName"/>.
        ''' </summary>
        Public ReadOnly Property Password As String

        ''' <summary>
        ''' The url associated with the server.
        ''' </summary>
        Public ReadOnly Property Url As String

        ''' <summary>
        ''' One can create a <see cref="ServerInformation"/> instance by specifying only the url, the subsequently left <see cref="UserName"/> and <see cref="Password"/> properties will be associated
        ''' with null references.
        ''' </summary>
        ''' <param name="url">The url of the server.</param>
        Public Sub New(ByVal url As String)
            Me.Url = url
        End Sub

        ''' <summary>
        ''' One can create a <see cref="ServerInformation"/> instance by specifying the url, username, and password of a server.
        ''' </summary>
        ''' <param name="userName">The username of the server.</param>
        ''' <param name="password">The password of the server.</param>
        ''' <param name="url">The url of the server.</param>
        Public Sub New(ByVal userName As String, ByVal password As String, ByVal url As String)
            Me.UserName = userName
            Me.Password = password
            Me.Url = url
        End Sub

        ''' <summary>
        ''' A string representation of a <see cref="ServerInformation"/> instance. The representation reveals the associated url and the username (not the password for security reasons).
        ''' </summary>
        ''' <returns>A formatted string representation of the specific <see cref="ServerInformation"/> instance.</returns>
        Public Overrides Function ToString() As String
            Return $"{Url} -- {UserName}"
        End Function

    End Class
End Namespace
