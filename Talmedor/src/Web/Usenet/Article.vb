' Holds what was read from NZB XML: the meta tags of an optional head element and the listed
' files, each list built from the matching elements through XmlHelper.
Namespace Web.Usenet
    Public Class Article
        Private _metaTags As List(Of MetaTag)

        Public ReadOnly Property MetaTags As List(Of MetaTag)
            Get
                Return Me._metaTags
            End Get
        End Property

        Private _files As List(Of UsenetFile)

        Public ReadOnly Property Files As List(Of UsenetFile)
            Get
                Return Me._files
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(ByVal xmlData As String)
            Me.New(New Util.XmlHelper(xmlData, False, False))
        End Sub

        Public Sub New(ByVal xmlData As Util.XmlHelper)
            Me.Parse(xmlData)
        End Sub

        Friend Sub Parse(ByVal xmlData As Util.XmlHelper)
            ' Without a head element MetaTags stays Nothing rather than becoming an empty list;
            ' the parameterless constructor leaves both lists Nothing.
            If xmlData.Contains("head", Util.Enums.XmlEntities.Element) Then
                Me._metaTags = xmlData.ParseToListValue(Of MetaTag)("meta")
            End If
            Me._files = xmlData.ParseToListValue(Of UsenetFile)("file")
        End Sub

        Public Overrides Function ToString() As String
            ' Always returns an empty string.
            Return String.Format("")
        End Function
    End Class
End Namespace
