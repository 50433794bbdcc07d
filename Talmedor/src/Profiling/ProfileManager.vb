Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports Talmedor.FileSystem
Imports Talmedor.Profiling.EventArguments

Namespace Profiling

    ''' <summary>
    ''' Manages <seealso cref="ProfileEntity"/>-objects. Profiles are saved as XML files.
    ''' Nothing to be declared, but a basis to expose an identical interface to different property types.
    ''' </summary>
    ''' <typeparam name="T">The type of the contained entities. Needs to be a subtype of <seealso cref="ProfileEntity"/></typeparam>
    ''' <remarks>
    ''' XmlSerializer doesn't support ObservableSortedDictionary
    ''' </remarks>
    <Serializable()>
    Public MustInherit Class ProfileManager(Of T As {ProfileEntity, New})
        Implements Util.Interfaces.INotifyPropertyChangedExt

        '//-------------------------------------------------------------------
        '//  NotifyPropertyChanged()
        '//-------------------------------------------------------------------
        ''' <summary>
        ''' Member of INotifyPropertyChanged and INotifyPropertyChangedExt interfaces
        ''' </summary>
        ''' <remarks></remarks>
        <NonSerialized()>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements Util.Interfaces.INotifyPropertyChangedExt.PropertyChanged
        ''' <summary>
        ''' Generic NotifyPropertyChanged.
        ''' </summary>
        ''' <typeparam name="U"></typeparam>
        ''' <param name="oldVal"></param>
        ''' <param name="newVal"></param>
        ''' <param name="propName"> Auto-set by the compiler. </param>
        Protected Sub OnPropertyChanged(Of U)(ByVal oldVal As U, ByVal newVal As U, <System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propName As String = Nothing)
            '' setting [propName] as "CallerMemberName" enables it
            '' to be auto set by the compiler
            RaiseEvent PropertyChanged(Me, New Util.EventArguments.PropertyChangedExtEventArgs(Of U)(oldVal, newVal, propName))
        End Sub
        ''' <summary>
        ''' Non-Generic version.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Sub OnPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
        End Sub

#Region "Members & Properties"

#Region "Members"
        ''' <summary>
        ''' Everything before the last backslash of the assembly location, e.g. "C:\App\tool.exe"
        ''' gives "C:\App".
        ''' </summary>
        Protected ReadOnly _RootDirectory As String = System.Reflection.Assembly.GetExecutingAssembly.Location.Substring(0, System.Reflection.Assembly.GetExecutingAssembly.Location.LastIndexOf("\", System.StringComparison.CurrentCulture)) ' the folder where the .exe resides 

        ''' <summary>
        ''' These defaults stay in force whenever the matching constructor argument is null, empty
        ''' or whitespace.
        ''' </summary>
        Protected ReadOnly _ProfileSavePath As String = String.Empty    ''< path where Profiles are saved to
        Protected ReadOnly _ProfileExtension As String = ".pf"     ''< filename extension of particle profiles
        Protected ReadOnly _ProfileType As String = String.Empty ''< type of the profile (used in MessageBox-texts)

        ''' <summary>
        ''' These flags carry state between separate watcher callbacks. As NonSerialized fields they
        ''' come back False after deserialization.
        ''' </summary>
        <NonSerialized()>
        Private _createProfile As Boolean = False
        <NonSerialized()>
        Private _deleteProfile As Boolean = False

        <NonSerialized()>
        Private _fileSystemWatcher As FileSysWatcher
#End Region

#Region "Property variables"
        ''' <summary>
        ''' Only _profiles and _ActiveProfile travel with a serialized instance. The entities, views
        ''' and watcher come back as Nothing, so Initialize must run again.
        ''' </summary>
        Private _profiles As New ObservableCollection(Of FileInformation)
        Protected _ActiveProfile As FileInformation
        <NonSerialized()>
        Protected _ProfileEntities As ObservableCollection(Of T)
#End Region

#Region "Properties"
        '//-------------------------------------------------------------------
        '//  Profiles
        '//-------------------------------------------------------------------
        ''' <summary>
        ''' An collection of <seealso cref="ProfileEntity"/>-instances. Populated on <see cref="ProfileManager(Of T).Initialize"/>
        ''' or on creation of a new Profile file with <see cref="CreateNewProfile()"/> 
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Profiles As ObservableCollection(Of FileInformation)
            Get
                Return _profiles
            End Get
            Private Set(value As ObservableCollection(Of FileInformation))
                ' Reference comparison: assigning the same collection instance raises no
                ' notification.
                If _profiles Is value Then Exit Property
                _profiles = value

                OnPropertyChanged()
            End Set
        End Property

        '//-------------------------------------------------------------------
        '//  CurrentParticleProfile
        '//-------------------------------------------------------------------
        ''' <summary>
        ''' The currently chosen <seealso cref="FileInformation"/>-object. Populated on call of <see cref="ProfileManager(Of T).SetActiveProfileFromString"/>
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Setter calls <see cref="ProfileManager(Of T).ClearProfile"/> if <paramref name="value"/> is null, 
        ''' else <see cref="ProfileManager(Of T).ImportProfile"/></remarks>
        Public Overridable Property ActiveProfile As FileInformation
            Get
                Return _ActiveProfile
            End Get
            Set(value As FileInformation)
                ' The import or clear and both notifications run only when the value differs under
                ' FileInformation's <> operator. Assigning an equal value leaves ProfileEntities
                ' untouched.
                If _ActiveProfile <> value Then
                    _ActiveProfile = value

                    ' Nothing clears the entities and any other value loads them from disk. Both
                    ' need Initialize to have created _ProfileEntities first.
                    If _ActiveProfile Is Nothing Then
                        ClearProfile()
                    Else
                        ImportProfile()
                    End If
                    ' The entities are loaded before the notifications, so listeners reacting to
                    ' ActiveProfile already see the new contents.
                    InternalPropertyChanged()

                    OnPropertyChanged()
                End If
            End Set
        End Property

        Public MustOverride Sub SetProfileEntitiesView()

        Protected MustOverride Sub InternalPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propName As String = Nothing)

        '//-------------------------------------------------------------------
        '//  ProfileEntityCollection
        '//-------------------------------------------------------------------
        ''' <summary>
        ''' A collection of <seealso cref="ProfileEntity"/>-objects, populated on call of <see cref="ImportProfile"/>.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ProfileEntities As ObservableCollection(Of T)
            Get
                Return _ProfileEntities
            End Get
            Private Set(value As ObservableCollection(Of T))
                If _ProfileEntities Is value Then Exit Property
                _ProfileEntities = value

                OnPropertyChanged()
            End Set
        End Property

        '//-------------------------------------------------------------------
        '//  ParticleProfileView
        '//-------------------------------------------------------------------
        ''' <summary>
        ''' The CollectionView for the <seealso cref="ProfileManager(Of T).Profiles"/>-collection.
        ''' </summary>
        <NonSerialized()>
        Private _profileView As CollectionView
        Public Property ProfileView As CollectionView
            Get
                Return _profileView
            End Get
            Private Set(value As CollectionView)
                If _profileView Is value Then Exit Property
                _profileView = value

                OnPropertyChanged()
            End Set
        End Property

        '//-------------------------------------------------------------------
        '//  ParticleTypeView
        '//-------------------------------------------------------------------
        ''' <summary>
        ''' The CollectionView for the <seealso cref="ParticleProfile.ParticleEntities"/>-collection.
        ''' </summary>
        <NonSerialized()>
        Protected _ProfileEntitiesView As CollectionView
        Public Property ProfileEntitiesView As CollectionView
            Get
                Return _ProfileEntitiesView
            End Get
            Protected Set(value As CollectionView)
                If _ProfileEntitiesView Is value Then Exit Property
                _ProfileEntitiesView = value

                OnPropertyChanged()
            End Set
        End Property

#End Region

#End Region

#Region "Methods"
        '//--------------------------------------------------------------------------------
        '//  ProfileCreatedEvent                                                                                                                    
        '//--------------------------------------------------------------------------------
        ''' <summary>Delegate for ProfileCreated event invocator. </summary>
        Public Delegate Sub ProfileCreatedEventHandler(ByVal sender As Object, ByVal e As ProfileCreatedEventArgs)
        ''' <summary> Event raised when a profile file has been created or changed. </summary>
        <NonSerialized()>
        Public Event ProfileCreated As ProfileCreatedEventHandler

#Region "Constructor"
        '//-------------------------------------------------------------------
        '//  Constructor
        '//-------------------------------------------------------------------
        Public Sub New(ByVal path As String, ByVal extension As String, ByVal profileType As String)
            If Not String.IsNullOrWhiteSpace(path) Then
                _ProfileSavePath = path
            End If

            If Not String.IsNullOrWhiteSpace(extension) Then
                _ProfileExtension = extension
            End If

            If Not String.IsNullOrWhiteSpace(profileType) Then
                _ProfileType = profileType
            End If
        End Sub
#End Region

#Region "Initialization"
        '//-------------------------------------------------------------------
        '//  InitializeTypeListView
        '//-------------------------------------------------------------------
        ''' <summary>
        ''' Initializes the <seealso cref="ParticleTypeView"/>-object with the collection of <seealso cref="ParticleType"/>-objects.
        ''' </summary>
        Public Overridable Sub Initialize(Optional ByVal comparer As IComparer(Of T) = Nothing, Optional ByVal sorted As Boolean = True)
            '' initialize the list of ParticleTypes
            If sorted Then
                ' The sorted flag only chooses the collection class. Files are always read and
                ' written as ObservableCollection(Of T) XML.
                ProfileEntities = New Collections.SortedObservableCollection(Of T)(comparer)
            Else
                ProfileEntities = New ObservableCollection(Of T)
            End If

            ' An existing list, for example one restored with the serialized instance, is kept
            ' rather than replaced.
            If _profiles Is Nothing Then
                Profiles = New ObservableCollection(Of FileInformation)
            End If

            '' initialize the CollectionView for the profiles
            ProfileView = New ListCollectionView(_profiles)
            ' Sorting by the Name property applies to the view only; _profiles itself stays in
            ' insertion order.
            ProfileView.SortDescriptions.Add(New System.ComponentModel.SortDescription("Name", System.ComponentModel.ListSortDirection.Ascending))
            OnPropertyChanged("ProfileView")

            '' initialize FileSysWatcher 
            _fileSystemWatcher = New FileSysWatcher(_ProfileSavePath, "*" & _ProfileExtension, IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.LastWrite, False, AddressOf CcdHandler, AddressOf RenamedHandler, True)
            ' The watcher starts before SyncProfileList scans the folder, so a file created during
            ' the scan is still reported. The double add is harmless because UpdateProfileList
            ' skips names already listed.
            _fileSystemWatcher.StartWatch()
            SyncProfileList()
        End Sub

        Private Sub CcdHandler(sender As Object, e As Media.EventArguments.FileSystemEventArgsExt)
            Dim profileFileInfo As New FileInformation(e.Source.FullPath)

            Select Case e.Source.ChangeType
                Case IO.WatcherChangeTypes.Created                          '' file created - could be a new file OR a file created by a file manipulation of a file already in the list
                    ' The handler keeps a small state machine across events. A first Created only
                    ' sets _createProfile and adds nothing to the list; the entry is added by the
                    ' Changed event that follows. A Deleted that arrives while _createProfile is
                    ' set turns into _deleteProfile. The next Created for that name is then
                    ' treated as the same profile written again: it is re-added, made active, and
                    ' reported with False.
                    If _deleteProfile Then                                  '' flag set in the deletion case of the if-else - if set, then file has been deleted AND re-created under the same name
                        UpdateProfileList(profileFileInfo)
                        ActiveProfile = profileFileInfo
                        _deleteProfile = False
                        RaiseEvent ProfileCreated(Me, New EventArguments.ProfileCreatedEventArgs(profileFileInfo, False))
                    Else
                        _createProfile = True                               '' flag the profile having been created
                        Exit Select
                    End If

                Case IO.WatcherChangeTypes.Deleted                          '' a profile has been deleted
                    If _createProfile Then                                  '' being deleted AND new file created, file must have been re-created through manipulation
                        _deleteProfile = True
                        _createProfile = False
                    End If
                    UpdateProfileList(profileFileInfo, True)

                ' Every change type other than Created and Deleted lands here, in practice
                ' Changed, since renames go to RenamedHandler. This branch adds the file if its
                ' Name is new, makes it active, clears the pending-create flag and reports the
                ' event with True.
                Case Else                         '' file has been changed
                    UpdateProfileList(profileFileInfo)
                    ActiveProfile = profileFileInfo
                    _createProfile = False
                    RaiseEvent ProfileCreated(Me, New EventArguments.ProfileCreatedEventArgs(profileFileInfo, True))

            End Select
        End Sub

        Private Sub RenamedHandler(sender As Object, e As Media.EventArguments.RenamedEventArgsExt)
            '' a profile has been renamed. Delete the old item
            For Each profile In _profiles
                ' Rename removes by the old full path, and only the first match.
                If profile.FullPath = e.Source.OldFullPath Then
                    _profiles.Remove(profile)
                    ' Leave the loop right after Remove. Continuing to enumerate an
                    ' ObservableCollection after it was modified throws InvalidOperationException.
                    Exit For
                End If
            Next

            '' create/merge the new item
            Dim profileFileInfo As New FileInformation(e.Source.FullPath)

            UpdateProfileList(profileFileInfo)
            ' The renamed file becomes active, which reloads its entities through the
            ' ActiveProfile setter.
            ActiveProfile = profileFileInfo
        End Sub

        ''' <summary>
        ''' Synchronizes the profile list with the files in the profile folder.
        ''' </summary>
        Public Sub SyncProfileList()
            '' check directory for potentially deleted profiles
            For ix = _profiles.Count - 1 To 0 Step -1
                ' Walking backwards keeps the remaining indices valid after each RemoveAt.
                If Not IO.File.Exists(_profiles(ix).FullPath) Then _profiles.RemoveAt(ix)
            Next

            '' check directory for potentially new profile files
            For Each profile In System.IO.Directory.EnumerateFiles(_ProfileSavePath, "*" & _ProfileExtension, IO.SearchOption.TopDirectoryOnly)
                ' Names already listed are skipped, so re-running the sync adds only files that
                ' are new.
                UpdateProfileList(New FileInformation(profile))
            Next
        End Sub
#End Region

#Region "Profile Management"

        ''' <summary>
        ''' The logic of the new profile feature.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks> Will wait for <seealso cref="FileSysWatcher"/> to catch the creation, as this seems to be the 
        ''' most reliable way to do so.</remarks>
        Public Function CreateNewProfile() As Boolean
            '' show save file dialog
            Dim addPartProfileSaveDiag As New Microsoft.Win32.SaveFileDialog
            With addPartProfileSaveDiag
                ' With _ProfileType "Particle" this gives "New Particle Profile", and the
                ' extension is appended by AddExtension.
                .FileName = String.Format("New {0} Profile", _ProfileType)
                .DefaultExt = _ProfileExtension
                .AddExtension = True
                ' With ".pf" and "Particle" this gives "All Files |*.*| Particle Profile Files
                ' (.pf) |*.pf". FilterIndex is 1-based, so 2 preselects the profile filter.
                .Filter = String.Format("All Files |*.*| {1} Profile Files ({0}) |*{0}", _ProfileExtension, _ProfileType)
                .FilterIndex = 2

                '' sanitize the profile save directory to prevent FileNotFoundExceptions
                '' avoid thread racing by checking it each and every time
                If Not IO.Directory.Exists(_ProfileSavePath) Then
                    ' The dialog's InitialDirectory and the watched folder both need this
                    ' directory, and it may have been removed since Initialize.
                    IO.Directory.CreateDirectory(_ProfileSavePath)
                End If

                .InitialDirectory = _ProfileSavePath
                .Title = String.Format("Create new {0} profile...", _ProfileType)
                .OverwritePrompt = True
            End With

            '' if save file dialog returns okay, set new profile
            If addPartProfileSaveDiag.ShowDialog.Value Then
                Dim fileInfo As New IO.FileInfo(addPartProfileSaveDiag.FileName)
                ' This creates or truncates the chosen file to zero bytes and closes it at once.
                ' The list entry and activation arrive through the watcher handlers, not from this
                ' method. ImportProfile treats the zero-length file as an empty profile.
                Using fileInfo.Create
                End Using

                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Removes the <seealso cref="FileInformation"/>-object held in <see cref="CurrentParticleProfile"/> from disk.
        ''' </summary>
        ''' <returns>True if _ActiveProfile is not nothing, False otherwise.</returns>
        ''' <remarks>Upon return, if true, this will raise a <seealso cref="IO.FileSystemWatcher"/>-event.</remarks>
        Public Function DeleteProfile() As Boolean
            '' if no profile is selected, else delete it and return true.
            If _ActiveProfile Is Nothing Then Return False
            ' Only the file is deleted here. The list entry is removed by the watcher's Deleted
            ' case, and File.Delete does not throw when the file is already gone.
            IO.File.Delete(_ActiveProfile.FullPath)

            Return True
        End Function

        ''' <summary>
        ''' Update the <see cref="Profiles"/>-Collection. Used to keep its content consistent with the actual state of the project's profile path.
        ''' </summary>
        ''' <param name="profileFileInformation">The <seealso cref="Profiles"/>-object to be updated / deleted.</param>
        ''' <param name="deletion">Flag indicating whether the profileFileInfo should be deleted.</param>
        ''' <returns>False if the deletion / update fails due to o.R.'s, true if it succeeds</returns>
        Protected Function UpdateProfileList(ByVal profileFileInformation As FileInformation, Optional ByVal deletion As Boolean = False) As Boolean
            If Not deletion Then
                ''Check if object already exists, else add it to _profiles.
                For Each profile In _profiles
                    ' Entries are matched by Name, not by FullPath, so a second file whose Name
                    ' equals a listed one is not added.
                    If profile.Name = profileFileInformation.Name Then
                        '' item already in _profiles -> do nothing
                        Return False
                    End If
                Next
                _profiles.Add(profileFileInformation)
                Return True
            End If

            For Each profile In _profiles
                If profile.Name = profileFileInformation.Name Then
                    '' item already in _profiles -> remove it
                    _profiles.Remove(profile)
                    Return True
                End If
            Next
            '' profile doesn't exist -> do nothing
            Return False
        End Function

        ''' <summary>
        ''' Redundant since profile is cleared by setting the new profile which, in turn, clears the collection (through #ImportProfile)
        ''' </summary>
        Public Overridable Sub ClearProfile()
            ' Requires Initialize to have run, otherwise _ProfileEntities is Nothing.
            _ProfileEntities.Clear()
        End Sub
