' Abstract base for paged CREST collections. It maps the "totalCount" and "pageCount" keys and
' fixes the entity kind through its constructors, while each subclass binds its own "items" list;
' ToString summarises both counts.
Imports System.Runtime.Serialization

Namespace Crest.CrestModels.CrestEntityModels
    <DataContract()>
    <Serializable()>
    Public MustInherit Class CrestCollection
        Inherits CrestEntity

        ''' <summary>
        ''' Unlike PageCount, TotalCount has a public setter, so code outside the assembly may also
        ''' change it.
        ''' </summary>
        Protected _totalCount As Integer
        <DataMember(Name:="totalCount")>
        Public Property TotalCount() As Integer
            Get
                Return _totalCount
            End Get
            Set(ByVal value As Integer)
                _totalCount = value
            End Set
        End Property

        Protected _pageCount As Integer
        <DataMember(Name:="pageCount")>
        Public Property PageCount() As Integer
            Get
                Return _pageCount
            End Get
            Friend Set(ByVal value As Integer)
                _pageCount = value
            End Set
        End Property

        ''' <summary>
        ''' The parameterless form tags the instance as a plain Collection; the subclasses call the
        ''' typed overload instead.
        ''' </summary>
        Public Sub New()
            MyBase.New(Enums.CrestEntityTypes.Collection)
        End Sub
        Public Sub New(ByVal type As Enums.CrestEntityTypes)
            MyBase.New(type)
        End Sub

        ''' <summary>
        ''' Example: pageCount 2 and totalCount 1500 give "pages: 2 - items: 1500".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("pages: {0} - items: {1}", _pageCount, _totalCount)
        End Function
    End Class

End Namespace
