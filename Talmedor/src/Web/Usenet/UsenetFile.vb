Imports System.ComponentModel
Imports Talmedor.Util.Interfaces

Namespace Web.Usenet
    ''' <summary>
    ''' One file entry of an NZB: the groups it was posted to, its segments, and the poster, date
    ''' and subject attributes.
    ''' </summary>
    Public Class UsenetFile : Implements IXmlListItem(Of UsenetFile)
        ''' <summary>
        ''' Filled by ParseInternal from the "group" elements. An instance made with the
        ''' parameterless constructor keeps this as Nothing, so Groups can return Nothing.
        ''' </summary>
        Private _groups As List(Of UsenetGroup)
        Public ReadOnly Property Groups As List(Of UsenetGroup)
            Get
                Return Me._groups
            End Get
        End Property

        ''' <summary>
        ''' Filled from the "segment" elements. Like the groups list, it stays Nothing on an
        ''' instance that was never parsed.
        ''' </summary>
        Private _segments As List(Of UsenetFileSegment)
        Public ReadOnly Property Segments As List(Of UsenetFileSegment)
            Get
                Return Me._segments
            End Get
        End Property

        Private _poster As String
        Public ReadOnly Property Poster As String
            Get
                Return Me._poster
            End Get
        End Property

        Private _date As DateTime
        Public ReadOnly Property [Date] As DateTime
            Get
                Return Me._date
            End Get
        End Property

        Private _subject As String
        Public ReadOnly Property Subject As String
            Get
                Return Me._subject
            End Get
        End Property

        ''' <summary>
        ''' Uses nothing from the current instance and returns a new object built from xmlData, so a
        ''' blank instance from the parameterless constructor can produce parsed ones.
        ''' </summary>
        Public Function Parse(ByVal xmlData As Util.XmlHelper) As UsenetFile Implements Util.Interfaces.IXmlListItem(Of UsenetFile).Parse
            Return New UsenetFile(xmlData)
        End Function

        ''' <summary>
        ''' Equality looks only at poster, date and subject. Groups and segments are ignored.
        ''' </summary>
        Public Shared Operator =(ByVal a As UsenetFile, b As UsenetFile) As Boolean
            ' The CObj casts make Is test references directly, so these null checks never call
            ' this operator again.
            If CObj(a) Is Nothing AndAlso CObj(b) Is Nothing Then
                Return True
            End If
            If (CObj(a) Is Nothing AndAlso CObj(b) IsNot Nothing) OrElse (CObj(a) IsNot Nothing AndAlso CObj(b) Is Nothing) Then
                Return False
            End If
            ' VB string equality treats Nothing and an empty string as equal, so a missing poster
            ' attribute matches an empty poster.
            If (a.Poster = b.Poster) AndAlso (a.Date = b.Date) AndAlso (a.Subject = b.Subject) Then
                Return True
            End If
            Return False
        End Operator

        ''' <summary>
        ''' Defined as the negation of =, so it follows the same poster, date and subject rule,
        ''' including the null cases.
        ''' </summary>
        Public Shared Operator <>(ByVal a As UsenetFile, ByVal b As UsenetFile) As Boolean
            Return Not (a = b)
        End Operator

        ''' <summary>
        ''' Leaves every field at its default, so Groups and Segments return Nothing until an
        ''' instance is built through the XmlHelper constructor.
        ''' </summary>
        Public Sub New()
        End Sub

        Protected Friend Sub New(ByVal xmlData As Util.XmlHelper)
            Me.ParseInternal(xmlData)
        End Sub

        Private Sub ParseInternal(ByVal xmlData As Util.XmlHelper)
            Me._groups = xmlData.ParseToListValue(Of UsenetGroup)("group")

            Me._poster = xmlData.ParseToValue(Of String)("poster", Util.Enums.XmlEntities.Attribute, Nothing)
            Me._subject = xmlData.ParseToValue(Of String)("subject", Util.Enums.XmlEntities.Attribute, Nothing)
            ' The date attribute is Unix time in seconds, read as a 32-bit Integer. Passing
            ' Nothing as an Integer default means 0.
            Dim dateUnix As Integer = xmlData.ParseToValue(Of Integer)("date", Util.Enums.XmlEntities.Attribute, Nothing)
            Me._date = WebHelper.UnixTimeStampToDateTime(dateUnix)

            Me._segments = xmlData.ParseToListValue(Of UsenetFileSegment)("segment")
        End Sub

        ''' <summary>
        ''' The date is written in the current culture's default DateTime format.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}: {1} -- {2}", Me._date, Me._poster, Me._subject)
        End Function
    End Class
End Namespace
