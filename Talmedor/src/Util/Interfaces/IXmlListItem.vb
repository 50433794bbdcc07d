' Lets a type build a T from an XmlHelper; UsenetFileSegment implements it by returning a new,
' parsed segment.
Namespace Util.Interfaces
    Public Interface IXmlListItem(Of T)
        Function Parse(ByVal xmlData As Util.XmlHelper) As T
    End Interface
End Namespace
