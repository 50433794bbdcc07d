Imports System.Text
Imports Talmedor.Web.Torrent.Bencoding.Enums

Namespace Web.Torrent.Bencoding
    ''' <summary>
    ''' A bencoded integer, "i&lt;number&gt;e".
    ''' </summary>
    Public Class BInteger
        Implements IBElement

        ''' <summary>
        ''' The value as given; the decoder fills it from the text between "i" and "e".
        ''' </summary>
        Public ReadOnly Property Content As Long

        Public ReadOnly Property Type As BencodingTypes Implements IBElement.Type
            Get
                Return BencodingTypes.BInteger
            End Get
        End Property

        Public Sub New(content As Long)
            Me.Content = content
        End Sub

        Public Function ToBencodedString() As String Implements IBElement.ToBencodedString
            Return ToBencodedString(New StringBuilder()).ToString()
        End Function

        Public Function ToBencodedString(u As StringBuilder) As StringBuilder Implements IBElement.ToBencodedString
            ' Appends the marker, the number and the end marker into the shared builder, so
            ' Content -42 becomes "i-42e".
            Return u.Append("i"c).Append(Content).Append("e"c)
        End Function

        Public Overrides Function ToString() As String
            ' Gives only the number, without the "i" and "e" markers that ToBencodedString adds.
            Return Content.ToString()
        End Function
    End Class
End Namespace
