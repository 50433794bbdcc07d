' Represents one employment record. Parse reads the record id, the corporation name and id, and
' the start date from attributes. The start date is stored as a DateTime but exposed only as text.
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums

Imports Services.EveOnline.Enums
Namespace EveOnline.DataEntities.Eve.EveSubClasses
<Serializable()>   _
Public Class EmploymentHistoryEntry
    Inherits DataEntity

#Region " Private Members "
    Private _recordId As Int64
    Private _corporationName As String
    Private _corporationId As Int64
    Private _startDate As DateTime
#End Region

#Region " Public Properties "
    Public ReadOnly Property RecordId() As Int64
        Get
            Return (_recordId)
        End Get
    End Property

    Public ReadOnly Property CorporationName() As String
        Get
            Return (_corporationName)
        End Get
    End Property

    Public ReadOnly Property CorporationId() As Int64
        Get
            Return (_corporationId)
        End Get
    End Property

    ''' <summary>
    ''' The DateTime is converted with CStr, so the text follows Visual Basic's date-to-string
    ''' conversion rather than a fixed format. Callers that compare dates must parse it back.
    ''' </summary>
    Public ReadOnly Property StartDate() As String
        Get
            Return (CStr(_startDate))
        End Get
    End Property
#End Region

    Public Sub New()
        MyBase.New(DataEntityTypes.EmploymentHistoryEntry)
    End Sub

    Public Sub New(ByVal xmlData As String)
        MyBase.New(DataEntityTypes.EmploymentHistoryEntry)
        Parse(xmlData)
    End Sub

	Friend Overrides Sub Parse(ByVal xmlHelper As XmlHelper)
		Me._recordId = xmlHelper.ParseToValue(Of Int64)("recordID", XmlEntities.Attribute)
		Me._corporationName = xmlHelper.ParseToValue(Of String)("corporationName", XmlEntities.Attribute)
		Me._corporationId = xmlHelper.ParseToValue(Of Int64)("corporationID", XmlEntities.Attribute)
		' The start date is parsed into a DateTime here, so the string conversion above happens on
		' every read of StartDate, not at parse time.
		Me._startDate = xmlHelper.ParseToValue(Of DateTime)("startDate", XmlEntities.Attribute)
    End Sub

	Public Overloads Overrides Function ToString() As String
		' _startDate.ToString() formats with the current culture, which can differ from the CStr
		' text of StartDate. The output ends with a space.
		Return (String.Format("{0} -- {1} ", _corporationName, _startDate.ToString()))
	End Function
End Class
End Namespace
