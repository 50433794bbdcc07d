' Holds the description of a file as listed by an update source: its path plus a comparison mode,
' version, size, creation time and free text, all fixed at construction. The mode string selects
' which of these values an update check compares, and Checksum exposes the description only in
' checksum mode.
Imports Talmedor.Deployment.Enums

Namespace FileSystem
  <Serializable>
  Public Class RemoteFileInformationExt
    Inherits FileInformation

    Private ReadOnly _checkMode As UpdateCheckModes
    Private ReadOnly _fileVersion As Version
    Private ReadOnly _size As ULong
    Private ReadOnly _creationTime As Date
    Private ReadOnly _description As String

    #Region "Proberties"

    Public ReadOnly Property CheckMode As UpdateCheckModes
      Get
        Return _checkMode
      End Get
    End Property

    Public ReadOnly Property FileVersion As Version
      Get
        Return _fileVersion
      End Get
    End Property

    Public ReadOnly Property Size As ULong
      Get
        Return _size
      End Get
    End Property

    Public ReadOnly Property CreationTime As Date
      Get
        Return _creationTime
      End Get
    End Property

    Public ReadOnly Property Description As String
      Get
        Return _description
      End Get
    End Property

    Public ReadOnly Property Checksum As String
      Get
        If _checkMode = UpdateCheckModes.Checksum AndAlso Not String.IsNullOrWhiteSpace(_description) Then
          Return _description
        Else
          Return String.Empty
        End If
      End Get
    End Property

    #End Region

    #Region "New"

    Public Sub New(ByVal filePath As String, ByVal mode As String, ByVal fVersion As String, ByVal fSize As ULong, ByVal cTime As Date, Optional ByVal description As String = Nothing)
      ' Der Basis-Konstruktor
      MyBase.New(filePath)

      ' Mode mapping: blank gives Version, cs gives CreationAndSize, crc gives Checksum and any
      ' other text gives Unknown.
      If String.IsNullOrWhiteSpace(mode) Then
        _checkMode = UpdateCheckModes.Version
      ElseIf mode = "cs" Then
        _checkMode = UpdateCheckModes.CreationAndSize
      ElseIf mode = "crc" Then
        _checkMode = UpdateCheckModes.Checksum
      Else
        _checkMode = UpdateCheckModes.Unknown
      End If

      If String.IsNullOrWhiteSpace(fVersion) Then
        ' Die Schlüsselbedingung...
        _fileVersion = Nothing
      Else
        ' Version.Parse throws on text without at least major and minor parts, such as 1 or 1.x,
        ' so a bad version fails the whole construction.
        _fileVersion = Version.Parse(fVersion)
      End If

      _size = fSize
      _creationTime = cTime
      _description = description
    End Sub

    #End Region

    #Region "Public Overrides"

    Public Overrides Function ToString() As String
      ' Ist leicht unperformant, aber was solls
      If _fileVersion Is Nothing Then
        ' Without a version the size is shown instead, e.g. setup - 1024 bytes; Name omits the
        ' extension.
        Return $"{ Name } - { Size } bytes"
      Else
        Return $"{ Name } - { _fileVersion.ToString() }"
      End If
    End Function

    #End Region

  End Class
End Namespace
