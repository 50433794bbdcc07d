' Carries the metadata for one cached file: how it expires, how it is stored, its group and data
' type ids, a description and a cache time. CacheFile reads the protected expiration type and
' cache time to compute its deadline. The cache time goes to XML as a duration string through
' CacheTimeStr, and the ShouldSerialize methods let a serializer leave out empty or zero members.
Option Explicit On
Option Strict On
Option Infer On
#Region "Imports"
Imports Talmedor.FileSystem
Imports ExpirationEnums = Talmedor.MemoryManagement.Enums.CacheExpirationTypes
Imports CacheEnums = Talmedor.MemoryManagement.Enums.CacheTypes
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Xml
#End Region
Namespace MemoryManagement
#Region "CLASS CachedFileInformation"
    ''' <summary>Declares information about a cached file
    ''' </summary>
    <Serializable>
    Public Class CacheFileInformation
        Inherits FileInformationExtended

#Region "PROPERTIES"
#Region "MEMBERS"
        ''' <summary>
        ''' Protected so that CacheFile can test it when setting and checking its deadline.
        ''' </summary>
        Protected _cacheExpirationType As ExpirationEnums
        Private _cacheType As CacheEnums
        Private _groups As Integer()
        Private _description As String = String.Empty
        Protected _cacheTime As TimeSpan
        Private _dataTypeId As Integer
        Private _dataSubTypeIds As Integer()
#End Region
        Public Property CacheExpirationType As ExpirationEnums
            Get
                Return _cacheExpirationType
            End Get
            Set(ByVal value As ExpirationEnums)
                If value = _cacheExpirationType Then Return
                _cacheExpirationType = value
            End Set
        End Property

        Public Property CacheType As CacheEnums
            Get
                Return _cacheType
            End Get
            Set(ByVal value As CacheEnums)
                If _cacheType = value Then Return
                _cacheType = value
            End Set
        End Property

        Public Property Groups As Integer()
            Get
                Return _groups
            End Get
            Set(ByVal value As Integer())
                ' Compares by reference, so a different array with equal contents still replaces
                ' the stored one.
                If value Is _groups Then Return
                _groups = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                If _description = value Then Return
                _description = value
            End Set
        End Property

        ''' <summary>
        ''' Hidden from XML because the value is written through CacheTimeStr instead.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()>
        Public Property CacheTime As TimeSpan
            Get
                Return _cacheTime
            End Get
            Set(ByVal value As TimeSpan)
                If _cacheTime = value Then Return
                _cacheTime = value
            End Set
        End Property

        <Browsable(False)>
        <XmlElement(ElementName:="CacheTime")>
        Public Property CacheTimeStr() As String
            Get
                ' XmlConvert writes an ISO 8601 duration, so ten minutes becomes PT10M.
                Return XmlConvert.ToString(_cacheTime)
            End Get
            Set(ByVal value As String)
                ' A missing or blank element resets the cache time to zero.
                If String.IsNullOrWhiteSpace(value) Then
                    _cacheTime = Nothing
                    Return
                End If

                ' Throws a FormatException when the text is not a valid duration.
                _cacheTime = XmlConvert.ToTimeSpan(value)
            End Set
        End Property

        Public Property DataTypeId As Integer
            Get
                Return _dataTypeId
            End Get
            Set(ByVal value As Integer)
                If _dataTypeId = value Then Return
                _dataTypeId = value
            End Set
        End Property

        Public Property DataSubTypeIds As Integer()
            Get
                Return _dataSubTypeIds
            End Get
            Set(ByVal value As Integer())
                If _dataSubTypeIds Is value Then Return
                _dataSubTypeIds = value
            End Set
        End Property

        ''' <summary>Returns the parent directory (extracted from the fullpath) and the filename
        ''' </summary>
        Public ReadOnly Property Identifier As String
            Get
                ' Returns empty only when both parts are blank. If only the parent name is blank,
                ' the backslash stays and the result starts with it.
                If String.IsNullOrWhiteSpace(ParentDirectoryName) AndAlso String.IsNullOrWhiteSpace(NameAndExtension) Then _
                    Return String.Empty

                Return $"{ParentDirectoryName}\{NameAndExtension}"
            End Get
        End Property

#End Region
#Region "METHODS"
        ''' <summary>
        ''' Leaves blank descriptions out of the serialized output.
        ''' </summary>
        Public Function ShouldSerializeDescription() As Boolean
            Return Not String.IsNullOrWhiteSpace(_description)
        End Function

        Public Function ShouldSerializeGroups() As Boolean
            Return _groups IsNot Nothing
        End Function

        Public Function ShouldSerializeCacheTime() As Boolean
            ' Nothing converts to TimeSpan.Zero, so a zero cache time is left out.
            Return _cacheTime <> Nothing
        End Function

        Public Function ShouldSerializeCacheTimeStr() As Boolean
            Return _cacheTime <> Nothing
        End Function

        Public Function ShouldSerializeDataTypeId() As Boolean
            ' Compares against Nothing, which is zero for an Integer, so a zero id is left out.
            Return _dataTypeId <> Nothing
        End Function

        Public Function ShouldSerializeDataTypeIds() As Boolean
            Return _dataSubTypeIds IsNot Nothing
        End Function
#End Region
#Region "CONSTRUCTORS"
        Public Sub New()
            _cacheTime = New TimeSpan(0, 0, 0)
        End Sub

        Public Sub New(ByVal fullPath As String,
                       Optional ByVal g As Integer() = Nothing,
                       Optional ByVal cExpiration As ExpirationEnums = ExpirationEnums.None,
                       Optional ByVal caType As CacheEnums = CacheEnums.Binary,
                   Optional ByVal dti As Integer = 0,
                       Optional ByVal dsti As Integer() = Nothing,
                       Optional ByVal cTime As TimeSpan = Nothing,
                       Optional ByVal desc As String = Nothing)
            ' With only a path given, the defaults are no expiration, Binary storage, a zero data
            ' type id and cache time, and no groups or subtype ids.
            MyBase.New(fullPath)

            _cacheTime = New TimeSpan(0, 0, 0)
            _cacheExpirationType = cExpiration
            _cacheType = caType
            _dataTypeId = dti
            _dataSubTypeIds = dsti
            _groups = g

            ' Ignores blank descriptions and keeps String.Empty.
            If Not String.IsNullOrWhiteSpace(desc) Then _description = desc
            ' A cTime of Nothing is TimeSpan.Zero, so this test only skips the zero value, which
            ' equals the preset anyway.
            If cTime <> Nothing Then _cacheTime = cTime
        End Sub

#End Region
#Region "OVERRIDEN"
        Overrides Function ToString() As String
            ' Joins the cache type name and Identifier with a dash; an empty Identifier still
            ' leaves the dash.
            Return $"{_cacheType.ToString()} - {Identifier.ToString()}"
        End Function
#End Region
    End Class
#End Region
End Namespace
