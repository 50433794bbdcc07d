Imports System
Imports System.IO
Imports System.Windows

Imports Talmedor.Media.EventArguments

Namespace FileSystem
  ''' <summary>
  ''' Wraps one FileSystemWatcher and posts its notifications to the WPF dispatcher. Either the
  ''' delegates passed in or the class's own events are called there.
  ''' </summary>
  Public Class FileSysWatcher

        ' ReSharper disable FieldCanBeMadeReadOnly.Local
    ' ReSharper disable InconsistentNaming
    Private WithEvents _watcher As New FileSystemWatcher

    Private _ccdMethod As CcdDelegate

    Private _renamedMethod As RenamedDelegate

    ' ReSharper restore InconsistentNaming
    ' ReSharper restore FieldCanBeMadeReadOnly.Local

    #Region "Public Properties"

    Public ReadOnly Property Watcher As FileSystemWatcher
      Get
        Return _watcher
      End Get
    End Property

    ' ReSharper disable once MemberCanBeInternal
    ' ReSharper disable once MemberCanBePrivate.Global
    Public Event Ccd As CcdEventHandler

    ' ReSharper disable once MemberCanBeInternal
    ' ReSharper disable once MemberCanBePrivate.Global
    Public Event Renamed As RenamedEventHandler

    #End Region

    #Region "CTor"

    ''' <summary>
    ''' Erstellt ein neues FileSysWatcher-Objekt
    ''' </summary>
    ''' <param name="path">Der zu überwachende Pfad</param>
    ''' <param name="filter">Dadurch kann man alle Dateien außer bestimmte Ignorieren lassen</param>
    ''' <param name="notifyFilter"></param>
    ''' <param name="includeSubDir">Ob die Unterverzeichnisse auch beachtet werden sollen</param>
    ''' <param name="ccdMethod"></param>
    ''' <param name="renamedMethod"></param>
    ''' <param name="createPath">Wenn angegeben: Den Pfad erstellen, falls er nicht existiert.</param>
    ''' <remarks></remarks>
    Public Sub New(path As String, _
           Optional filter As String = "*.*", _
           Optional notifyFilter As NotifyFilters = (NotifyFilters.FileName Or NotifyFilters.LastWrite Or NotifyFilters.DirectoryName), _
           Optional includeSubDir As Boolean = True, _
           Optional ccdMethod As CcdDelegate = Nothing, _
           Optional renamedMethod As RenamedDelegate = Nothing, _
           Optional createPath As Boolean = False)
      ' A missing path throws ArgumentException unless createPath asks for the directory to be
      ' created.
      If Not IO.Directory.Exists(path) Then
        If createPath Then
          IO.Directory.CreateDirectory(path)
        Else
          Throw New ArgumentException("The specified path does not exist or could not be found.")
        End If
      End If

      _watcher.Path = path
      _watcher.Filter = filter
      _watcher.NotifyFilter = notifyFilter
      _watcher.IncludeSubdirectories = includeSubDir
      _ccdMethod = ccdMethod
      _renamedMethod = renamedMethod
    End Sub

    #End Region

    #Region "Public Methods"

    ''' <summary>
    ''' Stops events before clearing the watcher. After this call, StartWatch and StopWatch can no
    ''' longer be used.
    ''' </summary>
    Public Sub Dispose()
      StopWatch()
      _watcher = Nothing
      _ccdMethod = Nothing
      _renamedMethod = Nothing
    End Sub

    Public Sub StartWatch()
      _watcher.EnableRaisingEvents = True
    End Sub

    Public Sub StopWatch()
      _watcher.EnableRaisingEvents = False
    End Sub

    ' ReSharper disable once UnusedMember.Global
    Public Sub SetPath(newPath As String)
      ' A path that does not exist is ignored, and the previous path stays watched.
      If Not IO.Directory.Exists(newPath) Then Return

      _watcher.Path = newPath
    End Sub

    ' ReSharper restore once UnusedMember.Global

    #End Region

    #Region "Private Methods"

    ''' <summary>
    ''' FileSystemWatcher raises on a worker thread. BeginInvoke queues the call on the UI
    ''' dispatcher so handlers can touch WPF objects. Without Application.Current the notification
    ''' is dropped.
    ''' </summary>
    Private Sub _watcher_Ccd(sender As Object, e As System.IO.FileSystemEventArgs) Handles _watcher.Created, _watcher.Deleted, _watcher.Changed
      If _ccdMethod Is Nothing Then
        ' With no callback given, the class's own Ccd event is raised on the dispatcher instead.
        Dim tmp As InvokeCcdDelegate = AddressOf RaiseCcdOnGuiThread

        ' ReSharper disable once PossibleNullReferenceException
        Application.Current?.Dispatcher?.BeginInvoke(tmp, {sender, New FileSystemEventArgsExt(e, _watcher?.Path)})
      Else
        ' _watcher?.Path gives Nothing if Dispose cleared the watcher while a notification was
        ' still being handled.
        Application.Current?.Dispatcher?.BeginInvoke(_ccdMethod,
          {sender, New FileSystemEventArgsExt(e, _watcher?.Path)})
      End If
    End Sub

    Private Sub RaiseCcdOnGuiThread(sender As Object, e As FileSystemEventArgsExt)
      RaiseEvent Ccd(sender, e)
    End Sub

    Private Sub _watcher_Renamed(sender As Object, e As RenamedEventArgs) Handles _watcher.Renamed
      If _renamedMethod Is Nothing Then
        ' Same routing as for Ccd, carrying both the old and the new name from RenamedEventArgs.
        Dim tmp As InvokeRenamedDelegate = AddressOf RaiseRenamedOnGuiThread
        Application.Current?.Dispatcher?.BeginInvoke(tmp,
          {sender, New RenamedEventArgsExt(e, _watcher?.Path)})
      Else
        Application.Current?.Dispatcher?.BeginInvoke(_renamedMethod,
          {sender, New RenamedEventArgsExt(e, _watcher?.Path)})
      End If
    End Sub

    Private Sub RaiseRenamedOnGuiThread(sender As Object, e As RenamedEventArgsExt)
      RaiseEvent Renamed(sender, e)
    End Sub

    #End Region

    #Region "Delegates"

    ''' <summary>
    ''' Delegat des NormalEvents
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Delegate Sub CcdDelegate(sender As Object, e As Media.EventArguments.FileSystemEventArgsExt)

    ' ReSharper disable once MemberCanBePrivate.Global
    Public Delegate Sub CcdEventHandler(sender As Object, e As Media.EventArguments.FileSystemEventArgsExt)

    ''' <summary>
    ''' BeginInvoke takes a Delegate, so a method group needs a concrete delegate type to be passed.
    ''' </summary>
    Private Delegate Sub InvokeCcdDelegate(sender As Object, e As Media.EventArguments.FileSystemEventArgsExt)

    ''' <summary>
    ''' Delegat des "Renamed" Events
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Delegate Sub RenamedDelegate(sender As Object, e As Media.EventArguments.RenamedEventArgsExt)

    ' ReSharper disable once MemberCanBePrivate.Global
    Public Delegate Sub RenamedEventHandler(sender As Object, e As Media.EventArguments.RenamedEventArgsExt)

    Private Delegate Sub InvokeRenamedDelegate(sender As Object, e As Media.EventArguments.RenamedEventArgsExt)

    #End Region

    ' ReSharper restore FieldCanBeMadeReadOnly.Local
    ' ReSharper restore InconsistentNaming

  End Class
End Namespace
