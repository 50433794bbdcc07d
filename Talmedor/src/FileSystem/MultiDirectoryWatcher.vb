' Keeps one running FileSysWatcher for each directory in WatchedDirectories that exists and whose
' drive is ready, and forwards their change and rename notifications as its own Ccd and Renamed
' events. Adding or removing directories starts or disposes matching watchers through the
' CollectionChanged handler, while StartWatch and StopWatch rebuild or drop the whole set; both
' paths share the private _fileSysWatchers list and look entries up by path. Notifications go from
' each watcher through the overridable CcdHandler and RenamedHandler to OnCcd and OnRenamed, so a
' subclass can filter or react before the events are raised.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.IO

Imports Talmedor.Media.EventArguments
Imports Talmedor.Collections

Namespace FileSystem
  ''' <summary>
  ''' Aber muss auch mal sein...
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable>
  Public MustInherit Class MultiDirectoryWatcher
    Inherits Util.DisposableNotifyPropertyChangedExtObj

    ' ReSharper disable FieldCanBeMadeReadOnly.Local
    ' ReSharper disable InconsistentNaming

    Private ReadOnly _fileSysWatchers As New List(Of FileSysWatcher)
    Protected _FileTypes As New ObservableCollection(Of String)
    Protected WithEvents _WatchedDirectories As New SortedObservableCollection(Of DirectoryInformation)(Nothing)

    ' ReSharper restore InconsistentNaming
    ' ReSharper restore FieldCanBeMadeReadOnly.Local

    #Region "Public Properties"

    Public Property FileTypes As ObservableCollection(Of String)
      Get
        Return _FileTypes
      End Get
      Set(value As ObservableCollection(Of String))
        ' Reference check: assigning the same collection instance raises no PropertyChanged.
        If value Is _FileTypes Then Return

        _FileTypes = value
        OnPropertyChanged("FileTypes")
      End Set
    End Property

    ' ReSharper disable once MemberCanBeProtected.Global
    Public ReadOnly Property WatchedDirectories As SortedObservableCollection(Of DirectoryInformation)
      Get
        Return _WatchedDirectories
      End Get
    End Property

    Public Event Ccd As CcdEventHandler
    Public Event Renamed As RenamedEventHandler

    #End Region

    #Region "Protected Methods"

    ' ReSharper disable once MemberCanBeProtected.Global
    Protected Overridable Sub CcdHandler(sender As Object, e As FileSystemEventArgsExt)
      ' Passed to every watcher as its callback; FileSysWatcher posts it through the application
      ' dispatcher, so it runs on that thread, and an override can skip OnCcd to suppress the
      ' event.
      OnCcd(sender, e)
    End Sub

    ' ReSharper disable once MemberCanBeProtected.Global
    Protected Overridable Sub RenamedHandler(sender As Object, e As RenamedEventArgsExt)
      OnRenamed(sender, e)
    End Sub

    ' ReSharper disable once MemberCanBeProtected.Global
    Protected Overridable Sub OnCcd(sender As Object, e As FileSystemEventArgsExt)
      RaiseEvent Ccd(sender, e)
    End Sub

    ' ReSharper disable once MemberCanBeProtected.Global
    Protected Overridable Sub OnRenamed(sender As Object, e As RenamedEventArgsExt)
      RaiseEvent Renamed(sender, e)
    End Sub

    #End Region

    #Region "Public Methods"

    Public Sub StartWatch()
      For Each directoryInfo In _WatchedDirectories
        ' OrElse short-circuits, so DriveInfo is only read for directories that exist; missing
        ' folders and drives that are not ready stay unwatched until a later StartWatch.
        If Not directoryInfo.Exists OrElse Not directoryInfo.DriveInfo.IsReady Then Continue For
        ' An existing watcher for the same path is kept, so calling StartWatch repeatedly creates
        ' no duplicate watchers or duplicate events.
        If FindFileSysWatcher(directoryInfo.FullPath) IsNot Nothing Then Continue For

        ' Filter *.* with subdirectories included; FileTypes is not consulted here.
        Dim fileSysWatcher = New FileSysWatcher(directoryInfo.FullPath,
          "*.*", NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite,
          True, New FileSysWatcher.CcdDelegate(AddressOf CcdHandler),
          New FileSysWatcher.RenamedDelegate(AddressOf RenamedHandler))

        fileSysWatcher.StartWatch()
        _fileSysWatchers.Add(fileSysWatcher)
      Next
    End Sub

    Public Sub StopWatch()
      For Each fileSysWatcher In _fileSysWatchers
        ' Dispose stops event raising and drops the underlying watcher, so entries cannot be
        ' reused and the list is cleared next.
        fileSysWatcher.Dispose()
      Next
      ' WatchedDirectories is left intact, so a later StartWatch recreates watchers for the same
      ' directories.
      _fileSysWatchers.Clear()
    End Sub

    ' ReSharper disable once MemberCanBeProtected.Global
    Protected Function FindFileSysWatcher(watchedDir As String) As FileSysWatcher
      For Each fileSysWatcher In _fileSysWatchers
        ' Compares lower-cased paths exactly as given, so C:\Dir matches c:\dir but not C:\Dir\;
        ' disposed watchers are always removed from the list, so Watcher is never Nothing here.
        If fileSysWatcher.Watcher.Path.ToLower = watchedDir.ToLower Then
          Return fileSysWatcher
        End If
      Next

      Return Nothing
    End Function

    #End Region

    ''' <summary>
    ''' Wird nicht aufgerufen, wenn man den Observable Collection selbst ausgetauscht hat (also this._Watchedirectories = ...), 
    ''' sondern nur wenn man ihr was hinzugefügt oder entfernt hat (diverse Add, Remove etc.)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _watchedDirectories_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) _
      Handles _WatchedDirectories.CollectionChanged
      ' Add and Remove start or stop watchers, and Reset, raised when the collection is cleared,
      ' stops them all. Replace and Move leave the watchers unchanged.
      Select Case e.Action
        Case NotifyCollectionChangedAction.Add
          ' New directories are watched at once, with the same existence and drive checks as
          ' StartWatch.
          For Each dirInfo As DirectoryInformation In e.NewItems
            If Not dirInfo.Exists OrElse Not dirInfo.DriveInfo.IsReady Then Continue For

            Dim fileSysWatcher = New FileSysWatcher(dirInfo.FullPath,
              "*.*", NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite,
              True, New FileSysWatcher.CcdDelegate(AddressOf CcdHandler),
              New FileSysWatcher.RenamedDelegate(AddressOf RenamedHandler))

            fileSysWatcher.StartWatch()
            _fileSysWatchers.Add(fileSysWatcher)
          Next

        Case NotifyCollectionChangedAction.Remove
          For Each dirInfo As DirectoryInformation In e.OldItems
            ' Directories skipped when added have no watcher and are passed over.
            Dim fsw = FindFileSysWatcher(dirInfo.FullPath)
            If fsw Is Nothing Then Continue For

            fsw.Dispose()
            _fileSysWatchers.Remove(fsw)
          Next

        Case NotifyCollectionChangedAction.Reset
          ' Clearing raises Reset without OldItems, so every watcher is stopped instead of being
          ' looked up one by one.
          StopWatch()
      End Select
    End Sub

    #Region "Delegates"

    Public Delegate Sub CcdDelegate(sender As Object, e As FileSystemEventArgsExt)

    Public Delegate Sub CcdEventHandler(sender As Object, e As FileSystemEventArgsExt)

    Public Delegate Sub RenamedDelegate(sender As Object, e As RenamedEventArgsExt)

    Public Delegate Sub RenamedEventHandler(sender As Object, e As RenamedEventArgsExt)

    #End Region

  End Class
End Namespace
