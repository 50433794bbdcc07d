Imports Talmedor.Util.Interfaces

Namespace Web.Usenet
    ''' <summary>
    ''' A group element from an NZB file entry. Its text is the group name.
    ''' </summary>
    Public Class UsenetGroup : Implements IXmlListItem(Of UsenetGroup)
        ''' <summary>
        ''' Set only by ParseInternal and not changed afterwards. It stays Nothing on an instance
        ''' from the parameterless constructor.
        ''' </summary>
        Private _name As String

        Public ReadOnly Property Name As String
            Get
                Return Me._name
            End Get
        End Property

        ''' <summary>
        ''' Returns a new group built from xmlData and leaves the current instance untouched.
        ''' </summary>
        Public Function Parse(ByVal xmlData As Util.XmlHelper) As UsenetGroup Implements Util.Interfaces.IXmlListItem(Of UsenetGroup).Parse
            Return New UsenetGroup(xmlData)
        End Function

        ''' <summary>
        ''' Compares by Name only. Two Nothing values are equal, and one Nothing is unequal.
        ''' </summary>
        Public Shared Operator =(ByVal a As UsenetGroup, b As UsenetGroup) As Boolean
            If CObj(a) Is Nothing AndAlso CObj(b) Is Nothing Then
                Return True
            End If
            If (CObj(a) Is Nothing AndAlso CObj(b) IsNot Nothing) OrElse (CObj(a) IsNot Nothing AndAlso CObj(b) Is Nothing) Then
                Return False
            End If
            ' VB string equality treats Nothing and an empty string alike, so a group with no name
            ' equals one with an empty name.
            If (a.Name = b.Name) Then
                Return True
            End If
            Return False
        End Operator

        Public Shared Operator <>(ByVal a As UsenetGroup, ByVal b As UsenetGroup) As Boolean
            Return Not (a = b)
        End Operator

        Public Sub New()
        End Sub

        Protected Friend Sub New(ByVal xmlData As Util.XmlHelper)
            Me.ParseInternal(xmlData)
        End Sub

        Private Sub ParseInternal(ByVal xmlData As Util.XmlHelper)
            ' Takes the current element's value as it stands, without trimming or validation.
            Me._name = xmlData.CurrentXmlData.Value
        End Sub

        Public Overrides Function ToString() As String
            ' String.Format writes a Nothing name as empty text, so ToString never returns
            ' Nothing.
            Return String.Format("{0}", Me._name)
        End Function
    End Class
End Namespace
