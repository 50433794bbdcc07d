' Series keeps a sorted collection of episodes and finds them by a linear scan on EpisodeId. It
' can also rename an episode's file on disk to match the episode's text form. SeriesManager
' extends a multi-directory watcher and filters created, deleted and renamed events by the watched
' file types. Each event that passes goes first to an optional callback and then to the base
' class's OnCcd or OnRenamed. Disposing drops both callbacks before the base class is disposed.
Imports System.IO
Imports Talmedor.Collections
Imports Talmedor.Media.Structs
Imports Talmedor.Util
Imports Talmedor.FileSystem
Imports Talmedor.Media.EventArguments

Namespace Media
<Serializable>
Public Class Series
    Inherits NotifyPropertyChangedExtObject
    Implements IComparable(Of Series)

    ''' <summary>
    ''' Compares names ignoring case under the current culture. A Nothing argument throws.
    ''' </summary>
    Public Function CompareTo(objToCompareTo As Series) As Integer Implements IComparable(Of Series).CompareTo
        If objToCompareTo Is Nothing Then
            Throw New NullReferenceException("Object is not set to an instance of Series.")
        End If

        Return String.Compare(_name, objToCompareTo.Name, StringComparison.CurrentCultureIgnoreCase)
    End Function

    Private _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Private Set(value As String)
            If Not _name = value Then
                _name = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property

    Private ReadOnly _episodes As SortedObservableCollection(Of Episode) = New SortedObservableCollection(Of Episode)(Nothing)
    Public ReadOnly Property Episodes As SortedObservableCollection(Of Episode)
        Get
            Return _episodes
        End Get
    End Property

    Public Sub New(seriesName As String)
        _name = seriesName
    End Sub

    Public Sub AddEpisode(ep As Episode)
        ' An episode whose id is already present is ignored without notice, so ids stay unique.
        If Not ContainsEpisode(ep.EpisodeId) Then
            _episodes.Add(ep)
        End If
    End Sub

    Public Sub RemoveEpisode(epId As EpisodeId)
        ' Return right after Remove means the loop does not keep enumerating the collection it
        ' just changed.
        If ContainsEpisode(epId) Then
            For Each e As Episode In _episodes
                If e.EpisodeId = epId Then
                    _episodes.Remove(e)
                    Return
                End If
            Next
        End If
    End Sub

    Public Sub RemoveEpisode(ep As Episode)
        ' Matches by the collection's own equality for Episode, not by id.
        If _episodes.Contains(ep) Then
            _episodes.Remove(ep)
        End If
    End Sub

    Public Sub RenameEpisode(epName As String, epId As EpisodeId)
        ' An unknown id does nothing.
        If ContainsEpisode(epId) Then FindEpisode(epId).Name = epName
    End Sub

    Public Sub RenameEpisodeFile(epName As String, epId As EpisodeId)
        If ContainsEpisode(epId) Then
            Dim ep As Episode = FindEpisode(epId)

            ' The name is set first because ep.ToString, which becomes the new file name, includes
            ' it. Id s1e2 named Pilot moves the file to its directory as "s1e2 - Pilot".
            ep.Name = epName

            Dim f As FileInfo = New FileInfo(ep.EpisodeFileInfo.FullPath)

            Dim n As String = f.DirectoryName & "\" & ep.ToString

            ' If MoveTo throws, the new name stays but the stored path is not updated.
            f.MoveTo(n)
            ep.UpdateFilePath(n)
        End If
    End Sub

    Public Sub UpdateEpisodeFilePath(newFilePath As String, oldFilePath As String)
        For Each ep As Episode In _episodes
            ' Exact string match on the full path; only the first match is updated.
            If ep.EpisodeFileInfo.FullPath = oldFilePath Then
                ep.UpdateFilePath(newFilePath)
                Return
            End If
        Next
    End Sub

    Public Function ContainsEpisode(epId As EpisodeId) As Boolean
        For Each ep As Episode In _episodes
            If ep.EpisodeId = epId Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when no episode has the id; callers above check ContainsEpisode first.
    ''' </summary>
    Public Function FindEpisode(epId As EpisodeId) As Episode
        For Each ep As Episode In _episodes
            If ep.EpisodeId = epId Then Return ep
        Next
        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return "TODO"
    End Function
End Class

Public Class SeriesManager
    Inherits MultiDirectoryWatcher

    ''' <summary>
    ''' Optional callbacks; when Nothing, events still reach the base class's OnCcd and OnRenamed.
    ''' </summary>
    Private _ccdMethod As CcdDelegate
    Private _renamedMethod As RenamedDelegate
    Private ReadOnly _series As SortedObservableCollection(Of Series) = New SortedObservableCollection(Of Series)(Nothing)
    Public ReadOnly Property Series As SortedObservableCollection(Of Series)
        Get
            Return _series
        End Get
    End Property

    Private _disposed As Boolean

    Public Sub New(Optional ByVal ccdMethod As CcdDelegate = Nothing, Optional ByVal renamedMethod As RenamedDelegate = Nothing)
        MyBase.New()
        _ccdMethod = ccdMethod
        _renamedMethod = renamedMethod
    End Sub

    Protected Overrides Sub CcdHandler(ByVal sender As Object, ByVal e As FileSystemEventArgsExt)
        ' Only Created and Deleted are handled; every other change type is dropped.
        Select Case e.Source.ChangeType
            Case WatcherChangeTypes.Created
                ' Created events must pass DeterminePathType as a FileMatch. Deleted events only
                ' need IsFileTypeWatched to accept the path.
                If FileSysWatcherHelper.DeterminePathType(e.Source.FullPath, _FileTypes.ToList) = Enums.PathTypes.FileMatch Then
                    ' The callback always runs before OnCcd.
                    If Not _ccdMethod Is Nothing Then _ccdMethod(sender, e)
                    OnCcd(sender, e)
                End If
            Case WatcherChangeTypes.Deleted
                If FileSysWatcherHelper.IsFileTypeWatched(e.Source.FullPath, _FileTypes.ToList) Then
                    If Not _ccdMethod Is Nothing Then _ccdMethod(sender, e)
                    OnCcd(sender, e)
                End If
        End Select
    End Sub

    Protected Overrides Sub RenamedHandler(ByVal sender As Object, ByVal e As RenamedEventArgsExt)
        ' The check uses the new path after the rename.
        If FileSysWatcherHelper.DeterminePathType(e.Source.FullPath, _FileTypes.ToList) = Enums.PathTypes.FileMatch Then
            If Not _renamedMethod Is Nothing Then _renamedMethod(sender, e)
            OnRenamed(sender, e)
        End If
    End Sub

    ' Dispose
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The flag keeps the callbacks from being cleared twice, while the base class's Dispose
        ' still runs on every call.
        If Not _disposed Then
            ' Release callback
            _ccdMethod = Nothing
            _renamedMethod = Nothing

            ' Set a flag to indicate that we've already disposed.    
            _disposed = True
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
