' Holds a character's market orders parsed from one API response. Parse measures the gap between
' the local clock and the response's currentTime. It then moves to the first rowset and builds the
' list through ParseRowSet with that offset, replacing the empty list the constructors create.
' MarketOrder's offset-taking Parse adds such an offset to its issued time.
Imports Services.EveOnline.DataEntities.Character.CharacterSubClasses
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Character
    ''' <summary>
    ''' MarketOrders class.
    ''' Contains MarketOrders of a Character ( <b>char/MarketOrders.xml.aspx</b> ).
    ''' </summary>
    <Serializable()>
    Public Class MarketOrders : Inherits DataEntity

        Private _marketOrders As List(Of MarketOrder)

#Region "Properties"

        ''' <summary>
        ''' Returns the stored List itself, so changes made by callers show up in this instance.
        ''' </summary>
        Public ReadOnly Property MarketOrders As List(Of MarketOrder)
            Get
                Return _marketOrders
            End Get
        End Property

#End Region

        Public Sub New()
            MyBase.New(DataEntityTypes.MarketOrders)

            _marketOrders = New List(Of MarketOrder)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.MarketOrders)

            _marketOrders = New List(Of MarketOrder)

            Me.Parse(xmlData)
        End Sub

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' For example, a local time of 12:00:05 and a currentTime of 12:00:00 give an offset
            ' of +5 seconds.
            Dim timeOffset As TimeSpan = Date.Now - xmlHelper.ParseToValue(Of DateTime)("currentTime", XmlEntities.Element)

            xmlHelper.MoveFromOriginalFirstDescendant("rowset")

            _marketOrders = xmlHelper.ParseRowSet(Of MarketOrder)(timeOffset)

        End Sub

        Public Overrides Function ToString() As String
            Return $"MarketOrder count: {_marketOrders.Count.ToString}"
        End Function
    End Class
End Namespace
