' Collects the bids from one API response into a list of ContractBid. Both constructors start with
' an empty list, so Bids and ToString work before any parsing. Parse then moves the helper to the
' first rowset and replaces that list with the one ParseRowSet builds from its rows.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities
    ''' <summary>
    ''' ContractBids class.
    ''' Holds a List of ContractBids.
    ''' </summary>
    <Serializable()>
    Public Class ContractBids : Inherits DataEntity

#Region "Members"

        Private _contractBids As List(Of ContractBid)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the ContractBids list.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Bids As IReadOnlyList(Of ContractBid)
            Get
                ' Typed as read-only for callers, but the stored List itself is returned.
                Return _contractBids
            End Get
        End Property

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.ContractBids)

            _contractBids = New List(Of ContractBid)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.ContractBids)

            _contractBids = New List(Of ContractBid)

            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "Parse"

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' Positions the helper first, so ParseRowSet reads the rows of the first rowset in the
            ' response.
            xmlHelper.MoveFromOriginalFirstDescendant("rowset")

            _contractBids = xmlHelper.ParseRowSet(Of ContractBid)()

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Counts the current list, which gives 0 for an instance built with the parameterless
            ' constructor.
            Return $"Contract Bid count: {_contractBids.Count.ToString}"
        End Function
#End Region

    End Class
End Namespace
