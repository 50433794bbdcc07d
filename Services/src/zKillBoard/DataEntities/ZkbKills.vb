Imports Newtonsoft.Json
Imports Services.EveOnline.DataEntities
Imports Services.EveOnline.Util

Namespace zKillBoard.DataEntities
<Serializable>
Public Class ZkbKills
    Inherits DataEntity

#Region "Fields"

    ''' <summary>
    ''' Starts as an empty list so Kills and ToString work before Parse. Parse replaces this list,
    ''' and a JSON "null" leaves it Nothing, after which ToString throws NullReferenceException.
    ''' </summary>
    Private _kills As New List(Of ZkbKill)

#End Region ' Fields

#Region "Properties"

    ''' <summary>
    ''' Provides response to requests for data from https://zkillboard.com/api/
    '''   Suitable for GetCharacterStatsKillsAndLosses.
    ''' </summary>
    ''' <value>List of ZkbKill objects matching request.</value>
    ''' <returns>List of ZkbKill objects matching request.</returns>
    Public ReadOnly Property Kills As List(Of ZkbKill)
        Get
            Return _kills
        End Get
    End Property

#End Region ' Properties

#Region "Constructors"
    Public Sub New()
        MyBase.New(Services.EveOnline.Enums.DataEntityTypes.Kills)
    End Sub

    ''' <summary>
    ''' Provides response to requests for data from https://zkillboard.com/api/ . 
    '''   Suitable for GetCharacterStatsKillsAndLosses. Purpose-built to load from json.
    ''' </summary>
    ''' <param name="jsonData">The JSON data as plain text.</param>
    Public Sub New(jsonData As String)
        MyBase.New(Services.EveOnline.Enums.DataEntityTypes.Kills)
        Me.Parse(jsonData)
    End Sub
#End Region ' Constructors

#Region "Private Methods"
    ''' <summary>
    ''' Does not function. This only throws a NotImplementedException.
    ''' </summary>
    ''' <param name="xmlHelper">Not used.</param>
    Friend Overrides Sub Parse(xmlHelper As XmlHelper)
        ' Only the JSON overload is supported. Callers must use the String constructor or
        ' Parse(String).
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Parses a JSON string as returned by the zKillboard.com's API. Suitable for GetCharacterStatsKillsAndLosses.
    ''' </summary>
    ''' <param name="jsonData">The JSON data as plain text.</param>
    Friend Overrides Sub Parse(jsonData As String)
        ' The input must be a top-level JSON array of kill objects. Malformed JSON throws
        ' JsonException and leaves the previous list in place.
        _kills = JsonConvert.DeserializeObject(Of List(Of ZkbKill))(jsonData)
    End Sub
#End Region ' Private Methods

#Region "Overrides"
    Public Overrides Function ToString() As String
        Return String.Format("Kill count: {0}", _kills.Count.ToString)
    End Function
#End Region ' Overrides

End Class
End Namespace
