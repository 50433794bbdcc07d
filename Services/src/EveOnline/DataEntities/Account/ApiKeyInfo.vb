Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums


Namespace EveOnline.DataEntities.Account
''' <summary>
''' Holds an API key's access mask, type, optional expiry and character rows. Fields are filled only
''' by Parse or DeepCopy and are exposed through read-only properties.
''' </summary>
<Serializable>
Public Class ApiKeyInfo
    Inherits DataEntity
    Private _accessMask As Long
    Private _type As String
    Private _expires As Date?
    ''' <summary>
    ''' Starts as an empty list, so Characters and DeepCopy work before any parse. Parse replaces
    ''' this list rather than adding to it.
    ''' </summary>
    Private _characters As New List(Of ApiCharacter)

#Region "Properties"
    Public ReadOnly Property AccessMask As Long
        Get
            Return _accessMask
        End Get
    End Property
    Public ReadOnly Property Type As String
        Get
            Return _type
        End Get
    End Property
    Public ReadOnly Property Expires As Date?
        Get
            Return _expires
        End Get
    End Property
    ''' <summary>
    ''' Returns the internal list itself, so a caller that adds or removes rows changes this
    ''' instance.
    ''' </summary>
    Public ReadOnly Property Characters As List(Of ApiCharacter)
        Get
            Return _characters
        End Get
    End Property
#End Region

#Region "Ctors"
    Sub New()
        MyBase.New(DataEntityTypes.ApiKeyInfo)
    End Sub
    Sub New(xmlData As String)
        MyBase.New(DataEntityTypes.ApiKeyInfo)
        Parse(xmlData)
    End Sub
#End Region

#Region "Methods"
    Friend Overrides Sub Parse(xmlHelper As XmlHelper)
        ' Expires is Nothing when the key has no expiry; ToString shows that case as Never.
        _expires = xmlHelper.ParseToValue(Of Date?)("key", XmlEntities.DescendantAttribute, "expires")
        _type = xmlHelper.ParseToValue(Of String)("key", XmlEntities.DescendantAttribute, "type")
        _accessMask = xmlHelper.ParseToValue(Of Long)("key", XmlEntities.DescendantAttribute, "accessMask")

        ' Only a real expiry date is shifted by the server clock offset, and keys that never
        ' expire skip reading currentTime.
        If _expires.HasValue Then
            ' The offset is local time minus the server's currentTime. For example, local 14:00
            ' against server 12:00 gives +2 hours, so an expiry of 20:00 becomes 22:00.
            Dim eveTimeOffset As TimeSpan = DateTime.Now - xmlHelper.ParseToValue(Of Date)("currentTime", XmlEntities.Element)
            _expires += eveTimeOffset
        End If

        ' Character rows are read only after the key attributes and the offset, from the rowset
        ' the helper moves to here.
        xmlHelper.MoveFromOriginalFirstDescendant("rowset")
        _characters = xmlHelper.ParseRowSet(Of ApiCharacter)()
    End Sub
    Public Overrides Function ToString() As String
        ' An empty nullable compares equal to Nothing, so this is the same test as HasValue in
        ' Parse.
        If _expires IsNot Nothing Then
            Return String.Format("Type: {0} - Expires: {1}", _type, _expires.Value.ToString(Threading.Thread.CurrentThread.CurrentCulture))
        Else
            Return String.Format("Type: {0} - Expires: Never", _type)
        End If
    End Function
    Public Function DeepCopy() As ApiKeyInfo
        Dim aCopy As New ApiKeyInfo
        aCopy._accessMask = _accessMask
        ' The parameterless constructor already set the entity type. It is copied again so the
        ' copy carries the source's value.
        aCopy._dataEntityType = _dataEntityType
        aCopy._expires = _expires
        aCopy._type = _type

        ' Each character is copied as well, so changing the copy's list or its rows leaves the
        ' source untouched.
        For Each keyCharacter In _characters
            aCopy._characters.Add(keyCharacter.DeepCopy)
        Next
        Return aCopy
    End Function
#End Region
End Class
End Namespace
