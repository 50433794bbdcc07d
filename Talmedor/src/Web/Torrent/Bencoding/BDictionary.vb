Imports System.Text
Imports Talmedor.Web.Torrent.Bencoding.Enums

Namespace Web.Torrent.Bencoding
    ''' <summary>
    ''' A bencoded dictionary, "d&lt;key&gt;&lt;value&gt;...e", its pairs kept in file order.
    ''' </summary>
    Public Class BDictionary
        Inherits List(Of KeyValuePair(Of BString, IBElement))
        Implements IBElement

        ''' <summary>
        ''' Returns BencodingTypes.BDictionary for every instance, whatever pairs it holds.
        ''' </summary>
        Public ReadOnly Property Type As BencodingTypes Implements IBElement.Type
            Get
                Return BencodingTypes.BDictionary
            End Get
        End Property

        Public Function ToBencodedString() As String Implements IBElement.ToBencodedString
            ' Starts a fresh builder and hands it to the builder overload, so every nested key and
            ' value appends into that one builder.
            Return ToBencodedString(New StringBuilder()).ToString()
        End Function

        Public Function ToBencodedString(u As StringBuilder) As StringBuilder Implements IBElement.ToBencodedString
            u.Append("d"c)
            ' Pairs are written in list order, as added or as decoded, and a repeated key is
            ' written again; key "a" with BInteger 1 gives "d1:ai1ee".
            For Each pair In Me
                pair.Key.ToBencodedString(u)
                pair.Value.ToBencodedString(u)
            Next
            Return u.Append("e"c)
        End Function
    End Class
End Namespace
