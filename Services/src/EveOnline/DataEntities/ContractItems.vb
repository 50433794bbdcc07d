' Gathers the items of a contract from one API response into a list of ContractItem. Each
' constructor starts with an empty list so Items and ToString never see Nothing. Parse moves the
' helper to the first rowset and swaps in the list ParseRowSet builds from it.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums


Namespace EveOnline.DataEntities
    ''' <summary>
    ''' ContractItems class.
    ''' Holds a List of ContractItems.
    ''' </summary>
    <Serializable()>
    Public Class ContractItems : Inherits DataEntity

#Region "Members"

        Private _contractItems As List(Of ContractItem)

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the List of ContractItems
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property Items As IReadOnlyList(Of ContractItem)
            Get
                Return _contractItems
            End Get
        End Property

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.ContractItems)

            _contractItems = New List(Of ContractItem)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.ContractItems)

            _contractItems = New List(Of ContractItem)

            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Methods"

#Region "-Parse"

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' Moves to the first rowset before reading rows, so any later rowsets in the response
            ' are not parsed here.
            xmlHelper.MoveFromOriginalFirstDescendant("rowset")

            _contractItems = xmlHelper.ParseRowSet(Of ContractItem)()

        End Sub

#End Region

        Public Overrides Function ToString() As String
            ' Shows how many rows were parsed; 0 means either no rows or no parse yet.
            Return $"Contract Item count: {_contractItems.Count.ToString}"
        End Function
#End Region

    End Class
End Namespace
