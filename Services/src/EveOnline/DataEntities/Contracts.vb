' Holds the contracts from one API response as a list of Contract. The constructors create an
' empty list first. Parse then moves the helper to the first rowset and assigns the list
' ParseRowSet returns, one Contract per row.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities
    ''' <summary>
    ''' Contracts class.
    ''' Holds a List of Contracts.
    ''' </summary>
    <Serializable()>
    Public Class Contracts : Inherits DataEntity

#Region "Members"

        Private _contracts As List(Of Contract)

#End Region

#Region "Properties"
        ''' <summary>
        ''' Gets the Contracts List.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Contracts As IReadOnlyList(Of Contract)
            Get
                Return _contracts
            End Get
        End Property

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.Contracts)

            ' Starting empty keeps Contracts and ToString usable on an instance that was never
            ' parsed.
            _contracts = New List(Of Contract)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.Contracts)

            _contracts = New List(Of Contract)

            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "Parse"

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' Each row of this rowset becomes one Contract in the result.
            xmlHelper.MoveFromOriginalFirstDescendant("rowset")

            _contracts = xmlHelper.ParseRowSet(Of Contract)()

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Reports the row count; for example, a rowset with three rows gives "Contract count:
            ' 3".
            Return $"Contract count: {_contracts.Count.ToString}"
        End Function
#End Region

    End Class
End Namespace
