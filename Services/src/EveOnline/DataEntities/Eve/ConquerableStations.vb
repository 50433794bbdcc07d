' Defines two data entities, conquerable stations and owner name/id pairs, each holding one list
' of rows read from an XML rowset. Each passes its entity type to the base class and starts with
' an empty list. When built from an XML string, each fills its list at once through Parse. Parse
' moves the helper to a "rowset" element and swaps in a new list of parsed rows, so the latest
' parse wins.
Imports Services.EveOnline.DataEntities.Eve.EveSubClasses
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util

Namespace EveOnline.DataEntities.Eve

    ''' <summary>
    ''' Represents the ConquerableStations data entity
    ''' </summary>
    <Serializable>
    Public Class ConquerableStations
        Inherits DataEntity

#Region "Private Fields"

        Private _conquerableStations As List(Of ConquerableStation)

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Returns the field itself as a read-only view, not a copy. A later Parse swaps the field,
        ''' so references taken before it keep the old rows.
        ''' </summary>
        Public ReadOnly Property Stations As IReadOnlyList(Of ConquerableStation)
            Get
                Return Me._conquerableStations
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New(DataEntityTypes.ConquerableStations)
            Me._conquerableStations = New List(Of ConquerableStation)
        End Sub

        ''' <summary>
        ''' Runs Parse on the given XML during construction, so a new instance already holds the
        ''' parsed rows.
        ''' </summary>
        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.ConquerableStations)
            Me._conquerableStations = New List(Of ConquerableStation)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Public Methods"

        Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
            xmlHelper.MoveFromOriginalFirstDescendant("rowset")
            ' Replaces rather than appends, so rows from any earlier parse are dropped.
            Me._conquerableStations = xmlHelper.ParseRowSet(Of ConquerableStation)(Nothing)
        End Sub

        Public Overrides Function ToString() As String
            ' With three parsed stations this gives "ConquerableStations count: 3".
            Return $"ConquerableStations count: {Me._conquerableStations.Count.ToString}"
        End Function

#End Region

    End Class


    ''' <summary>
    ''' Represents the OwnerIds data entity
    ''' </summary>
    <Serializable>
    Public Class OwnerIds
        Inherits DataEntity

#Region "Private Fields"

        Private _ownerIds As List(Of OwnerNameId)

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Unlike Stations, this hands out the mutable list itself, so callers can add or remove
        ''' rows in place.
        ''' </summary>
        Public ReadOnly Property OwnerIds As List(Of OwnerNameId)
            Get
                Return Me._ownerIds
            End Get
        End Property

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New(DataEntityTypes.OwnerIds)
            Me._ownerIds = New List(Of OwnerNameId)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.OwnerIds)
            Me._ownerIds = New List(Of OwnerNameId)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Public Methods"

        Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
            xmlHelper.MoveFromOriginalFirstDescendant("rowset")
            Me._ownerIds = xmlHelper.ParseRowSet(Of OwnerNameId)(Nothing)
        End Sub

        Public Overrides Function ToString() As String
            Return $"Owner Id count: {Me._ownerIds.Count}"
        End Function

#End Region

    End Class


End Namespace