#End Region

#Region "Profile Import & Export"
        ''' <summary>
        ''' Exports the contents of <seealso cref="ProfileManager(Of T).ProfileEntities"/> into an XML file.
        ''' </summary>
        ''' <param name="statusStr">The status result of the export.</param>
        Public Overridable Function ExportProfile(Optional ByRef statusStr As String = Nothing) As Boolean
            If _ActiveProfile Is Nothing Then               '' ParticleProfile is null
                statusStr = "No profile file selected..."
                Return False
            End If

            If _ProfileEntities Is Nothing Then
                statusStr = "The entity collection hasn't been initialized yet..."
                Return False
            End If

            ' The element layout written here must match what ImportProfile and LoadProfile
            ' deserialize, which is also ObservableCollection(Of T).
            Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of T)))
            Dim xmlWriterSettings As New System.Xml.XmlWriterSettings
            With xmlWriterSettings
                .IndentChars = vbTab
                .Indent = True
                .NewLineOnAttributes = False
                ' CloseOutput makes xmlWriter.Close also close the file stream that
                ' XmlWriter.Create opened on the path.
                .OmitXmlDeclaration = True
                .CloseOutput = True
            End With

            Dim xmlWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(_ActiveProfile.FullPath, xmlWriterSettings)

            ser.Serialize(xmlWriter, _ProfileEntities)
            ' Closing releases the file, so the watcher's change event and the reimport it
            ' triggers can open it.
            xmlWriter.Close()

            statusStr = "Successfully saved the profile file."
            Return True
        End Function

        ''' <summary>
        ''' Imports the current <seealso cref="ProfileManager(Of T).ProfileEntities"/> collection.
        ''' </summary>
        Public Overridable Function ImportProfile() As Boolean
            '' sanity check to prevent a .InvalidOperationalException if another file with a .pf-extension, created by another
            '' application, is placed in the profile folder
            If _ActiveProfile Is Nothing Then Return False
            ' Assigning the field rather than the property raises no PropertyChanged and does not
            ' call ClearProfile. The current entities stay as they were.
            If Not _ActiveProfile.Exists Then
                _ActiveProfile = Nothing
                Return False
            End If

            '' set up a serializer
            Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of T)))

            '' start a FileStreamReader
            Using fileStreamReader As New System.IO.StreamReader(_ActiveProfile.FullPath)
                '' if _ActiveProfile's file is empty, fuggeddaboutit
                '' this behavior will occur if the _ActiveProfile was "recreated" by the FileSysWatcher
                If fileStreamReader.BaseStream.Length = 0 Then
                    ' A zero-length file, as left by CreateNewProfile, yields an empty entity list
                    ' instead of a serializer error on an empty document.
                    ClearProfile()
                    Return True
                End If

                '' if there are already entries in the collection, clear it
                Try
                    '' read from the stream
                    Dim tempCollection = DirectCast(ser.Deserialize(fileStreamReader), ObservableCollection(Of T))

                    '' transfer to ParticleType collection 
                    If _ProfileEntities.Count <> 0 Then _ProfileEntities.Clear()

                    ' Clear runs only after Deserialize has returned, so a file that fails to
                    ' parse leaves the previous entries in place. Entries are copied into the
                    ' existing collection instance so that ProfileEntitiesView and any bindings
                    ' keep pointing at the same object.
                    For Each profileEntity In tempCollection
                        _ProfileEntities.Add(profileEntity)
                    Next
                Catch ex As Exception
                    '' User hit save in the file dialog, then clicked cancel -> file has 0 bytes. Method generates an empty list.
                    '' This doesn't crash the xmlSerializer, just generates an empty list which is the correct behaviour.
                    '' -> the entities stay as they were, and the failure is reported as False.
                    '' apparently, more things can go wrong during deserialization than anticipated,
                    '' among them memory corruption as well.
                    Return False
                End Try
            End Using
            ' False comes from a null or non-existent active profile, or from a file that could
            ' not be read.
            Return True
        End Function

        ''' <summary>
        ''' Duplicates the <seealso cref="ActiveProfile"/>-file.
        ''' </summary>
        ''' <param name="statusStr"></param>
        ''' <returns></returns>
        Public Overridable Function DuplicateProfile(Optional ByRef statusStr As String = Nothing) As Boolean
            If _ActiveProfile Is Nothing Then               '' ParticleProfile is null
                statusStr = "Cannot duplicate a non-existent profile."
                Return False
            End If

            ' Requires Initialize to have run, since _ProfileEntities is only created there. An
            ' active profile with no entries is refused.
            If _ProfileEntities.Count = 0 Then
                statusStr = "Duplicating an empty profile doesn't make much sense..."
                Return False
            End If


            '' show save file dialog
            Dim duplicateProfileSaveDiag As New Microsoft.Win32.SaveFileDialog
            With duplicateProfileSaveDiag
                ' For a profile named "Alpha" the suggested file name is "Alpha duplicate".
                .FileName = _ActiveProfile.Name & " duplicate"
                .DefaultExt = _ProfileExtension
                .AddExtension = True
                .Filter = String.Format("All Files |*.*| Taxation Profile Files ({0}) |*{0}", _ProfileExtension)
                .FilterIndex = 2

                '' sanitize the profile save directory to prevent FileNotFoundExceptions
                '' avoid thread racing by checking it each and every time
                If Not IO.Directory.Exists(_ProfileSavePath) Then
                    IO.Directory.CreateDirectory(_ProfileSavePath)
                End If

                .InitialDirectory = _ProfileSavePath
                .Title = "Save duplicate profile as..."
                .OverwritePrompt = True
            End With

            '' if save file dialog returns okay, set new profile and save entity collection to disk
            If duplicateProfileSaveDiag.ShowDialog.Value Then
                ' Overwrite is True to match OverwritePrompt, where the user has already agreed to
                ' replace the file. The copy is taken from the file on disk, so entity changes not
                ' yet written by ExportProfile are not in the duplicate.
                IO.File.Copy(_ActiveProfile.FullPath, duplicateProfileSaveDiag.FileName, True)
                statusStr = "Profile successfully duplicated!"
                Return True
            Else
                statusStr = "Duplication aborted by user..."
                Return False
            End If
        End Function
