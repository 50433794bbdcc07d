Imports System.IO
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32
Imports Near.Models.EventArguments
Imports Near.Models.Enums
Imports FileInfo = Near.Models.IO.FileInfo
Imports Near.Models.Interfaces
Imports Talmedor.FileSystem
Imports Talmedor.Media.EventArguments
Imports Talmedor.Util.EventArguments

Namespace Models.TacticalMap
    ''' <summary>
    ''' Provides utilities for managing the N.E.A.R. 2 Tactical Map profiles in the current session of the application.
    ''' </summary>
    Public Class TacticalMapsManager
        Implements IProfileManager

        'MVVM Helper Methods
        Protected Sub OnPropertyChanged(Of T)(oldVal As T, newVal As T, <CallerMemberName()> Optional propName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedExtEventArgs(Of T)(oldVal, newVal, propName))
        End Sub

        Protected Sub OnPropertyChanged(<CallerMemberName()> Optional propName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Protected Function SetProperty(Of T)(ByRef backingField As T, newVal As T, <CallerMemberName()> Optional propName As String = Nothing, Optional provideChange As Boolean = True) As Object
            Dim oldVal As T = backingField

            ' If the value is equal, it returns early with no event, and the returned Object holds
            ' a boxed False.
            If EqualityComparer(Of T).Default.Equals(backingField, newVal) Then Return False

            backingField = newVal

            ' With provideChange, listeners receive PropertyChangedExtEventArgs carrying both the
            ' old and the new value.
            If provideChange Then OnPropertyChanged(oldVal, newVal, propName) Else OnPropertyChanged(propName)

            Return True
        End Function

#Region "Private Members"

        Private _createProfile As Boolean = False
        Private _deleteProfile As Boolean = False
        Private ReadOnly _rootDirectory As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Private ReadOnly _tacticalMapsFolder As String = String.Empty
        Private ReadOnly _tacticalMapExtension As String = ".ntm"
        Private _fileSystemWatcher As FileSysWatcher
        Private ReadOnly _profiles As New ObservableCollection(Of FileInfo)
        Private _activeProfile As FileInfo
#End Region

#Region "Events"

        Public Event ActiveProfileChanged(sender As Object, e As ProfileEventArgs) Implements IProfileManager.ActiveProfileChanged
        Public Event ProfileCreated(sender As Object, e As ProfileEventArgs) Implements IProfileManager.ProfileCreated
        Public Event ProfileDeleted(sender As Object, e As ProfileEventArgs) Implements IProfileManager.ProfileDeleted
        Public Event ProfileRenamed(sender As Object, e As ProfileEventArgs) Implements IProfileManager.ProfileRenamed
        Public Event PropertyChanged As PropertyChangedEventHandler Implements IProfileManager.PropertyChanged

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Gets the collection of currently available profiles.
        ''' </summary>
        Public ReadOnly Property Profiles As ObservableCollection(Of FileInfo) Implements IProfileManager.Profiles
            Get
                Return _profiles
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the currently active profile. At least one profile should be active.
        ''' </summary>
        Public Property ActiveProfile As FileInfo Implements IProfileManager.ActiveProfile
            Get
                Return _activeProfile
            End Get
            Set
                Dim oldVal = _activeProfile
                ' This event is raised only when SetProperty found the value changed.
                If SetProperty(_activeProfile, value, "ActiveProfile") Then
                    RaiseEvent ActiveProfileChanged(Me, New ProfileEventArgs(oldVal, value, ProfileChangeTypes.ActiveChange))
                End If
            End Set
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Creates a new N.E.A.R. 2 Tactical Map file according to the defined extension. Note this will spawn a Save File Dialog.
        ''' This will update the documents.
        ''' </summary>
        ''' <returns>True if a new N.E.A.R. 2 Tactical Map is created; False, otherwise.</returns>
        Public Function CreateNewProfile() As Boolean Implements IProfileManager.CreateNewProfile
            Dim dialog As New SaveFileDialog With
            {
                .FileName = "New N.E.A.R. 2 Tactical Map",
                .DefaultExt = _tacticalMapExtension,
                .AddExtension = True,
                .Filter = $"All Files |*.*| N.E.A.R. 2 Tactical Maps |*{_tacticalMapExtension}",
                .FilterIndex = 2
            }
            ' The folder is created first so that InitialDirectory points to an existing location.
            If Not Directory.Exists(_tacticalMapsFolder) Then Directory.CreateDirectory(_tacticalMapsFolder)
            dialog.InitialDirectory = _tacticalMapsFolder
            dialog.Title = "Create New N.E.A.R. 2 Tactical Map..."
            dialog.OverwritePrompt = True

            ' ShowDialog returns False when the user cancels, so Value is safe to read here.
            If dialog.ShowDialog().Value Then
                Dim fi As New System.IO.FileInfo(dialog.FileName)
                ' Creates or truncates the file to zero length and closes the handle at once.
                ' Overwriting was already confirmed by the dialog.
                Using fi.Create()
                End Using
                ' The profile list is not touched here. It changes only through the watcher
                ' handlers or SyncProfileList, which read only the maps folder.
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Saves the currently active profile into a user-defined location.
        ''' This will set the active mission.
        ''' </summary>
        ''' <returns>The full path of the Tactical Map if successful; empty string, otherwise.</returns>
        Public Function SaveProfileAs() As String Implements IProfileManager.SaveProfileAs
            Dim dialog As New SaveFileDialog
            Dim pFile As String = "New N.E.A.R. 2 Tactical Map"
            If _activeProfile IsNot Nothing Then
                pFile = $"{GetFirstAvailableName(_activeProfile.Name)}"
            End If
            dialog.FileName = pFile
            dialog.DefaultExt = _tacticalMapExtension
            dialog.AddExtension = True
            dialog.Filter = $"All Files |*.*| N.E.A.R. 2 Tactical Maps |*{_tacticalMapExtension}"
            dialog.FilterIndex = 2
            If Not Directory.Exists(_tacticalMapsFolder) Then Directory.CreateDirectory(_tacticalMapsFolder)
            dialog.InitialDirectory = _tacticalMapsFolder
            dialog.Title = "Save N.E.A.R. 2 Tactical Map As..."
            dialog.OverwritePrompt = True

            If dialog.ShowDialog().Value Then
                Dim fi As New System.IO.FileInfo(dialog.FileName)
                Using fi.Create()
                End Using
                ' Only an empty file is created here; nothing from the active profile is written
                ' to it.
                Return fi.FullName
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Delete a profile from the application list if it exists.
        ''' Note this does not delete the file itself.
        ''' </summary>
        ''' <param name="profileName">The name of the profile to be deleted.</param>
        ''' <returns>True if the profile has been removed from the list; False, otherwise</returns>
        Public Function DeleteProfile(profileName As String) As Boolean Implements IProfileManager.DeleteProfile
            ' Matching ignores case. Only the list entry goes, and ActiveProfile is not cleared
            ' even if it was this profile.
            For Each profile In _profiles
                If profile.Name.ToLowerInvariant() = profileName.ToLowerInvariant() Then
                    ' The Return right after Remove is required. Continuing the For Each over a
                    ' changed collection would throw InvalidOperationException.
                    _profiles.Remove(profile)
                    RaiseEvent ProfileDeleted(Me, New ProfileEventArgs(profile, Nothing, ProfileChangeTypes.Delete))
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Deletes the currently active profile from the directory it resides in.
        ''' </summary>
        ''' <returns>True if the profile has been deleted from the directory; False, otherwise</returns>
        Public Function DeleteActiveProfile() As Boolean Implements IProfileManager.DeleteActiveProfile
            If _activeProfile Is Nothing Then Return False
            Dim deadProfile = _activeProfile
            ' The list and _activeProfile are left as they are here. The list entry is removed
            ' only when the watcher reports the delete. File.Delete does not throw if the file is
            ' already missing.
            File.Delete(_activeProfile.FullPath)
            RaiseEvent ProfileDeleted(Me, New ProfileEventArgs(deadProfile, Nothing, ProfileChangeTypes.Delete))
            Return True
        End Function

        ''' <summary>
        ''' Opens the containing folder in the native file browser with the specified profile selected.
        ''' </summary>
        ''' <param name="profileName">The profile name to be browsed.</param>
        Public Sub BrowseToProfile(profileName As String) Implements IProfileManager.BrowseToProfile
            For Each profile In _profiles
                ' The loop does not stop at a match; each match opens its own Explorer window.
                If profile.Name.ToLowerInvariant() = profileName.ToLowerInvariant() Then
                    Process.Start("explorer.exe", "/n, /e, /select," & profile.FullPath)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Opens the containing folder in the native file browser with the active profile selected.
        ''' </summary>
        Public Sub BrowseToActiveProfile() Implements IProfileManager.BrowseToActiveProfile
            If _activeProfile IsNot Nothing Then Process.Start("explorer.exe", "/n, /e, /select," & _activeProfile.FullPath)
        End Sub

        ''' <summary>
        '''  Duplicates a specified profile by invoking the save file dialog.
        '''  Note this will not set the duplicated as the active mission
        ''' </summary>
        ''' <param name="profileName">The specified profile to duplicate</param>
        ''' <returns>True if a profile is duplicated and saved as another file; False, otherwise.</returns>
        Public Function DuplicateProfile(profileName As String) As Boolean Implements IProfileManager.DuplicateProfile
            ' With an empty list nothing can match, so no dialog is shown.
            If _profiles.Count = 0 Then Return False

            Dim source As FileInfo = Nothing
            For Each profile In _profiles
                If profile.Name.ToLowerInvariant() = profileName.ToLowerInvariant() Then
                    ' The loop does not stop at a match, so with several matches the last one is
                    ' used.
                    source = profile
                End If
            Next

            If source Is Nothing Then Return False

            Dim dialog As New SaveFileDialog With
            {
                .FileName = source.Name & " duplicate",
                .DefaultExt = _tacticalMapExtension,
                .AddExtension = True,
                .Filter = $"All Files |*.*| N.E.A.R. 2 Tactical Maps |*{_tacticalMapExtension}",
                .FilterIndex = 2
            }
            If Not Directory.Exists(_tacticalMapsFolder) Then Directory.CreateDirectory(_tacticalMapsFolder)
            dialog.InitialDirectory = _tacticalMapsFolder
            dialog.Title = "Save duplicate N.E.A.R. 2 Tactical Map As..."
            dialog.OverwritePrompt = True

            If Not dialog.ShowDialog().Value Then Return False
            ' Overwrite is allowed because the dialog already asked the user.
            File.Copy(source.FullPath, dialog.FileName, True)
            Return True
        End Function

        ''' <summary>
        ''' Duplicates the currently active profile by invoking the save file dialog.
        ''' Note this will not set the duplicated as the active mission
        ''' </summary>
        ''' <returns>True if the active profile is duplicated and saved as another file; False, otherwise.</returns>
        Public Function DuplicateActiveProfile() As Boolean Implements IProfileManager.DuplicateActiveProfile
            If _activeProfile Is Nothing Then Return False
            ' The lookup is by the active profile's Name, so DuplicateProfile finds it again
            ' case-insensitively.
            Return DuplicateProfile(_activeProfile.Name)
        End Function

        ''' <summary>
        ''' Updates the collection of available profiles based on the directory.
        ''' This should only be used when the application is loaded and when the file system has been changed.
        ''' </summary>
        Public Sub SyncProfileList() Implements IProfileManager.SyncProfileList

            'Remove missing profiles
            For i = _profiles.Count - 1 To 0 Step -1 'iterate in reverse
                If File.Exists(_profiles(i).FullPath) = False Then
                    Dim missingProfile = _profiles(i)
                    _profiles.RemoveAt(i)
                    RaiseEvent ProfileDeleted(Me, New ProfileEventArgs(missingProfile, Nothing, ProfileChangeTypes.Delete))
                End If
            Next

            'Add any profile files if found
            For Each profile In Directory.EnumerateFiles(_tacticalMapsFolder, $"*{_tacticalMapExtension}", SearchOption.TopDirectoryOnly)
                Dim pfi As New FileInfo(profile)
                ' ProfileCreated is raised only for files not already listed, where
                ' UpdateProfileList returned True.
                If UpdateProfileList(pfi) Then
                    RaiseEvent ProfileCreated(Me, New ProfileEventArgs(Nothing, pfi, ProfileChangeTypes.Create))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Updates the collection of available profiles by adding or removing the specified profile info on a logical basis.
        ''' </summary>
        ''' <param name="pfi">The <see cref="Near.Models.IO.FileInfo"/> object representing the profile to be used.</param>
        ''' <param name="delete">False if profile create or edit; True if profile delete.</param>
        ''' <remarks>This should be only used internally when the file system has been changed as a response to the appropriate events.</remarks>
        ''' <returns>True if the collection is updated; False, otherwise.</returns>
        Public Function UpdateProfileList(pfi As FileInfo, Optional delete As Boolean = False) As Boolean Implements IProfileManager.UpdateProfileList
            If delete = False Then
                For Each existing In _profiles
                    ' Duplicates are rejected by exact, case-sensitive Name. The lookups by
                    ' profile name elsewhere in this class ignore case.
                    If existing.Name = pfi.Name Then Return False
                Next
                _profiles.Add(pfi)
                Return True
            Else
                For Each toBeDeleted In _profiles
                    If toBeDeleted.Name = pfi.Name Then
                        ' Returning straight after Remove keeps the enumerator from advancing over
                        ' the changed collection.
                        _profiles.Remove(toBeDeleted)
                        Return True
                    End If
                Next
                Return False
            End If
        End Function

        ''' <summary>
        ''' Halts file system change monitoring.
        ''' </summary>
        Public Sub StopDirectoryWatch() Implements IProfileManager.StopDirectoryWatch
            ' Initialize must have run first, because _fileSystemWatcher is only assigned there.
            _fileSystemWatcher.StopWatch()
        End Sub

#End Region

#Region "Constructors"

        ''' <summary>Initializes a new instance of a <see cref="TacticalMapsManager"/> object.</summary>
        ''' <param name="tacticalMapsFolderPath">The path containing the tactical map profiles.</param>
        ''' <param name="mapExtension">The extension used for N.E.A.R. 2 Tactical Map files. Defaults to ".ntm"</param>
        ''' <exception cref="ArgumentNullException">Parameter <paramref name="tacticalMapsFolderPath"/> is null or empty.</exception>
        Public Sub New(tacticalMapsFolderPath As String, Optional mapExtension As String = "")
            ' A whitespace-only path is rejected as well, with the same exception.
            If String.IsNullOrWhiteSpace(tacticalMapsFolderPath) Then Throw New ArgumentNullException(NameOf(tacticalMapsFolderPath))
            _tacticalMapsFolder = tacticalMapsFolderPath
            ' A blank extension keeps ".ntm". The extension is used as a search suffix for the
            ' watcher, the folder scan and the dialogs.
            If Not String.IsNullOrWhiteSpace(mapExtension) Then _tacticalMapExtension = mapExtension
        End Sub

        ''' <summary>
        ''' Initializes and runs the manager.
        ''' </summary>
        ''' <param name="previousActiveProfileName">Specifies the active profile used prior to this call.</param>
        Public Overridable Sub Initialize(Optional previousActiveProfileName As String = "") Implements IProfileManager.Initialize
            ' The watcher is started before the first sync, so files that appear during the scan
            ' are still reported.
            _fileSystemWatcher = New FileSysWatcher(_tacticalMapsFolder, $"*{_tacticalMapExtension}", NotifyFilters.FileName Or NotifyFilters.LastWrite, False, AddressOf CcdHandler, AddressOf RenamedHandler, True)
            _fileSystemWatcher.StartWatch()

            SyncProfileList()
            If Not String.IsNullOrWhiteSpace(previousActiveProfileName) Then

                For Each profileInfo In _profiles
                    If profileInfo.Name.ToLowerInvariant() = previousActiveProfileName.ToLowerInvariant() Then
                        ActiveProfile = profileInfo
                        Exit For
                    End If
                Next

                ' If the previous name is no longer present, the first profile is used. With an
                ' empty list, ActiveProfile stays Nothing.
                If _profiles.Count > 0 AndAlso ActiveProfile Is Nothing Then ActiveProfile = _profiles(0)
            Else
                If _profiles.Count > 0 Then ActiveProfile = _profiles(0)
            End If
        End Sub

#End Region

#Region "Private Methods"

        Private Sub CcdHandler(sender As Object, e As FileSystemEventArgsExt)
            Dim pfi As New FileInfo(e.Source.FullPath)

            Select Case e.Source.ChangeType
                    'WatcherChangeTypes.All not needed, since we are watching only 1 specific set of events.
                Case WatcherChangeTypes.Created
                    Try
                        Dim attr As FileAttributes = File.GetAttributes(e.Source.FullPath)
                        ' Folders whose names match the map pattern are ignored.
                        If (attr And FileAttributes.Directory) = FileAttributes.Directory Then
                            Return
                        End If
                    Catch ex As Exception
                        ' If the attributes can't be read, for example because the file is already
                        ' gone again, the event is dropped.
                        Return
                    End Try

                    ' A Created event is acted on here only when a Deleted event came after an
                    ' earlier Created. In that sequence the profile is added, announced and made
                    ' active, and the flags are cleared. A plain Created event only sets
                    ' _createProfile and leaves the list unchanged until a Changed event arrives.
                    If _deleteProfile Then
                        UpdateProfileList(pfi)
                        RaiseEvent ProfileCreated(Me, New ProfileEventArgs(Nothing, pfi, ProfileChangeTypes.Create))
                        ActiveProfile = pfi
                        _deleteProfile = False
                    Else
                        _createProfile = True
                    End If

                Case WatcherChangeTypes.Deleted
                    ' Marks that a delete followed a create, so the next Created event is treated
                    ' as a completed save and the file becomes active.
                    If _createProfile Then
                        _deleteProfile = True
                        _createProfile = False
                    End If
                    UpdateProfileList(pfi, delete:=True)
                    RaiseEvent ProfileDeleted(Me, New ProfileEventArgs(pfi, Nothing, ProfileChangeTypes.Delete))

                ' Only Changed reaches this branch, because the watcher filters on FileName and
                ' LastWrite and renames go to RenamedHandler. Any write to a map file makes it the
                ' active profile.
                Case Else
                    UpdateProfileList(pfi)
                    RaiseEvent ProfileCreated(Me, New ProfileEventArgs(Nothing, pfi, ProfileChangeTypes.Create))
                    ActiveProfile = pfi
                    _createProfile = False
            End Select
        End Sub

        Private Sub RenamedHandler(sender As Object, e As RenamedEventArgsExt)
            Dim old As FileInfo = Nothing
            For Each profile In _profiles
                If profile.FullPath = e.Source.OldFullPath Then
                    old = profile
                    ' Exit For is needed for the same reason: the collection was just changed
                    ' under the enumerator. Paths are matched exactly, including case.
                    _profiles.Remove(profile)
                    Exit For
                End If
            Next

            Dim pfi As New FileInfo(e.Source.FullPath)
            UpdateProfileList(pfi)
            RaiseEvent ProfileRenamed(Me, New ProfileEventArgs(old, pfi, ProfileChangeTypes.Rename))
            ' A renamed map always becomes the active profile, even if it was not active before.
            ActiveProfile = pfi
        End Sub

        Private Function GetSameNameCount(name As String) As Integer
            If Directory.Exists(_tacticalMapsFolder) = False Then Directory.CreateDirectory(_tacticalMapsFolder)

            Dim counter = 0
            Dim pattern = $"^{name}( \(\d+\))?{_tacticalMapExtension}$"
            Dim r As New Regex(pattern, RegexOptions.Compiled)
            Dim profileDirectory = New DirectoryInfo(_tacticalMapsFolder)
            For Each item In profileDirectory.GetFiles($"*{_tacticalMapExtension}")
                Dim m = r.Match(item.Name & item.Extension)
                If m.Success Then counter += 1
            Next

            Return counter
        End Function

        Private Function GetFirstAvailableName(name As String) As String
            If Directory.Exists(_tacticalMapsFolder) = False Then Directory.CreateDirectory(_tacticalMapsFolder)

            ' Example: if "Map.ntm" exists, "Map (1).ntm" to "Map (10).ntm" are tried in turn and
            ' the first free one is returned. If all ten exist, "Map.ntm" is returned and the
            ' dialog's overwrite prompt covers it. The result always includes the extension.
            If File.Exists($"{_tacticalMapsFolder}\{name}{_tacticalMapExtension}") = True Then
                For i = 1 To 10
                    If File.Exists($"{_tacticalMapsFolder}\{name} ({i}){_tacticalMapExtension}") = False Then
                        Return $"{name} ({i}){_tacticalMapExtension}"
                    End If
                Next
                Return $"{name}{_tacticalMapExtension}"
            Else
                Return $"{name}{_tacticalMapExtension}"
            End If
        End Function

#End Region

    End Class
End Namespace
