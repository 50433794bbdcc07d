' Contract for a bencoded element: it reports its BencodingTypes kind and writes its encoding
' either as a new string or into a supplied StringBuilder, returning a StringBuilder.
Imports System.Text
Imports Talmedor.Web.Torrent.Bencoding.Enums

Namespace Web.Torrent.Bencoding
    Public Interface IBElement

#Region "Properties"

        ReadOnly Property Type As BencodingTypes

#End Region

#Region "Methods"

        Function ToBencodedString() As String
        Function ToBencodedString(u As StringBuilder) As StringBuilder

#End Region

    End Interface
End Namespace
