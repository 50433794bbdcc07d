' Describes one entry of a remote file listing, built from the attributes of an XML element: name,
' size, directory flag, MIME type and two Unix timestamps. A blank instance made with the
' parameterless constructor serves IXmlListItem as a factory. Its Parse hands each element to the
' XML constructor, which fills every field through ParseInternal. Equality compares the listed
' metadata, not object identity.
Imports Talmedor.Web
Imports Talmedor.Util
Imports Talmedor.Util.Extensions
Imports Talmedor.Util.Interfaces

Namespace FileSystem
Public Class RemoteFileInformation
  Inherits FileInformation
  Implements IXmlListItem(Of RemoteFileInformation)

#Region " Fields "

  Private _size As ULong
  Private _mimeType As String
  Private _creationTime As Date
  Private _lastModifiedTime As Date
  Private _isDirectory As Boolean

#End Region

#Region " Public Interface "

#Region " Methods "

  ''' <summary>
  ''' Ignores the current instance's fields and returns a fresh object, so one blank instance can
  ''' parse any number of elements.
  ''' </summary>
  Public Function Parse(xmlData As XmlHelper) As RemoteFileInformation Implements IXmlListItem(Of RemoteFileInformation).Parse
    Return New RemoteFileInformation(xmlData)
  End Function

#End Region

#Region " Properties "

  Public ReadOnly Property Size As ULong
    Get
      Return _size
    End Get
  End Property

  Public ReadOnly Property MimeType As String
    Get
      Return _mimeType
    End Get
  End Property

  Public ReadOnly Property CreationTime As Date
    Get
      Return _creationTime
    End Get
  End Property

  Public ReadOnly Property LastModifiedTime As Date
    Get
      Return _lastModifiedTime
    End Get
  End Property

  Public ReadOnly Property IsDirectory As Boolean
    Get
      Return _isDirectory
    End Get
  End Property

#End Region

#Region " Operators "

  ''' <summary>
  ''' Two entries match when size, Name, directory flag and both timestamps agree; MimeType does not
  ''' take part.
  ''' </summary>
  Public Shared Operator =(a As RemoteFileInformation, b As RemoteFileInformation) As Boolean
    If a Is Nothing AndAlso b Is Nothing Then
      Return True
    ElseIf (a Is Nothing AndAlso Not b Is Nothing) OrElse (Not a Is Nothing AndAlso b Is Nothing) Then
      Return False
    ElseIf a.Size = b.Size AndAlso _
      a.Name = b.Name AndAlso _
      a._isDirectory = b._isDirectory AndAlso _
      Date.Compare(a._lastModifiedTime, b._lastModifiedTime) = 0 AndAlso _
      Date.Compare(a._creationTime, b._creationTime) = 0 Then
      Return True
    Else
      Return False
    End If
  End Operator

  Public Shared Operator <>(a As RemoteFileInformation, b As RemoteFileInformation) As Boolean
    Return Not a = b
  End Operator

#End Region

#End Region

#Region " Constructors "

  Public Sub New()
  End Sub

  Protected Friend Sub New(xmlData As XmlHelper)
    ParseInternal(xmlData)
  End Sub

#End Region

#Region " Private Methods "

  ''' <summary>
  ''' Each field comes from the XML attribute of the given name. The name attribute fills the
  ''' inherited _FullPath, and cTime and lastMod are Unix timestamps turned into dates by WebHelper.
  ''' </summary>
  Private Sub ParseInternal(xmlData As XmlHelper)
    _FullPath = xmlData.ParseToValue(Of String)("name", Talmedor.Util.Enums.XmlEntities.Attribute, Nothing)
    _size = xmlData.ParseToValue(Of ULong)("size", Talmedor.Util.Enums.XmlEntities.Attribute, Nothing)
    _isDirectory = xmlData.ParseToValue(Of Boolean)("dir", Talmedor.Util.Enums.XmlEntities.Attribute, Nothing)
    _mimeType = xmlData.ParseToValue(Of String)("mime", Talmedor.Util.Enums.XmlEntities.Attribute, Nothing)
    _creationTime = WebHelper.UnixTimeStampToDateTime(xmlData.ParseToValue(Of Double)("cTime", Talmedor.Util.Enums.XmlEntities.Attribute, Nothing))
    _lastModifiedTime = WebHelper.UnixTimeStampToDateTime(xmlData.ParseToValue(Of Double)("lastMod", Talmedor.Util.Enums.XmlEntities.Attribute, Nothing))
  End Sub

#End Region

#Region " Overrides "

  Public Overrides Function ToString() As String
    ' The size is the raw byte count with no unit scaling, so a 1048576-byte file reads as
    ' "1048576 Bytes".
    Return $"{NameAndExtension}: {_size} Bytes"
  End Function

#End Region

End Class
End Namespace
