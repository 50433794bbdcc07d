' Bits naming what an XML lookup targets; UsenetFileSegment passes Attribute to read its bytes and
' number attributes.
Namespace Util.Enums

#Region "Enums"

#Region "XmlEntities Enum"

    <Flags()>
    Public Enum XmlEntities
        [Element] = 1
        [Attribute] = 2
        [DescendantElement] = 4
        [DescendantAttribute] = 8
        [DescendantElementList] = 16
    End Enum

#End Region

#End Region

End Namespace
