' Represents one meta element of an NZB head: its type attribute and its text. Parse, required by
' IXmlListItem, works as a factory that returns a new MetaTag read from the given XML and leaves
' the instance it is called on unchanged.
Imports Talmedor.Util.Interfaces

Namespace Web.Usenet
    Public Class MetaTag : Implements IXmlListItem(Of MetaTag)
        Private _type As String

        Public ReadOnly Property Type As String
            Get
                Return Me._type
            End Get
        End Property

        Private _value As String

        Public ReadOnly Property Value As String
            Get
                Return Me._value
            End Get
        End Property

        Public Function Parse(ByVal xmlData As Util.XmlHelper) As MetaTag Implements Util.Interfaces.IXmlListItem(Of MetaTag).Parse
            Return New MetaTag(xmlData)
        End Function

        ''' <summary>
        ''' Nothing equals only Nothing; otherwise two tags match when both Type and Value match,
        ''' and VB string comparison treats a Nothing Type the same as an empty one.
        ''' </summary>
        Public Shared Operator =(ByVal a As MetaTag, b As MetaTag) As Boolean
            If CObj(a) Is Nothing AndAlso CObj(b) Is Nothing Then
                Return True
            End If
            If (CObj(a) Is Nothing AndAlso CObj(b) IsNot Nothing) OrElse (CObj(a) IsNot Nothing AndAlso CObj(b) Is Nothing) Then
                Return False
            End If
            If (a.Type = b.Type) AndAlso (a.Value = b.Value) Then
                Return True
            End If
            Return False
        End Operator

        Public Shared Operator <>(ByVal a As MetaTag, ByVal b As MetaTag) As Boolean
            Return Not (a = b)
        End Operator

        Public Sub New()
        End Sub

        Protected Friend Sub New(ByVal xmlData As Util.XmlHelper)
            Me.ParseInternal(xmlData)
        End Sub

        Private Sub ParseInternal(ByVal xmlData As Util.XmlHelper)
            ' A missing type attribute leaves Type as Nothing; Value takes the current node's
            ' whole Value.
            Me._type = xmlData.ParseToValue(Of String)("type", Util.Enums.XmlEntities.Attribute, Nothing)
            Me._value = xmlData.CurrentXmlData.Value
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}: {1}", Me._type, Me._value)
        End Function
    End Class
End Namespace
