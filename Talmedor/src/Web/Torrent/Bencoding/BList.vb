Imports System.Text
Imports Talmedor.Web.Torrent.Bencoding.Enums

Namespace Web.Torrent.Bencoding
    ''' <summary>
    ''' A bencoded list, "l&lt;elements&gt;e".
    ''' </summary>
    Public Class BList
        Inherits List(Of IBElement)
        Implements IBElement

        Public ReadOnly Property Type As BencodingTypes Implements IBElement.Type
            Get
                Return BencodingTypes.BList
            End Get
        End Property

        Public Function ToBencodedString() As String Implements IBElement.ToBencodedString
            ' A fresh builder is passed down, so all nested elements append into it and one string
            ' is built at the end.
            Return ToBencodedString(New StringBuilder()).ToString()
        End Function

        Public Function ToBencodedString(u As StringBuilder) As StringBuilder Implements IBElement.ToBencodedString
            u.Append("l"c)
            ' Each element writes itself in list order, nested lists and dictionaries recursing
            ' alike; 1 and "a" give "li1e1:ae", an empty list "le".
            For Each element In Me
                element.ToBencodedString(u)
            Next
            Return u.Append("e"c)
        End Function
    End Class
End Namespace
