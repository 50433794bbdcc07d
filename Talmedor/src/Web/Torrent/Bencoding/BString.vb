Imports System.Text
Imports Talmedor.Web.Torrent.Bencoding.Enums

Namespace Web.Torrent.Bencoding
    ''' <summary>
    ''' A bencoded byte string, "&lt;length&gt;:&lt;bytes&gt;", read as UTF-8 text.
    ''' </summary>
    Public Class BString
        Implements IBElement

        ''' <summary>
        ''' Text that the decoder gets by reading the element's bytes as UTF-8.
        ''' </summary>
        Public ReadOnly Property Content As String

        Public ReadOnly Property Type As BencodingTypes Implements IBElement.Type
            Get
                Return BencodingTypes.BString
            End Get
        End Property

        Public Sub New(content As String)
            Me.Content = content
        End Sub

        Public Function ToBencodedString() As String Implements IBElement.ToBencodedString
            Return ToBencodedString(New StringBuilder()).ToString()
        End Function

        Public Function ToBencodedString(u As StringBuilder) As StringBuilder Implements IBElement.ToBencodedString
            ' The length prefix counts UTF-8 bytes, not characters, to match ReadString, which
            ' reads that many bytes; "ä" is one character but two bytes, so it is written "2:ä",
            ' while "spam" gives "4:spam".
            Return u.Append(Encoding.UTF8.GetByteCount(Content)).Append(":"c).Append(Content)
        End Function

        Public Overrides Function ToString() As String
            ' Returns the bare text without the length prefix or colon.
            Return Content
        End Function
    End Class
End Namespace