#End Region

#Region "Utilities"
        '//-------------------------------------------------------------------
        '//  BrowseToProfileFile
        '//-------------------------------------------------------------------
        ''' <summary>
        ''' Opens explorer.exe and selects the current Profile file.
        ''' </summary>
        ''' <returns>False if <see cref="ProfileManager(Of T).ActiveProfile"/> is null, True otherwise.</returns>
        ''' <remarks></remarks>
        Public Overridable Function BrowseToProfileFile() As Boolean
            If _ActiveProfile Is Nothing Then Return False

            ' /select opens a new window with the file highlighted. The path is quoted so that
            ' spaces in folder names survive as one argument.
            System.Diagnostics.Process.Start("explorer.exe", "/n, /e, /select,""" & _ActiveProfile.FullPath & """")
            Return True
        End Function

#End Region

#Region "ProfileEntityCollection Manipulations"
        '//--------------------------------------------------------------------------------
        '//  RemoveParticleType()
        '//--------------------------------------------------------------------------------
        ''' <summary>
        ''' Removes a <seealso cref="ParticleType"/>-instance from <see cref="CurrentParticleProfile"/>.<see cref="ParticleProfile.ParticleEntities"/>.
        ''' </summary>
        ''' <returns>True if the particleType was removed, false otherwise.</returns>
        ''' <remarks>Note: the method works by comparing the names of the objecta instead of reference comparison.</remarks>
        Public Overridable Function Remove(profileEntity As T) As Boolean
            '' iterate the particleTypes and remove the first one that matches [particleType]'s name
            For Each definedParticleType In _ProfileEntities
                ' Matches on Name, so an equal-named copy removes the stored instance. Only the
                ' first match is removed.
                If definedParticleType.Name = profileEntity.Name Then
                    ' Return right after Remove, because further enumeration of the modified
                    ' collection would throw.
                    _ProfileEntities.Remove(definedParticleType)
                    Return True
                End If
            Next

            '' no match found, signal failure
            Return False
        End Function

        ''' <summary>
        ''' Update the <seealso cref="ProfileManager(Of T).ProfileEntities"/>-collection.
        ''' </summary>
        ''' <param name="profileEntity"> The <seealso cref="ProfileEntity"/> to be added to the <seealso cref="ParticleProfile.ParticleEntities"/>-collection.</param>
        ''' <returns>True if the <paramref name="particleType"/> does not occur within the <seealso cref="CurrentParticleProfile"/>.<seealso cref="ParticleProfile.ParticleEntities"/>-collection and can therefore
        ''' be added, false if it already occurs. </returns>
        Public Overridable Function UpdateProfileEntityCollection(profileEntity As T) As Boolean
            For Each p In _ProfileEntities
                ' A duplicate Name is rejected, which keeps Names unique within the entities as
                ' long as additions go through this method.
                If p.Name = profileEntity.Name Then Return False
            Next
            _ProfileEntities.Add(profileEntity)
            Return True
        End Function

        ''' <summary>
        ''' Fills the caller's collection instead of ProfileEntities and does not change
        ''' ActiveProfile. The file must exist, because the StreamReader is opened outside the Try
        ''' and a missing file throws to the caller.
        ''' </summary>
        Public Overridable Function LoadProfile(ByRef col As ObservableCollection(Of T), ByVal profileInfo As FileInformation) As Boolean
            '' sanity check to prevent a .InvalidOperationalException if another file with a .pf-extension, created by another
            '' application, is placed in the profile folder
            If profileInfo Is Nothing Then Return False

            '' set up a serializer
            Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of T)))

            '' start a FileStreamReader
            Using fileStreamReader As New System.IO.StreamReader(profileInfo.FullPath)
                '' if _ActiveProfile's file is empty, fuggeddaboutit
                '' this behavior will occur if the _ActiveProfile was "recreated" by the FileSysWatcher
                If fileStreamReader.BaseStream.Length = 0 Then
                    col.Clear()
                    Return True
                End If

                '' if there are already entries in the collection, clear it
                Try
                    '' read from the stream
                    Dim tempCollection = DirectCast(ser.Deserialize(fileStreamReader), ObservableCollection(Of T))

                    '' transfer to ParticleType collection 
                    If col.Count <> 0 Then col.Clear()


                    ' The caller's collection is cleared and refilled only after a successful
                    ' read, as in ImportProfile.
                    For Each profileEntity In tempCollection
                        col.Add(profileEntity)
                    Next
                Catch ex As Exception
                    '' User hit save in the file dialog, then clicked cancel -> file has 0 bytes. Method generates an empty list.
                    '' This doesn't crash the xmlSerializer, just generates an empty list which is the correct behaviour.
                    '' -> the caller's collection stays as it was, and the failure is reported as False.
                    '' apparently, more things can go wrong during deserialization than anticipated,
                    '' among them memory corruption as well.
                    Return False
                End Try
            End Using
            Return True
        End Function

#End Region
#End Region
    End Class

End Namespace
