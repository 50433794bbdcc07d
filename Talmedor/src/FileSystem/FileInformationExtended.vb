Imports Talmedor.Math

Namespace FileSystem
  ''' <summary>
  ''' Bestimmte Funktionen sind nur ausführbar, wenn die Datei existiert
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable>
  Public Class FileInformationExtended
    Inherits FileInformation

    #Region "New"

    ''' <summary>
    ''' Initialisiert einen Leeren Talmedor.FileSystem-Dateiinformationsobjekt
    ''' </summary>
    ''' <remarks>Vorsicht, dieser Konstruktor ist daher sehr anfällig für Fehler.</remarks>
    Public Sub New()
      MyBase.New
    End Sub

    ''' <summary>
    ''' Initialisiert einen Talmedor.FileSystem-Dateiinformationsobjekt mit Hilfe einer Datei
    ''' </summary>
    ''' <param name="fullPath">Der Pfad der Datei</param>
    ''' <remarks>Für das Referenzieren von Dateien, die noch nicht existieren: <seealso cref="Talmedor.FileSystem.FileInformation"/>.</remarks>
    Public Sub New(ByVal fullPath As String)
      MyBase.New(fullPath)
    End Sub

    #End Region

    #Region "Properties"

    Public ReadOnly Property FileVersion As Version
      Get
        ' Returns Nothing for a missing file or one with no version strings.
        If Not Exists Then Return Nothing

        Dim fileVersionStr As String = FileVersionInfo.GetVersionInfo(_FullPath).FileVersion
        If String.IsNullOrWhiteSpace(fileVersionStr) Then
          ' Falls back to ProductVersion when FileVersion is empty.
          fileVersionStr = FileVersionInfo.GetVersionInfo(_FullPath).ProductVersion

          If String.IsNullOrWhiteSpace(fileVersionStr) Then Return Nothing
        End If

        fileVersionStr = fileVersionStr.Replace(", ", ".")
        If fileVersionStr.Contains(" ") Then fileVersionStr = fileVersionStr.Substring(0, fileVersionStr.IndexOf(" ", StringComparison.OrdinalIgnoreCase))
        If fileVersionStr.Contains("-") Then fileVersionStr = fileVersionStr.Substring(0, fileVersionStr.LastIndexOf("-", StringComparison.OrdinalIgnoreCase))
        Return Version.Parse(fileVersionStr)
      End Get
    End Property

    Public ReadOnly Property Size As ULong
      Get
        ' A missing file reports 0, the same as an empty file.
        If Not Exists Then Return 0

        Return CULng((New IO.FileInfo(_FullPath)).Length)
      End Get
    End Property

    Public ReadOnly Property LastWriteTime As DateTime
      Get
        ' Nothing for a Date is DateTime.MinValue, not a null value.
        If Not Exists Then Return Nothing

        Return IO.File.GetLastWriteTime(_FullPath)
      End Get
    End Property

    Public ReadOnly Property DriveInfo As IO.DriveInfo
      Get
        If Exists Then
          ' The drive is derived from the file path, and only for existing files.
          Return New IO.DriveInfo(_FullPath)
        Else
          Return Nothing
        End If
      End Get
    End Property

    #End Region

  End Class
End Namespace
