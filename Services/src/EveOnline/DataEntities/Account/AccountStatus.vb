' Holds an account's subscription and login figures parsed from an API result. Parse reads four
' values from the result element, then moves both dates onto the local clock using the response's
' currentTime.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Namespace EveOnline.DataEntities.Account
<Serializable>
Public Class AccountStatus
    Inherits DataEntity
    Private _paidUntil As DateTime
    Private _createDate As DateTime
    Private _logonCount As Integer
    Private _logonMinutes As Integer

#Region "Properties"
    Public ReadOnly Property PaidUntil As DateTime
        Get
            Return _paidUntil
        End Get
    End Property
    Public ReadOnly Property CreateDate As DateTime
        Get
            Return _createDate
        End Get
    End Property
    Public ReadOnly Property LogonCount As Integer
        Get
            Return _logonCount
        End Get
    End Property
    Public ReadOnly Property LogonMinutes As Integer
        Get
            Return _logonMinutes
        End Get
    End Property
#End Region

#Region "Ctors"
    Sub New()
        MyBase.New(DataEntityTypes.AccountStatus)
    End Sub
    Sub New(xmlData As String)
        MyBase.New(DataEntityTypes.AccountStatus)
        Parse(xmlData)
    End Sub
#End Region

#Region "Methods"
    Friend Overrides Sub Parse(xmlHelper As XmlHelper)
        _paidUntil = xmlHelper.ParseToValue(Of Date)("result", XmlEntities.Element, "paidUntil")
        _createDate = xmlHelper.ParseToValue(Of Date)("result", XmlEntities.Element, "createDate")
        _logonCount = xmlHelper.ParseToValue(Of Integer)("result", XmlEntities.Element, "logonCount")
        _logonMinutes = xmlHelper.ParseToValue(Of Integer)("result", XmlEntities.Element, "logonMinutes")

        ' The offset is local now minus the reply's currentTime. For example, local 12:00:05
        ' against a currentTime of 12:00:00 gives +5 s, so a paidUntil of 18:00:00 becomes
        ' 18:00:05. Logon counts are not times and are left as read.
        Dim eveTimeOffset As TimeSpan = DateTime.Now - xmlHelper.ParseToValue(Of Date)("currentTime", XmlEntities.Element)
        _paidUntil += eveTimeOffset
        _createDate += eveTimeOffset
    End Sub
    Public Overrides Function ToString() As String
        ' The indices are out of order: {1} (minutes) fills Played and {0} (paidUntil) fills
        ' Expires.
        Return String.Format("Played: {1} -- Expires: {0}", _paidUntil.ToString, _logonMinutes.ToString)
    End Function
#End Region
End Class
End Namespace
