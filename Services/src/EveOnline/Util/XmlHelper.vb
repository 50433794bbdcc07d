Imports System.Globalization
Imports System.Threading
Imports System.Xml.Linq
Imports Services.EveOnline.DataEntities
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.Util
''' <summary>
''' This class exists to allow easy and reliable access to the data in the CCP XML feeds.
''' </summary>
Public Class XmlHelper

#Region "Fields"

    ''' <summary>
    ''' Never reassigned after construction, so the MoveFromOriginal* methods always search from
    ''' here, wherever the current position has moved to.
    ''' </summary>
    Private ReadOnly _xOriginalElement As XElement
    ''' <summary>
    ''' All reads (ParseToValue, ParseRowSet, Contains) are relative to this position, so callers
    ''' must move to the right element before reading.
    ''' </summary>
    Private _xCurrentElement As XElement
    ''' <summary>
    ''' Captured once, from the thread that creates the helper. It is used only for the date parse.
    ''' </summary>
    Private ReadOnly _currentCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
    ''' <summary>
    ''' Fixed culture for Double and Decimal, so "1.5" parses as one and a half even when the thread
    ''' culture uses a comma for decimals.
    ''' </summary>
    Private ReadOnly _serverCulture As CultureInfo = New CultureInfo("en-US")
    ''' <summary>
    ''' Dates must match this layout exactly: 24-hour clock, seconds, no "T" separator and no
    ''' fractional seconds. Any other layout throws FormatException.
    ''' </summary>
    Private Const _dateTimeFormat As String = "yyyy-MM-dd HH':'mm':'ss"

#End Region ' Fields

#Region "Properties"

    ''' <summary>
    ''' The original XElement this helper was created from.
    ''' </summary>
    Public ReadOnly Property OriginalXmlData As XElement
        Get
            Return _xOriginalElement
        End Get
    End Property

    ''' <summary>
    ''' The XElement the helper is currently positioned on.
    ''' </summary>
    Public ReadOnly Property CurrentXmlData As XElement
        Get
            Return _xCurrentElement
        End Get
    End Property

#End Region ' Properties

#Region "Constructors"

    ''' <summary>
    ''' Create a XmlHelper from the response XML as a string.
    ''' </summary>
    ''' <param name="xmlData">The XML data to use as a string.</param>
    Public Sub New(xmlData As String)
        ' XElement.Parse throws XmlException on malformed input. Both the original and the current
        ' position start at the root.
        _xOriginalElement = XElement.Parse(xmlData)
        _xCurrentElement = _xOriginalElement
    End Sub

    ''' <summary>
    ''' Create a XmlHelper from an element from another XmlHelper
    ''' </summary>
    ''' <param name="xElem">An XElement to work with.</param>
    Public Sub New(xElem As XElement)
        ' Both fields point at xElem, so MoveFromOriginal searches the children of xElem, not the
        ' document root.
        _xOriginalElement = xElem
        _xCurrentElement = xElem
    End Sub

#End Region ' Constructors

