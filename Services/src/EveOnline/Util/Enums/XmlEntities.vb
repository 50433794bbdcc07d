Namespace EveOnline.Util.Enums
    ''' <summary>
    ''' Indicates the different XmlEntities
    ''' </summary>
    <Flags()>
    Public Enum XmlEntities
        ''' <summary>
        ''' Each value is a separate power of two, so kinds combine with Or; Element Or Attribute is
        ''' 3.
        ''' </summary>
        Element = 1
        Attribute = 2
        DescendantElement = 4
        DescendantAttribute = 8
        DescendantElementList = 16
    End Enum
End Namespace
