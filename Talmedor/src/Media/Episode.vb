' Represents one episode identified by season and episode number, with a name and file information
' that raise change notifications. Ordering sorts by season, then by episode number. The file path
' can only be replaced through UpdateFilePath.
Imports Talmedor.Media.Structs
Imports Talmedor.Util
Imports Talmedor.FileSystem

Namespace Media
<Serializable>
Public Class Episode
    Inherits NotifyPropertyChangedExtObject
    Implements IComparable(Of Episode)

    ''' <summary>
    ''' Season decides first and episode number only breaks ties, so s1e10 sorts before s2e1. A
    ''' Nothing argument throws.
    ''' </summary>
    Public Function CompareTo(objToCompareTo As Episode) As Integer Implements IComparable(Of Episode).CompareTo
        If objToCompareTo Is Nothing Then
            Throw New NullReferenceException("Object is not set to an instance of Episode.")
        End If

        Dim f As Integer
        Dim s As Integer = _episodeId.SeasonNr.CompareTo(objToCompareTo._episodeId.SeasonNr)
        If s = 0 Then
            f = _episodeId.EpisodeNr.CompareTo(objToCompareTo._episodeId.EpisodeNr)
        Else
            f = s
        End If
        Return f
    End Function

    ''' <summary>
    ''' Set only in the constructor, so the sort key never changes afterwards.
    ''' </summary>
    Private ReadOnly _episodeId As EpisodeId
    Public ReadOnly Property EpisodeId As EpisodeId
        Get
            Return _episodeId
        End Get
    End Property

    Private _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' Notifies only when the name really changes.
            If Not _name = value Then
                _name = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property

    Private _episodeFileInfo As FileInformation
    Public Property EpisodeFileInfo As FileInformation
        Get
            Return _episodeFileInfo
        End Get
        Private Set(value As FileInformation)
            ' The setter is private; UpdateFilePath goes through it, so a differing path raises
            ' EpisodeFileInfo.
            If Not _episodeFileInfo = value Then
                _episodeFileInfo = value
                OnPropertyChanged("EpisodeFileInfo")
            End If
        End Set
    End Property

    Public Sub New(ByVal id As EpisodeId, ByVal filePath As String)
        _episodeId = id
        ' Written to the field directly, so construction raises no notification.
        _episodeFileInfo = New FileInformation(filePath)
    End Sub

    Public Sub UpdateFilePath(ByVal newFilePath As String)
        EpisodeFileInfo = New FileInformation(newFilePath)
    End Sub

    Public Overrides Function ToString() As String
        ' A blank or missing name leaves just the id, e.g. s1e2 instead of s1e2 - Pilot.
        If (Not String.IsNullOrWhiteSpace(_name)) Then
            Return String.Format("{0} - {1}", _episodeId, _name)
        End If
        Return String.Format("{0}", _episodeId)
    End Function
End Class
End Namespace
