' Builds a read-only record of one Usenet file segment (message id, size in bytes and segment
' number) from XML. Parse, required by IXmlListItem, hands the XmlHelper to a constructor that
' fills the three fields once through ParseInternal; after that no member changes them. Equality
' operators compare all three values and handle Nothing on either side, and ToString prints them
' on one line.
Namespace Web.Usenet
    Public Class UsenetFileSegment
        Implements Util.Interfaces.IXmlListItem(Of UsenetFileSegment)

#Region "Fields"

        Private _size As Long
        Private _number As Long
        Private _messageId As String

#End Region

#Region "Interface Implementation"

        ''' <summary>
        ''' Parse ignores the instance it is called on and returns a new segment read from xmlData,
        ''' so a blank instance is enough to call it.
        ''' </summary>
        Public Function Parse(xmlData As Util.XmlHelper) As UsenetFileSegment Implements Util.Interfaces.IXmlListItem(Of UsenetFileSegment).Parse
            Return New UsenetFileSegment(xmlData)
        End Function

#End Region

#Region "Properties"

        Public ReadOnly Property Size As Long
            Get
                Return _size
            End Get
        End Property

        Public ReadOnly Property Number As Long
            Get
                Return _number
            End Get
        End Property

        Public ReadOnly Property MessageId As String
            Get
                Return _messageId
            End Get
        End Property

#End Region

#Region "Operator Overloading"

        ''' <summary>
        ''' Two Nothing operands are equal, and exactly one Nothing is unequal; otherwise size,
        ''' number and message id must all match.
        ''' </summary>
        Public Shared Operator =(a As UsenetFileSegment, b As UsenetFileSegment) As Boolean
            If a Is Nothing AndAlso b Is Nothing Then
                Return True
            ElseIf (a Is Nothing AndAlso b IsNot Nothing) OrElse (a IsNot Nothing AndAlso b Is Nothing) Then
                Return False
            ElseIf a.Size = b.Size AndAlso a.Number = b.Number AndAlso a.MessageId = b.MessageId Then
                Return True
            End If

            Return False
        End Operator

        Public Shared Operator <>(a As UsenetFileSegment, b As UsenetFileSegment) As Boolean
            ' This is the negation of =, so the Nothing rules above carry over.
            Return Not a = b
        End Operator

#End Region

#Region "Constructor"

        ''' <summary>
        ''' This leaves MessageId as Nothing and both numbers at 0; such an instance can still call
        ''' Parse.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Protected Friend, so only this assembly or derived types build a segment straight from
        ''' XML.
        ''' </summary>
        Protected Friend Sub New(xmlData As Util.XmlHelper)
            ParseInternal(xmlData)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' The message id is the current element's value, while size and number come from its bytes
        ''' and number attributes, each read as a Long.
        ''' </summary>
        Private Sub ParseInternal(xmlData As Util.XmlHelper)
            _messageId = xmlData.CurrentXmlData.Value
            _size = xmlData.ParseToValue(Of Long)("bytes", Util.Enums.XmlEntities.Attribute, Nothing)
            _number = xmlData.ParseToValue(Of Long)("number", Util.Enums.XmlEntities.Attribute, Nothing)
        End Sub

        Public Overrides Function ToString() As String
            ' For example, id abc with number 3 and size 500 gives "abc: 3 -- 500 Bytes".
            Return String.Format("{0}: {1} -- {2} Bytes", _messageId, _number, _size)
        End Function

#End Region

    End Class
End Namespace
