' Holds a corporation's asset list parsed from one API response, one CorporationAsset per row. The
' constructors create an empty list first so AssetList and ToString work before parsing. Parse
' moves the helper to the first rowset and replaces the list with the one ParseRowSet builds,
' passing no time offset.
Imports Services.EveOnline.DataEntities.Corporation.CorporationSubClasses
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Corporation
    ''' <summary>
    ''' CorporationAssets class
    ''' Contains all Data from the EveOnline Corporations Assets ( <b>corp/AssetList.xml.aspx</b> ).
    ''' </summary>
    <Serializable()>
    Public Class CorporationAssets : Inherits DataEntity

#Region "Members"

        Private _assetList As List(Of CorporationAsset)

#End Region

#Region "Properties"

        Public ReadOnly Property AssetList As IReadOnlyList(Of CorporationAsset)
            Get
                Return _assetList
            End Get
        End Property

#End Region

        Public Sub New()
            MyBase.New(DataEntityTypes.CorporationAssets)

            ' An empty list here lets ToString report 0 instead of failing on an unparsed
            ' instance.
            _assetList = New List(Of CorporationAsset)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.CorporationAssets)

            _assetList = New List(Of CorporationAsset)

            Me.Parse(xmlData)
        End Sub

        Friend Overrides Sub Parse(xmlHelper As XmlHelper)

            ' Only the first rowset is read, so the asset rows must come in the first rowset of
            ' the response.
            xmlHelper.MoveFromOriginalFirstDescendant("rowset")

            _assetList = xmlHelper.ParseRowSet(Of CorporationAsset)()

        End Sub

        Public Overrides Function ToString() As String
            ' Counts the current list; for example, a rowset with five rows gives "Entry count:
            ' 5".
            Return $"Entry count: {_assetList.Count.ToString}"
        End Function
    End Class
End Namespace