#Region "Public Methods"

    ''' <summary>
    ''' Moves from the original XElement to a descendant XElement with the specified name.
    ''' </summary>
    ''' <param name="toElementName">Name of the descendant XElement of the original XElement to move to.</param>
    Public Sub MoveFromOriginal(toElementName As String)
        ' get the new element from the original element
        Dim xElement = _xOriginalElement.Element(toElementName)

        ' check that the element was found
        If xElement Is Nothing Then
            ' Element only checks direct children of the original element, not deeper levels.
            Throw New ArgumentException($"Couldn't find an element named '{toElementName}' in the original cache file to move to.")
        End If

        ' move to the new element
        _xCurrentElement = xElement
    End Sub

    ''' <summary>
    ''' Moves to the first descendant XElement with the specified name. It will do a deep search in the XML data, so will find other descendant elements at deeper levels.
    ''' </summary>
    ''' <param name="toElementName">The element to move to.</param>
    ''' <remarks>This method is a temporary solution and isn't intended to be used in the final implementation.</remarks>
    Public Sub MoveFromOriginalFirstDescendant(toElementName As String)
        ' get the new element from the original element
        Dim xElement = _xOriginalElement.Descendants(toElementName).FirstOrDefault

        ' check that the element was found
        If xElement Is Nothing Then
            Throw New ArgumentException($"Couldn't find a descendant element named '{toElementName}' in the original cache file to move to.")
        End If

        ' move to the new element
        _xCurrentElement = xElement
    End Sub

    ''' <summary>
    ''' Moves to the first descendant element with a rowset node with the given name. It will do a deep search in the XML data, so will find other rowset elements at deeper levels.
    ''' </summary>
    ''' <param name="rowsetName">The rowset to move to.</param>
    ''' <remarks>This method is a temporary solution and isn't intended to be used in the final implementation.</remarks>
    Public Sub MoveFromOriginalToNamedRowset(rowsetName As String)
        ' get the new element from the original element
        Dim xElement = _xOriginalElement _
            .Descendants("rowset") _
            .FirstOrDefault(Function(x) x.HasAttributes AndAlso
                               (x.Attributes("name") IsNot Nothing AndAlso x.Attribute("name").Value = rowsetName))

        ' check that the element was found
        If xElement Is Nothing Then
            Throw New ArgumentException($"Couldn't find a descendant rowset element named '{rowsetName}' in the original cache file to move to.")
        End If

        ' move to the new element
        _xCurrentElement = xElement
    End Sub

    ''' <summary>
    ''' Moves to the element with the given name, until now this has had to be called sequentially - so e.g. you have to move from root to "result", then a MoveFromCurrent("rowset") etc.
    ''' </summary>
    ''' <param name="toElementName">The element to move to.</param>
    Public Sub MoveFromCurrent(toElementName As String)
        ' get the new element from the current element
        Dim xElement = _xCurrentElement.Element(toElementName)

        ' check that the element was found
        If xElement Is Nothing Then
            ' Only direct children are searched, so a nested target needs one call per level.
            Throw New ArgumentException($"Couldn't find an element named '{toElementName}' in the modified cache file to move to.")
        End If

        ' Move to the new element
        _xCurrentElement = xElement
    End Sub

    ''' <summary>
    ''' Parses the given XML into the given datatype.
    ''' </summary>
    ''' <typeparam name="T">The type to convert to.</typeparam>
    ''' <param name="name">The name of the element.</param>
    ''' <param name="xmlEntity">The type of entity the data is stored in (element or attribute).</param>
    ''' <param name="innerName">Used if there is an inner attribute inside an element, e.g. &lt;element innerName="Value"&gt;.</param>
    ''' <returns>The parsed value as the correct data type.</returns>
    ''' <remarks>
    ''' If you call ParseToValue(Of String)(YOUR_DATA) it will return you a string, same for Integer, Date etc.
    ''' </remarks>
    Public Function ParseToValue(Of T)(name As String, Optional ByVal xmlEntity As XmlEntities = XmlEntities.Element, Optional ByVal innerName As String = Nothing) As T
        ' Stays at the default of T for unsupported types, and for Date types with blank text.
        Dim newObject As T
        Dim strRawValue = String.Empty
        Dim xElementForParsing As XElement = Nothing

        ' Get element or attribute?
        Select Case xmlEntity
            Case XmlEntities.Element
                ' Direct child of the current element only.
                Dim xElement = _xCurrentElement.Element(name)

                ' Check that we found an element
                If xElement Is Nothing Then
                    Throw New ArgumentException($"Couldn't find an element named '{name}' in the cache file.")
                End If

                ' Determine whether we are looking at the current element or an inner element
                If String.IsNullOrWhiteSpace(innerName) Then
                    ' this is the current element
                    strRawValue = xElement.Value
                    ' xElementForParsing is only set in the Element case, so asking for T =
                    ' XElement with any other entity kind returns Nothing.
                    xElementForParsing = xElement
                Else
                    ' this is an inner (child) element
                    ' Try to get the inner element with the given name
                    Dim xInnerElement = xElement.Element(innerName)

                    ' Check that we found an inner element
                    If xInnerElement Is Nothing Then
                        Throw New ArgumentException($"Couldn't find an inner element named '{innerName}' in the cache file.")
                    End If

                    ' Get the value
                    strRawValue = xInnerElement.Value
                    ' The text comes from the inner child, but an XElement result is the outer
                    ' element.
                    xElementForParsing = xElement
                End If
            Case XmlEntities.Attribute
                ' Without innerName, name is an attribute of the current element. With it, name is
                ' a child element and innerName is that child's attribute.
                If String.IsNullOrWhiteSpace(innerName) Then
                    ' we are working with the current element
                    Dim xAttribute = _xCurrentElement.Attribute(name)

                    ' Check that we actually got an attribute
                    If xAttribute Is Nothing Then
                        Throw New ArgumentException($"Couldn't find an attribute named '{name}' in the cache file.")
                    End If

                    ' Parse out the value
                    strRawValue = xAttribute.Value

                    ' we don't distinguish current and inner elements here as the "Attribute" should now be at the current level
                Else
                    ' we have an inner name so we find the child element then the attribute
                    Dim xElement = _xCurrentElement.Element(name)

                    ' Check that we found an element
                    If xElement Is Nothing Then
                        Throw New ArgumentException($"Couldn't find an element named '{name}' in the cache file.")
                    End If

                    ' Try to get the inner attribute with the given name
                    Dim xInnerAttribute = xElement.Attribute(innerName)

                    ' Check that we actually got an attribute
                    If xInnerAttribute Is Nothing Then
                        Throw New ArgumentException($"Couldn't find an inner attribute named '{innerName}' in the cache file.")
                    End If

                    ' Parse out the value
                    strRawValue = xInnerAttribute.Value
                End If
            Case XmlEntities.DescendantElement
                Dim xElement = _xCurrentElement _
                    .Descendants(name) _
                    .FirstOrDefault

                ' Check that we found an element
                If xElement Is Nothing Then
                    Throw New ArgumentException($"Couldn't find a descendant element named '{name}' in the cache file.")
                End If

                ' this is inner attribute
                strRawValue = xElement.Value
            Case XmlEntities.DescendantAttribute
                ' Check that we have an inner attribute specified
                If String.IsNullOrWhiteSpace(innerName) Then
                    ' Unlike the other cases, innerName is mandatory here.
                    Throw New ArgumentException("Specify a name for the attribute to look for by passing it to the 'innerName' parameter.")
                End If

                ' Get the descendant element
                Dim xElement = _xCurrentElement _
                    .Descendants(name) _
                    .FirstOrDefault

                ' Check that we found an element
                If xElement Is Nothing Then
                    Throw New ArgumentException($"Couldn't find a descendant element named '{name}' in the cache file.")
                End If

                ' Try to get the inner attribute with the given name
                Dim xInnerAttribute = xElement.Attribute(innerName)

                ' Check that we actually got an attribute
                If xInnerAttribute Is Nothing Then
                    Throw New ArgumentException($"Couldn't find an inner attribute named '{innerName}' in the cache file.")
                End If

                ' Parse out the value
                strRawValue = xInnerAttribute.Value

            ' Skips the conversion below and returns the lazy Descendants sequence itself. T must
            ' be IEnumerable(Of XElement) or Object, or the cast throws InvalidCastException.
            Case XmlEntities.DescendantElementList
                Dim xElements = _xCurrentElement _
                    .Descendants(name)

                ' Check that we actually have something
                If xElements Is Nothing OrElse xElements.Count = 0 Then
                    Throw New ArgumentException($"Couldn't find any descendant elements named '{name}' in the cache file.")
                End If

                ' Return list of elements
                Return CType(CObj(xElements), T)
        End Select

        ' Select Case True runs the first branch whose type test matches.
        Select Case True
            Case GetType(T) Is GetType(String)
                ' String
                newObject = CTypeDynamic(Of T)(strRawValue)
            Case GetType(T) Is GetType(Boolean)
                ' Boolean
                If String.IsNullOrWhiteSpace(strRawValue) Then
                    ' Blank text becomes False. "1" becomes True and "0" becomes False.
                    newObject = CTypeDynamic(Of T)("0")
                Else
                    newObject = CTypeDynamic(Of T)(strRawValue)
                End If
            Case GetType(T) Is GetType(Integer) OrElse GetType(T) Is GetType(Long)
                ' Integer/Long
                If String.IsNullOrWhiteSpace(strRawValue) Then
                    ' Blank text yields -1, not 0. Non-numeric text throws InvalidCastException.
                    newObject = CTypeDynamic(Of T)("-1")
                Else
                    newObject = CTypeDynamic(Of T)(strRawValue)
                End If
            Case GetType(T) Is GetType(Date?) OrElse GetType(T) Is GetType(Date)
                ' Nullable DateTime
                If String.IsNullOrWhiteSpace(strRawValue) Then
                    ' For Date? this is null. For plain Date it becomes Date.MinValue.
                    newObject = Nothing
                Else
                    ' Blank text has already returned Nothing above. Text in any other layout than
                    ' _dateTimeFormat throws FormatException.
                    newObject = CTypeDynamic(Of T)(Date.ParseExact(strRawValue, _dateTimeFormat, _currentCulture))
                End If
            ' Blank text is not defaulted here, so Double.Parse throws FormatException.
            Case GetType(T) Is GetType(Double)
                ' Double - e.g. Charisma - for this we need to use the server culture
                ' as a period (.) is used to indicate decimals in XML files on the server
                ' whereas in some locales (like some European ones) they use a comma (,) for decimals
                newObject = CTypeDynamic(Of T)(Double.Parse(strRawValue, _serverCulture))
            Case GetType(T) Is GetType(Decimal)
                ' Decimal - e.g. ISK value in wallet transactions - for this we need to use the server culture
                ' as a period (.) is used to indicate decimals in XML files on the server
                ' whereas in some locales (like some European ones) they use a comma (,) for decimals
                newObject = CTypeDynamic(Of T)(Decimal.Parse(strRawValue, _serverCulture))
            Case GetType(T) Is GetType(XElement)
                ' XElement - for this we use the datatype directly from the XElement we are working with (yes this is used)
                ' So in this case we return the XElement passed in *or* we move from current to descendant element
                newObject = CTypeDynamic(Of T)(xElementForParsing)
            ' The raw value is a whole number of days, e.g. "3" gives a TimeSpan of 3 days. Blank
            ' gives TimeSpan.Zero. Non-integer text throws InvalidCastException.
            Case GetType(T) Is GetType(TimeSpan)
                ' TimeSpans in CCP are usually used for the Next Training Completion date and it is counted in the number of days from now to completion
                ' So the value is read in as an int and converted to a TimeSpan of that many days
                If String.IsNullOrWhiteSpace(strRawValue) Then
                    newObject = CTypeDynamic(Of T)(New TimeSpan(0))
                Else
                    newObject = CTypeDynamic(Of T)(New TimeSpan(CInt(strRawValue), 0, 0, 0))
                End If
            Case Else
                ' Any type not listed above returns Nothing instead of throwing.
                newObject = Nothing
        End Select

        Return newObject
    End Function

    ''' <summary>
    ''' Parses a RowSet into a collection of DataEntity objects.
    ''' </summary>
    ''' <typeparam name="T">The type of DataEntity to parse the rowset into.</typeparam>
    ''' <param name="timeOffset">The TimeSpan offset between server time and local time - needed to handle DataEntities that return a "TimeTillCompletion" value or other pseudo-time values</param>
    ''' <returns>A list of DataEntity objects of the given type.</returns>
    ''' <remarks>This method should be called when you have moved to the RowSet you want to parse. The next level after the current element should be "row" (not just named "row" but a literal element node &lt;row&gt;).</remarks>
    Public Function ParseRowSet(Of T As {DataEntity, New})(Optional ByVal timeOffset As TimeSpan = Nothing) As List(Of T)
        ' Initialise a list of DataEntity objects
        Dim returnList As New List(Of T)
        ' A new instance per row, so rows never share state.
        Dim rowEntity As T

        ' An element with no <row> children gives an empty list, not an error.
        If _xCurrentElement.Elements("row") IsNot Nothing Then
            ' For each <row> parse the data and add to the list
            For Each xRowElement As XElement In _xCurrentElement.Elements("row")
                ' Create new object
                rowEntity = New T
                ' The default parameter value equals TimeSpan.Zero, so passing an explicit zero
                ' offset also uses the overload without an offset.
                If timeOffset = TimeSpan.Zero Then
                    ' Parse the output
                    rowEntity.Parse(xRowElement)
                Else
                    ' Parse the output with a time offset
                    rowEntity.Parse(xRowElement, timeOffset)
                End If
                ' Add to return list
                returnList.Add(rowEntity)
            Next

        End If

        Return returnList
    End Function

    ''' <summary>
    ''' Determines whether or not the XElement contains an XAttribute or XElement with the specified name.
    ''' </summary>
    ''' <param name="name">The name of the XAttribute or XElement to check.</param>
    ''' <param name="xmlEntity">Whether to look for an XAttribute or XElement inside the current XElement.</param>
    ''' <returns>Whether or not the XElement contains the specified XElement or XAttribute.</returns>
    ''' <remarks>If you call Contains(YOUR_DATA) it will check if there is an XAttribute with the given name inside the current XElement.</remarks>
    Public Function Contains(name As String, Optional ByVal xmlEntity As XmlEntities = XmlEntities.Attribute) As Boolean
        ' The default is Attribute. DescendantAttribute and DescendantElementList throw
        ' NotImplementedException.
        Select Case xmlEntity
            Case XmlEntities.Attribute
                Return _xCurrentElement.Attributes(name).FirstOrDefault IsNot Nothing
            Case XmlEntities.Element
                Return _xCurrentElement.Elements(name).FirstOrDefault IsNot Nothing
            Case XmlEntities.DescendantElement
                Return _xCurrentElement.Descendants(name).FirstOrDefault IsNot Nothing
            Case Else
                Throw New NotImplementedException
        End Select

    End Function

#End Region ' Public Methods

End Class
End Namespace
