Namespace Web.Torrent.Bencoding
    ''' <summary>
    ''' Raised for bencoded data that is not well formed.
    ''' </summary>
    Public Class BencodingException
        Inherits Exception

        Public Sub New(msg As String)
            MyBase.New(msg)
        End Sub
    End Class
End Namespace
