Imports System.Globalization
Imports System.Xml.Linq
Imports Talmedor.Util.Enums
Imports Talmedor.Util.Interfaces

Namespace Util
    ''' <summary>
    ''' Reads values and lists of items out of an XML document. Names are matched by their local
    ''' name, so documents with a default namespace (e.g. NZB files) are read alike.
    ''' </summary>
    Public Class XmlHelper

#Region "Fields"
        Private ReadOnly _xCurrentElement As XElement
#End Region

#Region "Properties"
        ''' <summary>
        ''' The XElement the helper is positioned on.
        ''' </summary>
        Public ReadOnly Property CurrentXmlData As XElement
            Get
                Return _xCurrentElement
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Create a XmlHelper from XML text.
        ''' </summary>
        ''' <param name="xmlData">The XML text, parsed at once.</param>
        ''' <param name="preserveWhitespace">Keep insignificant whitespace while parsing.</param>
        ''' <param name="setLineInfo">Keep line information while parsing.</param>
        Public Sub New(xmlData As String, preserveWhitespace As Boolean, setLineInfo As Boolean)
            Dim options = LoadOptions.None
            If preserveWhitespace Then options = options Or LoadOptions.PreserveWhitespace
            If setLineInfo Then options = options Or LoadOptions.SetLineInfo
            _xCurrentElement = XElement.Parse(xmlData, options)
        End Sub

        Private Sub New(xElem As XElement)
            _xCurrentElement = xElem
        End Sub
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Parses the element or attribute <paramref name="name"/> into T. If it is missing,
        ''' <paramref name="fallback"/> is returned.
        ''' </summary>
        Public Function ParseToValue(Of T)(name As String, xmlEntity As XmlEntities, fallback As T) As T
            Dim raw As String = Nothing
            Select Case xmlEntity
                Case XmlEntities.Attribute
                    raw = _xCurrentElement.Attributes().FirstOrDefault(Function(a) a.Name.LocalName = name)?.Value
                Case XmlEntities.Element
                    raw = _xCurrentElement.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value
                Case XmlEntities.DescendantElement
                    raw = _xCurrentElement.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value
                Case XmlEntities.DescendantAttribute
                    raw = _xCurrentElement.Descendants().Attributes().FirstOrDefault(Function(a) a.Name.LocalName = name)?.Value
                Case Else
                    Throw New NotImplementedException
            End Select
            If raw Is Nothing Then Return fallback

            Select Case True
                Case GetType(T) Is GetType(String)
                    Return CTypeDynamic(Of T)(raw)
                Case GetType(T) Is GetType(Boolean)
                    If String.IsNullOrWhiteSpace(raw) Then Return fallback
                    Return CTypeDynamic(Of T)(Boolean.Parse(raw.Trim()))
                Case GetType(T) Is GetType(Integer)
                    Return CTypeDynamic(Of T)(Integer.Parse(raw, CultureInfo.InvariantCulture))
                Case GetType(T) Is GetType(Long)
                    Return CTypeDynamic(Of T)(Long.Parse(raw, CultureInfo.InvariantCulture))
                Case GetType(T) Is GetType(ULong)
                    Return CTypeDynamic(Of T)(ULong.Parse(raw, CultureInfo.InvariantCulture))
                Case GetType(T) Is GetType(Double)
                    Return CTypeDynamic(Of T)(Double.Parse(raw, CultureInfo.InvariantCulture))
                Case Else
                    Return CTypeDynamic(Of T)(raw)
            End Select
        End Function

        ''' <summary>
        ''' Whether the current element holds an element or attribute named <paramref name="name"/>.
        ''' </summary>
        Public Function Contains(name As String, xmlEntity As XmlEntities) As Boolean
            Select Case xmlEntity
                Case XmlEntities.Attribute
                    Return _xCurrentElement.Attributes().Any(Function(a) a.Name.LocalName = name)
                Case XmlEntities.Element
                    Return _xCurrentElement.Elements().Any(Function(e) e.Name.LocalName = name)
                Case XmlEntities.DescendantElement
                    Return _xCurrentElement.Descendants().Any(Function(e) e.Name.LocalName = name)
                Case Else
                    Throw New NotImplementedException
            End Select
        End Function

        ''' <summary>
        ''' Parses every element named <paramref name="elementName"/>, the current one included, into a T.
        ''' </summary>
        Public Function ParseToListValue(Of T As {IXmlListItem(Of T), New})(elementName As String) As List(Of T)
            Dim result As New List(Of T)
            For Each el In _xCurrentElement.DescendantsAndSelf().Where(Function(e) e.Name.LocalName = elementName)
                result.Add((New T).Parse(New XmlHelper(el)))
            Next
            Return result
        End Function
#End Region

    End Class
End Namespace
