' Holds whether the server is open and how many players are online, both read by Parse from the
' "result" element of the XML. Built without XML, they stay False and 0. ToString reports both on
' one line.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Server

    ''' <summary>
    ''' Represents the current Eve server status
    ''' </summary>
    <Serializable>
    Public Class ServerStatus
        Inherits DataEntity

#Region "Private Fields"

        Private _serverOpen As Boolean

        Private _onlinePlayers As Integer

#End Region

#Region "Public Fields"

        Public ReadOnly Property ServerOpen As Boolean
            Get
                Return Me._serverOpen
            End Get
        End Property

        Public ReadOnly Property OnlinePlayers As Integer
            Get
                Return Me._onlinePlayers
            End Get
        End Property

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New(DataEntityTypes.ServerStatus)
        End Sub

        Public Sub New(xmlData As String)
            MyBase.New(DataEntityTypes.ServerStatus)
            Me.Parse(xmlData)
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Both values use the same "result" element lookup and differ only in the name read and
        ''' the target type given by the type argument.
        ''' </summary>
        Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
            Me._serverOpen = xmlHelper.ParseToValue(Of Boolean)("result", XmlEntities.Element, "serverOpen")
            Me._onlinePlayers = xmlHelper.ParseToValue(Of Integer)("result", XmlEntities.Element, "onlinePlayers")
        End Sub

        Public Overrides Function ToString() As String
            ' An open server with 25000 players gives "State: Online -- Online players: 25000"; a
            ' closed one shows "Offline" instead.
            Return $"State: {IIf(Me._serverOpen, "Online", "Offline")} -- Online players: {Me._onlinePlayers.ToString}"
        End Function

#End Region

    End Class


End Namespace
