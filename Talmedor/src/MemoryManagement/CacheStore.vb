Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml
Imports System.Xml.Serialization
Imports Talmedor.FileSystem
Imports Talmedor.Util

Namespace MemoryManagement
    <Serializable()>
    Public Class CacheStore
        Inherits MultiDirectoryWatcher
        Implements Global.Talmedor.Util.Interfaces.IGroupManager

        ''' <summary>
        ''' This dictionary store all groups which will be known later on, the 
        ''' actual dictionary which stores all groups for the .g. IGroupManager-
        ''' interface.
        ''' </summary>
        ''' <remarks></remarks>
        <NonSerialized()>
        Private ReadOnly _groupsDictionary As New Dictionary(Of Integer, Group)
        Private _disposed As Boolean

#Region "IGroupManager"
        ''' <summary>
        ''' Will be the dictionary that stores all groups which will be known 
        ''' later on, the dictionary hsa to be implemented by the 
        ''' .g. Iindependent from resetting.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property GroupsDictionary As Dictionary(Of Integer, Group) Implements Interfaces.IGroupManager.GroupsDictionary
            Get
                Return _groupsDictionary
            End Get
        End Property

        ''' <summary>
        ''' Will try to add a group to the group manager, allows adding a 
        ''' single or multiple groups. If the first added group has a parent
        ''' it's called an child group which has to be linked with its
        ''' parent (or parents). So after adding one or multiple groups
        ''' the method checks the group manager to link the groups which 
        ''' have parent before returning. If linking of the added groups fails
        ''' the method returns 'false'.
        ''' </summary>
        ''' <param name="g">The group to be added to the group manager.</param>
        ''' <param name="link">Determines if groups should be linked before 
        ''' returning or not.</param>
        ''' <returns>'True' if the addition was successful,
        ''' independent from added groups to link (they will still be stored
        ''' but unlinked if there are parent groups missing in the dictionary), 
        ''' otherwise 'false' (in this case the group was not added, 
        ''' linking won't be touched).</returns>
        ''' <remarks></remarks>
        Function TryAddGroup(g As Group, Optional [link] As Boolean = True) As Boolean Implements Interfaces.IGroupManager.TryAddGroup
            If g Is Nothing Then Return False

            If Not GroupsDictionary.Keys.Contains(g.Id) Then
                GroupsDictionary.Add(g.Id, g.Clone())
                If [link] Then LinkGroups()
                Return True
            Else
                If [link] Then LinkGroups()
                Return False
            End If
        End Function

        ''' <summary>
        ''' Will try to add all the (multiple) given group(s)
        ''' to the group manager, allows adding a 
        ''' single or multiple groups. The groups will be checked
        ''' if linking is required. If the first added group has a parent
        ''' it's called an child group which has to be linked with its
        ''' parent (or parents). So after adding one or multiple groups
        ''' the method checks the group manager to link the groups which 
        ''' have parent before returning. If linking of the added groups fails
        ''' the method returns 'false'.
        ''' </summary>
        ''' <param name="groups">The group(s) to add to the group manager.</param>
        ''' <param name="link">Determines if groups should be linked before 
        ''' returning or not.</param>
        ''' <returns>'True' if the addition was successful,
        ''' independent from added groups to link (they will still be stored
        ''' but unlinked if there are parent groups missing in the dictionary), 
        ''' otherwise 'false' (in this case the groups were not added, 
        ''' linking won't be touched).</returns>
        ''' <remarks></remarks>
        Function TryAddGroup(groups As IEnumerable(Of Group),
                             Optional [link] As Boolean = True) As Boolean _
                             Implements Interfaces.IGroupManager.TryAddGroup
            If groups Is Nothing Then Return False
            Dim success = True
            For Each g In groups
                If Not TryAddGroup(g, False) Then
                    success = False
                End If
            Next
            If [link] Then LinkGroups()

            Return success
        End Function

        ''' <summary>
        ''' Will remove the given group from the group manager and 
        ''' return 'true' if successful, otherwise 'false'.
        ''' </summary>
        ''' <param name="id">The id of the group to be removed.</param>
        ''' <returns>'True' if removal was successful, otherwise 'false'.</returns>
        ''' <remarks></remarks>
        Public Function TryRemoveGroup(id As Integer) As Boolean Implements Interfaces.IGroupManager.TryRemoveGroup
            Return _groupsDictionary.Remove(id)
        End Function

        ''' <summary>
        ''' Will remove the given group from the group manager and 
        ''' return 'true' if successful, otherwise 'false'.
        ''' </summary>
        ''' <param name="g">The group to remove.</param>
        ''' <returns>'True' if removal was successful, otherwise 'false'.</returns>
        ''' <remarks></remarks>
        Function TryRemoveGroup(g As Group) As Boolean _
                             Implements Interfaces.IGroupManager.TryRemoveGroup
            For Each kvp In _groupsDictionary
                If kvp.Value = g Then
                    _groupsDictionary.Remove(kvp.Key)
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Will return 'True' if the child group id is the same as its parent
        ''' or it's any descendant group. Will throw an exception if the 
        ''' child or parent is not stored in the manager
        ''' </summary>
        ''' <param name="cId">The child group id.</param>
        ''' <param name="pId">The parent group id.</param>
        ''' <returns>'True' if cg is child or equal, otherwise false</returns>
        ''' <remarks>Will throw an exception if child or parent is not known.</remarks>
        Public Function IsChildOrEqual(cId As Integer, pId As Integer) As Boolean Implements Interfaces.IGroupManager.IsChildOrEqual
            If Not _groupsDictionary.ContainsKey(cId) Then Throw New ArgumentOutOfRangeException("cId", String.Format("{0} is not a valid group id.", cId))
            If Not _groupsDictionary.ContainsKey(pId) Then Throw New ArgumentOutOfRangeException("pId", String.Format("{0} is not a valid group id.", pId))

            Dim cg = _groupsDictionary(cId)
            Dim pg = _groupsDictionary(pId)
            Return IsChildOrEqual(cg, pg)
        End Function

        ''' <summary>
        ''' Will return 'True' if the child group id is the same as its parent
        ''' or it's any descendant group. Will throw an exception if the 
        ''' child or parent is not stored in the manager
        ''' </summary>
        ''' <param name="cg">The child group.</param>
        ''' <param name="pg">The parent group.</param>
        ''' <returns>'True' if cg is child or equal, otherwise false</returns>
        ''' <remarks></remarks>
        Function IsChildOrEqual(cg As Group, pg As Group) As Boolean Implements Interfaces.IGroupManager.IsChildOrEqual
            If cg Is Nothing Then Throw New ArgumentNullException("cg")
            If pg Is Nothing Then Throw New ArgumentNullException("pg")

            Dim chpg = cg
            Do While chpg IsNot Nothing
                If chpg.Id = pg.Id Then Return True
                chpg = chpg.ParentGroup
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Will go thru all groups with parents and link both.
        ''' See IGroupManager.LinkGroups
        ''' </summary>
        Private Sub LinkGroups() Implements Interfaces.IGroupManager.LinkGroups
            For Each kvp In GroupsDictionary
                If kvp.Value.ParentGroupId <> 0 AndAlso
                        GroupsDictionary.ContainsKey(kvp.Value.ParentGroupId) Then
                    kvp.Value.ParentGroup = GroupsDictionary(kvp.Value.ParentGroupId)
                End If
            Next
        End Sub

#End Region 'IGroupManager

        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not _disposed Then
                _ccdMethod = Nothing
                _renamedMethod = Nothing
                _disposed = True
            End If
            MyBase.Dispose(disposing)
        End Sub


        Private _ccdMethod As FileSystem.MultiDirectoryWatcher.CcdDelegate
        Private _renamedMethod As FileSystem.MultiDirectoryWatcher.RenamedDelegate

        Private ReadOnly _errorDictionary As New Dictionary(Of Integer, CacheError) From {
          {1, New CacheError("There is not enough information available to save the file to cache.", 1, String.Empty)},
          {2, New CacheError("Cannot currently save the file to cache as a sync operation is in progress.", 2, String.Empty)},
          {3, New CacheError("Unknown type id.", 3, String.Empty)},
          {4, New CacheError("The same type is already registered under a different id.", 4, String.Empty)},
          {5, New CacheError("There already is a type with that id.", 5, String.Empty)},
          {6, New CacheError("There already is a group with that id.", 6, String.Empty)},
          {7, New CacheError("Cannot load or save data of cache type 'External' (only observe and delete operations are possible).", 7, String.Empty)},
          {8, New CacheError("An exception occurred while trying to serialize the data.", 8, String.Empty)},
          {9, New CacheError("An exception occurred while trying to deserialize the data.", 9, String.Empty)},
          {10, New CacheError("Unknown cache expiration type id.", 10, String.Empty)},
          {11, New CacheError("Unknown profile group id.", 11, String.Empty)},
          {12, New CacheError("Unknown external group id.", 12, String.Empty)},
          {13, New CacheError("The data type id cannot be zero if the cache type is not binary.", 13, String.Empty)}
        }
        Private ReadOnly _extensionsDictionary As New Dictionary(Of Enums.CacheTypes, String) From {
          {Enums.CacheTypes.Binary, ".cfdat"},
          {Enums.CacheTypes.Xml, ".cfxml"},
          {Enums.CacheTypes.Custom, ".cfcus"},
          {Enums.CacheTypes.Yaml, ".cfyaml"},
          {Enums.CacheTypes.Xaml, ".cfxaml"},
          {Enums.CacheTypes.Json, ".cfjson"}
        }

        ''' <summary>
        ''' Stores all easily accessable user defined data types which (might) occur in one 
        ''' of the application related cache files or as main data or sub data
        ''' reachable to this cache store.
        ''' </summary>
        ''' <remarks></remarks>
        <NonSerialized()>
        Private ReadOnly _knownTypesDictionary As New Dictionary(Of Integer, Type)

        ''' <summary>
        ''' Stores all application related available cache root directories the cache 
        ''' store is responsible for.
        ''' </summary>
        ''' <remarks></remarks>
        Private ReadOnly _cacheRoots As New List(Of CacheDirectory)

        ''' <summary>
        ''' Stores all application related cache file information which are available
        ''' to this cache store.
        ''' </summary>
        ''' <remarks></remarks>
        Private ReadOnly _cacheFileInfos As New Dictionary(Of String, CacheFileInformation)

        ''' <summary>
        ''' Returns all stored root caches.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CacheRoots As List(Of CacheDirectory)
            Get
                Return _cacheRoots
            End Get
        End Property

        ''' <summary>
        ''' Returns a dictionary with all stored cache file infos,
        ''' use TryAddCfi/TryRemoveCfi to modify the dictionary.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CacheFileInfos As Dictionary(Of String, CacheFileInformation)
            Get
                Return _cacheFileInfos
            End Get
        End Property

        Public Sub New(Optional ByVal ccdMethod As FileSystem.MultiDirectoryWatcher.CcdDelegate = Nothing, Optional ByVal renamedMethod As FileSystem.MultiDirectoryWatcher.RenamedDelegate = Nothing)
            MyBase.New()
            _ccdMethod = ccdMethod
            _renamedMethod = renamedMethod
        End Sub

        ''' <summary>
        ''' Will create a new cache store referencing the given root and using 
        ''' the given knowntypes dictionary for serialization. If any cfi's are given
        ''' they are stored initially. Use 'AutoDelete' from the related profile(-group),
        ''' 'ObserveAndDelete' from the external-roots or 'Minimal' and 'Default' from the 
        ''' generic delete method of the cacheStore to prevent leaving any old files.
        ''' </summary>
        ''' <param name="root">A directory storing all cache data.</param>
        ''' <param name="knownTypes">The collection of known types for the root.</param>
        ''' <param name="cfis">A collection of cfi's which the cacheStore can use.</param>
        ''' <param name="ccdMethod">A method which should be executed in addition to the 
        ''' internal cacheStore ccd handler.</param>
        ''' <param name="renamedMethod">A method which should be executed in addition to the 
        ''' internal cacheStore renamed handler.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal root As CacheDirectory,
                       ByVal knownTypes As Dictionary(Of Integer, Type),
                       Optional ByVal cfis As IEnumerable(Of CacheFileInformation) = Nothing,
                       Optional ByVal ccdMethod As FileSystem.MultiDirectoryWatcher.CcdDelegate = Nothing,
                       Optional ByVal renamedMethod As FileSystem.MultiDirectoryWatcher.RenamedDelegate = Nothing)
            MyBase.New()
            _ccdMethod = ccdMethod
            _renamedMethod = renamedMethod
            _knownTypesDictionary = knownTypes
            AddCacheRootDirectory(root)
            TryAddCfi(cfis)
        End Sub

        ''' <summary>
        ''' Will create a new cache store referencing the given roots and using the
        ''' given knowntypes dictionary for serialization. If any cfi's are given
        ''' they are stored initially. Use 'AutoDelete' from the related profile(-group),
        ''' 'ObserveAndDelete' from the external-roots or 'Minimal' and 'Default' from the 
        ''' generic delete method of the cacheStore to prevent leaving any old files.
        ''' </summary>
        ''' <param name="roots">A collection of directories storing all cache data.</param>
        ''' <param name="knownTypes">The collection of known types for all roots.</param>
        ''' <param name="cfis">A collection of cfi's which the cacheStore can use.</param>
        ''' <param name="ccdMethod">A method which should be executed in addition to the 
        ''' internal cacheStore ccd handler.</param>
        ''' <param name="renamedMethod">A method which should be executed in addition to the 
        ''' internal cacheStore renamed handler.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal roots As IEnumerable(Of CacheDirectory),
                       ByVal knownTypes As Dictionary(Of Integer, Type),
                       Optional ByVal cfis As IEnumerable(Of CacheFileInformation) = Nothing,
                       Optional ByVal ccdMethod As FileSystem.MultiDirectoryWatcher.CcdDelegate = Nothing,
                       Optional ByVal renamedMethod As FileSystem.MultiDirectoryWatcher.RenamedDelegate = Nothing)
            MyBase.New()
            _ccdMethod = ccdMethod
            _renamedMethod = renamedMethod
            _knownTypesDictionary = knownTypes
            AddCacheRootDirectories(roots)
            TryAddCfi(cfis)
        End Sub

        ''' <summary>
        ''' Will create a new cache store referencing the given roots and using the
        ''' given knowntypes dictionary for serialization. If any cfi's are given
        ''' they are stored initially. Use 'AutoDelete' from the related profile(-group),
        ''' 'ObserveAndDelete' from the external-roots or 'Minimal' and 'Default' from the 
        ''' generic delete method of the cacheStore to prevent leaving any old files.
        ''' </summary>
        ''' <param name="roots">A collection of directories storing all cache data.</param>
        ''' <param name="knownTypes">The collection of known types for all roots.</param>
        ''' <param name="groups">A collection of group which the cacheStore can use.</param>
        ''' <param name="cfis">A collection of cfi's which the cacheStore can use.</param>
        ''' <param name="ccdMethod">A method which should be executed in addition to the 
        ''' internal cacheStore ccd handler.</param>
        ''' <param name="renamedMethod">A method which should be executed in addition to the 
        ''' internal cacheStore renamed handler.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal roots As IEnumerable(Of CacheDirectory),
                       ByVal knownTypes As Dictionary(Of Integer, Type),
                       ByVal groups As IEnumerable(Of Group),
                       Optional ByVal cfis As IEnumerable(Of CacheFileInformation) = Nothing,
                       Optional ByVal ccdMethod As FileSystem.MultiDirectoryWatcher.CcdDelegate = Nothing,
                       Optional ByVal renamedMethod As FileSystem.MultiDirectoryWatcher.RenamedDelegate = Nothing)
            MyBase.New()
            _ccdMethod = ccdMethod
            _renamedMethod = renamedMethod
            _knownTypesDictionary = knownTypes
            AddCacheRootDirectories(roots)
            TryAddGroup(groups)
            TryAddCfi(cfis)
        End Sub

#Region "AddRemove CacheDirectory"
        ''' <summary>
        ''' Will add a CacheDirectory to the store. The new directory will be checked 
        ''' to prevent nested cache root directories. Returns 'True' is the new
        ''' directory was added as a cacheRoot directory, otherwise (if it exists already,
        ''' is already added, one of the root is a subdirectory or if it's nonexistent)
        ''' 'False'.
        ''' </summary>
        ''' <param name="cd"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddCacheRootDirectory(ByVal cd As CacheDirectory) As Boolean
            If Not cd.DirectoryInfo.Exists Then Return False
            'check each existing root, remove any root which is a subdir of the new
            For i = _cacheRoots.Count - 1 To 0 Step -1
                'new root is is subdir - false
                If IsSubDirectory(cd.DirectoryInfo.FullPath, _cacheRoots(i).DirectoryInfo.FullPath) Then
                    Return False
                End If
                'existing root is subdirectory - remove existing root
                If IsSubDirectory(_cacheRoots(i).DirectoryInfo.FullPath, cd.DirectoryInfo.FullPath) Then
                    For Each rootDir In _WatchedDirectories
                        If rootDir Is _cacheRoots(i).DirectoryInfo Then
                            _WatchedDirectories.Remove(rootDir)
                            Exit For
                        End If
                    Next
                    _cacheRoots.RemoveAt(i)
                End If
            Next i
            'add new root
            Dim newRoot = DirectCast(cd.Clone(), CacheDirectory)
            _WatchedDirectories.Add(newRoot.DirectoryInfo)
            _cacheRoots.Add(newRoot)
            Return True
        End Function

        ''' <summary>
        ''' Will add the given CacheDirectories to the store. Every
        ''' new directory will be checked to prevent nested cache root directories
        ''' (tried to add a subroot of an root). Returns 'True' if all of the new
        ''' directories were added to the cacheRoot directories, otherwise 'False'.
        ''' </summary>
        ''' <param name="roots">The collection of CacheDirectories to be added</param>
        ''' <returns>The boolean result of the additions</returns>
        ''' <remarks></remarks>
        Public Function AddCacheRootDirectories(ByVal roots As IEnumerable(Of CacheDirectory)) As Boolean
            Dim result As Boolean
            For Each root As CacheDirectory In roots
                If Not AddCacheRootDirectory(root) Then result = True
            Next
            Return Not result
        End Function

        ''' <summary>
        ''' Removes the given root directory. Returns 'True' if the
        ''' directory was found and removed, otherwise 'False'.
        ''' </summary>
        ''' <param name="fullPath">The unique (fullpath) root name.</param>
        ''' <returns>A boolean, if the path was found.</returns>
        ''' <remarks></remarks>
        Public Function RemoveRootDirectory(ByVal fullPath As String) As Boolean
            For Each root As CacheDirectory In _cacheRoots
                If fullPath = root.DirectoryInfo.FullPath Then
                    For Each rootDir In _WatchedDirectories
                        If rootDir Is root.DirectoryInfo Then
                            _WatchedDirectories.Remove(rootDir)
                            Exit For
                        End If
                    Next
                    _cacheRoots.Remove(root)
                    Return True
                End If
            Next
            Return False
        End Function
#End Region

        ''' <summary>
        ''' Returns true, if the path a (probably sub-directory) contains path b (probably
        ''' parent directory).
        ''' </summary>
        ''' <param name="a">The string A to compare.</param>
        ''' <param name="b">The string B to compare.</param>
        ''' <returns>'True' if a is b or lies below b.</returns>
        ''' <remarks></remarks>
        Private Function IsSubDirectory(ByVal a As String, ByVal b As String) As Boolean
            Dim child = a.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim parent = b.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Return child.StartsWith(parent, StringComparison.Ordinal)
        End Function

        Protected Overrides Sub CcdHandler(sender As Object, e As Media.EventArguments.FileSystemEventArgsExt)
            Select Case e.Source.ChangeType
                Case IO.WatcherChangeTypes.Created
                    If FileSysWatcherHelper.DeterminePathType(e.Source.FullPath, _FileTypes.ToList) = FileSystem.Enums.PathTypes.FileMatch Then
                        'file created
                        If _ccdMethod IsNot Nothing Then _ccdMethod.Invoke(sender, e)
                        OnCcd(sender, e)
                    End If
                Case IO.WatcherChangeTypes.Deleted
                    If FileSysWatcherHelper.IsFileTypeWatched(e.Source.FullPath, _FileTypes.ToList) Then
                        If _ccdMethod IsNot Nothing Then _ccdMethod.Invoke(sender, e)
                        OnCcd(sender, e)
                    End If
            End Select
        End Sub

        Protected Overrides Sub RenamedHandler(sender As Object, e As Media.EventArguments.RenamedEventArgsExt)
            If FileSysWatcherHelper.DeterminePathType(e.Source.FullPath, _FileTypes.ToList) = FileSystem.Enums.PathTypes.FileMatch Then
                'file renamed
                If _renamedMethod IsNot Nothing Then _renamedMethod.Invoke(sender, e)
                OnRenamed(sender, e)
            End If
        End Sub

#Region "Add-,Remove-,Check- and TryReplace Information"
        ''' <summary>
        ''' Will add the given cfi to the list if is not already added. Returns
        ''' 'True' if it was added, otherwise 'False'
        ''' </summary>
        ''' <param name="cfi">The cfi to add.</param>
        ''' <returns>'True' if the cfi was added or is nothing, otherwise 
        ''' 'False'.</returns>
        ''' <remarks></remarks>
        Public Function TryAddCfi(ByVal cfi As CacheFileInformation) As Boolean
            If cfi Is Nothing Then Return True
            If Not _cacheFileInfos.Keys.Contains(cfi.Identifier) Then
                _cacheFileInfos.Add(cfi.Identifier, cfi)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Adds a collection of cache file information to the cache store. Returns
        ''' true, if all cfi's are known after adding, otherwise false.
        ''' </summary>
        ''' <param name="cfis">The cfi's to add.</param>
        ''' <returns>'True' if all are avaiable after adding, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function TryAddCfi(ByVal cfis As IEnumerable(Of CacheFileInformation)) As Boolean
            If cfis Is Nothing Then Return True
            Dim success = True
            For Each cfi In cfis
                If Not TryAddCfi(cfi) Then success = False
            Next
            Return success
        End Function

        ''' <summary>
        ''' Will check if the given cfi if already stored in the cacheStore.
        ''' Returns 'True' if available otherwise 'False'.
        ''' </summary>
        ''' <param name="cfiIdentifier">The identifier of the cfi the cache store should
        ''' check for.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function HasInformationAvailable(ByVal cfiIdentifier As String) As Boolean
            If String.IsNullOrWhiteSpace(cfiIdentifier) Then Return False
            Return _cacheFileInfos.Keys.Contains(cfiIdentifier)
        End Function

        ''' <summary>
        ''' Will try to remove a information by cfi identifier.
        ''' </summary>
        ''' <param name="id">The identifier.</param>
        ''' <returns>'True' if the information is not available
        ''' after removing, otherwise 'False'</returns>
        ''' <remarks></remarks>
        Public Function TryRemoveCfi(id As String) As Boolean
            If _cacheFileInfos.ContainsKey(id) Then
                Return _cacheFileInfos.Remove(id)
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Will replace the information by first removing the current 
        ''' information identified by the cfi identifier and add the given
        ''' cfi. If removing an existing information by idenfitier fails or
        ''' is not available the method returns 'False', if everything 
        ''' worked it returns 'True'.
        ''' </summary>
        ''' <param name="cfi">The information to replace the existing one.</param>
        ''' <returns>'True' if everything worked
        ''' as expected, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function TryReplaceCfi(cfi As CacheFileInformation) As Boolean
            If HasInformationAvailable(cfi.Identifier) Then
                If Not TryRemoveCfi(cfi.Identifier) Then Return False
            End If
            _cacheFileInfos.Add(cfi.Identifier, cfi)
            Return True
        End Function

        ''' <summary>
        ''' Determines if the given FileInformation is known by 
        ''' a CacheInformation. So FileInformation.FullPath is compared
        ''' to all CacheInformation.FullPath's. True if equal, otherwise
        ''' false.
        ''' </summary>
        ''' <param name="fi"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function HasCfi(ByVal fi As FileInformation) As Boolean
            For Each cfi In _cacheFileInfos.Values
                If cfi.FullPath = fi.FullPath Then Return True
            Next
            Return False
        End Function
#End Region

#Region "Add-,Remove-,Check- and Get-known types"
        ''' <summary>
        ''' Will try to add the id - type pair to the store,
        ''' returns true on success, otherwise false.
        ''' </summary>
        ''' <param name="id">The id to use.</param>
        ''' <param name="t">The Type to use.</param>
        ''' <returns>'True' if it was added, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryAddType(ByVal id As Integer, ByVal t As Type) As Boolean
            Try
                AddType(id, t)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will add the id - type pair to the store or throws
        ''' an exception on error.
        ''' </summary>
        ''' <param name="id">The id to use.</param>
        ''' <param name="t">The Type to use.</param>
        ''' <remarks>Will throw the execptions.</remarks>
        Public Sub AddType(ByVal id As Integer, ByVal t As Type)
            If _knownTypesDictionary.Keys.Contains(id) _
                AndAlso Not _knownTypesDictionary.Item(id) = t Then
                Throw New CacheException(_errorDictionary(5))
            Else
                For Each kvp As KeyValuePair(Of Integer, Type) In _knownTypesDictionary
                    If kvp.Value = t Then
                        Dim e = _errorDictionary(4)
                        e.Description = String.Format("Registered id for type is: '{0}'.", kvp.Key)
                        Throw New CacheException(e)
                    End If
                Next
            End If
            _knownTypesDictionary.Add(id, t)
        End Sub

        ''' <summary>
        ''' Will check if the given type is registered, returns the
        ''' id of the registerd type or 0 if its not registered.
        ''' </summary>
        ''' <param name="t">The type to check.</param>
        ''' <returns>The id if the type was found or 0.</returns>
        ''' <remarks></remarks>
        Public Function GetTypeId(ByVal t As Type) As Integer
            For Each kvp As KeyValuePair(Of Integer, Type) In _knownTypesDictionary
                If kvp.Value = t Then
                    Return kvp.Key
                End If
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Will try to get the type by id, returns true and the type or
        ''' false and nothing on failure.
        ''' </summary>
        ''' <param name="id">The id of the type to get.</param>
        ''' <param name="t">By ref the found type or nothing.</param>
        ''' <returns>'True' if the type is registerd and the id and type pair
        ''' are ready for use, otherwise 'False'</returns>
        ''' <remarks></remarks>
        Public Function TryGetType(ByVal id As Integer, ByRef t As Type) As Boolean
            If Not _knownTypesDictionary.ContainsKey(id) Then Return False
            t = _knownTypesDictionary(id)
            Return True
        End Function
#End Region

#Region "SaveMethod LoadMethod DeleteMethod generic"
        ''' <summary>
        ''' The generic save method, serializes the given data to the given path and 
        ''' name using the given type. Whereas Info.Pathtype=Root will 
        ''' use the first Cacheroot of the stated type, which root directory is not nesteditself and is not nested in any other root. If no such root is found, 
        ''' this parameter will be ignored.
        ''' </summary>
        ''' <param name="cfi">The cache file info containing all needed infos how to serialize.</param>
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' <remarks></remarks>
        Private Function SerializeGeneric(ByVal cfi As CacheFileInformation,
                                          ByVal data As Object) As Boolean
            cfi.CreateParentDirectory()
            Dim cf As New CacheFile(cfi, data)
            Dim serializeObject As Object
            Dim serializeType As Type = Nothing

            If cfi.DataTypeId = 0 AndAlso cfi.CacheType <> Enums.CacheTypes.Binary Then
                Throw New CacheException(_errorDictionary(13))
            End If

            'Try get the serialize type
            If cfi.DataTypeId <> 0 AndAlso Not TryGetType(cfi.DataTypeId, serializeType) Then
                Dim e = _errorDictionary(3)
                e.Description = String.Format("Type id '{0}' is unknown.", cfi.DataTypeId)
                Throw New CacheException(e)
            End If

            Dim subTypes As New List(Of Type)
            Dim subType As Type = Nothing
            If cfi.DataSubTypeIds IsNot Nothing Then
                For Each id In cfi.DataSubTypeIds
                    If Not TryGetType(id, subType) Then
                        Dim e = _errorDictionary(3)
                        e.Description = String.Format("Type id '{0}' is unknown.", id)
                        Throw New CacheException(e)
                    End If
                    subTypes.Add(subType)
                Next
            End If

            'Get the current expiration method
            Select Case cfi.CacheExpirationType
                Case Enums.CacheExpirationTypes.None
                    'Only serialize the required data part
                    serializeObject = cf.Data
                Case Enums.CacheExpirationTypes.Time
                    'Serialize everything and add the cache type as serialize type
                    serializeObject = cf
                    subTypes.Add(serializeType)
                Case Else
                    Dim e = _errorDictionary(10)
                    e.Description = String.Format("Cache expiration type id '{0}' is unknown.", cfi.CacheExpirationType)
                    Throw New CacheException(e)
            End Select

            'Now try serialize and if the type is profile add the cf type as stype
            Try
                Select Case cfi.CacheType
                    Case Enums.CacheTypes.Binary
                        SerializeBinary(cfi, serializeObject)
                    Case Enums.CacheTypes.Xml
                        SerializeXml(cfi, serializeObject, subTypes)
                    Case Enums.CacheTypes.Custom
                        Throw New NotImplementedException("This cache type is not yet implemented.")
                    Case Enums.CacheTypes.External
                        Throw New CacheException(_errorDictionary(7))
                    Case Else
                        Throw New NotImplementedException("This cache type is not yet implemented.")
                End Select
                Return True
            Catch ex As SerializationException
                Dim ce = _errorDictionary(8)
                ce.Description = ex.Message
                Throw New CacheException(ce)
            End Try
        End Function

        ''' <summary>
        ''' Serialize the given type and the data to a binary cache file.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="cfi">The information about the cache file which should be saved.</param>
        ''' <param name="serializeObject">The data to be saved.</param>
        ''' <remarks>No further check if the type and the data are the same!</remarks>
        Private Sub SerializeBinary(cfi As CacheFileInformation, serializeObject As Object)
            Using fs As New FileStream(cfi.FullPath,
                                       FileMode.Create,
                                       FileAccess.ReadWrite,
                                       FileShare.Read)
                Dim bf As New BinaryFormatter
                bf.Serialize(fs, serializeObject)
            End Using
        End Sub

        ''' <summary>
        ''' Serialize the given type and the data to a xml cache file.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Xml">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="cfi">The information about the cache file which should be saved.</param>
        ''' <param name="serializeObject">The data to be saved.</param>
        ''' <param name="types">The type of the data to be saved.</param>
        ''' <remarks></remarks>
        Private Sub SerializeXml(cfi As CacheFileInformation,
                                 serializeObject As Object,
                                 types As IEnumerable(Of Type))
            Dim xs As XmlSerializer = New XmlSerializer(serializeObject.GetType, types.ToArray)
            Dim xws = New XmlWriterSettings
            xws.IndentChars = vbTab
            xws.Indent = True
            xws.NewLineOnAttributes = False
            xws.OmitXmlDeclaration = True
            xws.CloseOutput = True
            Using xwriter As XmlWriter = XmlWriter.Create(cfi.FullPath,
                                                          xws)
                xs.Serialize(xwriter, serializeObject)
            End Using
        End Sub

        ''' <summary>
        ''' Will save the given data to the given cachefileinfo. 
        ''' Will only save/load with binary.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="cfi">The information about the saving.</param>
        ''' <param name="data">The data to save.</param>
        ''' <returns>'True' if the save was successful, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function SaveBin(cfi As CacheFileInformation, data As Object) As Boolean
            SerializeBinary(cfi, data)
            Return True
        End Function

        ''' <summary>
        ''' Will save the given data to the given cachefileinfo. Will throw the
        ''' exceptions or return true. 
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="cfi">The information about the saving.</param>
        ''' <param name="data">The data to save.</param>
        ''' <returns>'True' if the save was successful, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function Save(cfi As CacheFileInformation, data As Object) As Boolean
            Return SerializeGeneric(cfi, data)
        End Function

        ''' <summary>
        ''' Will save the given data to the given cachefileinfo by id. Will throw the 
        ''' exceptions or return true.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="id">The identifier to get the file information.</param>
        ''' <param name="data">The data to save.</param>
        ''' <returns>'True' if the save was successful, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function Save(id As String, data As Object) As Boolean
            If Not _cacheFileInfos.ContainsKey(id) Then
                Dim e = _errorDictionary(1)
                e.Description = String.Format("There is no file info known by the id '{0}'.", id)
                Throw New CacheException(e)
            End If
            Dim cfi = _cacheFileInfos(id)
            Return SerializeGeneric(cfi, data)
        End Function

        ''' <summary>
        ''' Will try to save the given data to the given cachefileinfo by id. 
        ''' Wont throw the exceptions but returns true or false.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="id">The identifier to get the file information.</param>
        ''' <param name="data">The data to save.</param>
        ''' <returns>'True' if the save was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TrySave(id As String, data As Object) As Boolean
            Try
                Return Save(id, data)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will try to save the given data to the given cachefileinfo by id. 
        ''' Wont throw the exceptions but returns true or false.
        ''' </summary>
        ''' <param name="cfi">The information about the saving.</param>
        ''' <param name="data">The data to save.</param>
        ''' <returns>'True' if the save was successful, otherwise 'False'.</returns>
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TrySave(cfi As CacheFileInformation, data As Object) As Boolean
            Try
                Return Save(cfi, data)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The generic laod method, deserializes the data from the given or
        ''' default path and name having the given types to interpret the given 
        ''' data stored in the file.
        ''' </summary>
        ''' <param name="cfi">The cache file info containing all needed infos how to deserialize.</param>
        ''' <param name="returnCacheFile">If 'False' the deserialized object will be 
        ''' set to the data property of the cache file object, will be returned
        ''' if 'True'.</param>
        ''' <returns></returns>
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' <remarks></remarks>
        Private Function DeserializeGeneric(ByVal cfi As CacheFileInformation,
                                            ByRef data As Object,
                                            Optional returnCacheFile As Boolean = False) As Boolean
            If Not cfi.Exists Then Return False

            Dim deserializeObject As Object = Nothing
            Dim deserializeType As Type
            Dim dataType As Type = Nothing

            If cfi.DataTypeId = 0 AndAlso cfi.CacheType <> Enums.CacheTypes.Binary Then
                Throw New CacheException(_errorDictionary(13))
            End If

            'Try get the serialize type
            If cfi.DataTypeId <> 0 AndAlso Not TryGetType(cfi.DataTypeId, dataType) Then
                Dim e = _errorDictionary(3)
                e.Description = String.Format("Type id '{0}' is unknown.", cfi.DataTypeId)
                Throw New CacheException(e)
            End If

            Dim subTypes As New List(Of Type)
            Dim subType As Type = Nothing
            If cfi.DataSubTypeIds IsNot Nothing Then
                For Each id In cfi.DataSubTypeIds
                    If Not TryGetType(id, subType) Then
                        Dim e = _errorDictionary(3)
                        e.Description = String.Format("Type id '{0}' is unknown.", id)
                        Throw New CacheException(e)
                    End If
                    subTypes.Add(subType)
                Next
            End If

            'Get the current expiration method
            Select Case cfi.CacheExpirationType
                Case Enums.CacheExpirationTypes.None
                    'Only deserialize the required data part
                    deserializeType = dataType
                Case Enums.CacheExpirationTypes.Time
                    'Serialize everything and add the cache type as serialize type
                    deserializeType = GetType(CacheFile)
                    subTypes.Add(dataType)
                Case Else
                    Dim e = _errorDictionary(10)
                    e.Description = String.Format("Cache expiration type id '{0}' is unknown.", cfi.CacheExpirationType)
                    Throw New CacheException(e)
            End Select

            Try
                Select Case cfi.CacheType
                    Case Enums.CacheTypes.Binary
                        DeserializeBinary(cfi, deserializeObject)
                    Case Enums.CacheTypes.Xml
                        DeserializeXml(cfi, deserializeObject, deserializeType, subTypes)
                    Case Enums.CacheTypes.Custom
                        Throw New NotImplementedException("This cache type is not yet implemented.")
                    Case Enums.CacheTypes.External
                        Throw New CacheException(_errorDictionary(7))
                    Case Else
                        Throw New NotImplementedException("This cache type is not yet implemented.")
                End Select
            Catch ex As SerializationException
                Dim ce = _errorDictionary(9)
                ce.Description = ex.Message
                Throw New CacheException(ce)
            End Try

            Select Case cfi.CacheExpirationType
                Case Enums.CacheExpirationTypes.None
                    If returnCacheFile Then
                        data = New CacheFile(cfi, deserializeObject)
                    Else
                        data = deserializeObject
                    End If
                Case Enums.CacheExpirationTypes.Time
                    If returnCacheFile Then
                        data = deserializeObject
                    Else
                        data = DirectCast(deserializeObject, CacheFile).Data
                    End If
                Case Else
                    Dim e = _errorDictionary(10)
                    e.Description = String.Format("Cache expiration type id '{0}' is unknown.", cfi.CacheExpirationType)
                    Throw New CacheException(e)
            End Select

            'Success
            Return True
        End Function

        ''' <summary>
        ''' Deserialize the given type and the data from the given cache file.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="cfi">The information of cache file which data should be loaded.</param>
        ''' <param name="deserializeObject">By ref the new created deserialized object.</param>
        ''' <remarks></remarks>
        Private Sub DeserializeBinary(ByVal cfi As CacheFileInformation,
                                      ByRef deserializeObject As Object)
            Using fs As New FileStream(cfi.FullPath,
                                       FileMode.Open,
                                       FileAccess.Read,
                                       FileShare.Read)
                Dim bf As New BinaryFormatter
                deserializeObject = bf.Deserialize(fs)
            End Using
        End Sub

        ''' <summary>
        ''' Deserialize the given type and the data from the given cache file.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Xml">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="cfi">The information of cache file which data should be loaded.</param>
        ''' <param name="deserializeObject">By ref the new created deserialized object.</param>
        ''' <param name="dataType">The 'main' type to cast the deserialized object to, will be a user defined type.</param>
        ''' <param name="types">The additional types which could be the subtype of the 'main' type, 
        ''' needed to successful deserialize and cast to (another) userdefined type or as a lead for a list of another typr.</param>
        ''' <remarks></remarks>
        Private Sub DeserializeXml(ByVal cfi As CacheFileInformation,
                                   ByRef deserializeObject As Object,
                                   dataType As Type,
                                   types As IEnumerable(Of Type))
            Dim xs As XmlSerializer = New XmlSerializer(dataType, types.ToArray)
            Using sr As New StreamReader(cfi.FullPath)
                deserializeObject = xs.Deserialize(sr)
            End Using
        End Sub

        ''' <summary>
        ''' Will load the given data from the given cachefileinfo. Will throw the
        ''' exceptions or return true. 
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="cfi">The information about the load.</param>
        ''' <param name="data">By ref the data result of the deserialization.</param>
        ''' <returns>'True' if the Load was successful, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function Load(cfi As CacheFileInformation, ByRef data As Object) As Boolean
            Return DeserializeGeneric(cfi, data)
        End Function

        ''' <summary>
        ''' Will load the given data from the given cachefileinfo by id. Will throw the 
        ''' exceptions or return true.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by 
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="id">The identifier to get the file information.</param>
        ''' <param name="data">The data to save.</param>
        ''' <returns>'True' if the Load was successful, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function Load(id As String, ByRef data As Object) As Boolean
            If Not _cacheFileInfos.ContainsKey(id) Then
                Dim e = _errorDictionary(1)
                e.Description = String.Format("There is no file info known by the id '{0}'.", id)
                Throw New CacheException(e)
            End If
            Dim cfi = _cacheFileInfos(id)
            Return DeserializeGeneric(cfi, data)
        End Function

        ''' <summary>
        ''' Will lead the given CacheFile type object from the given 
        ''' cachefileinfo. Will throw the exceptions or return true.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by  
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="cfi">The information about the Load.</param>
        ''' <param name="cf">By ref the data result of the deserialization.</param>
        ''' <returns>'True' if the Load was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not work for cache file not using the valid
        ''' expiration mode.</remarks>
        Public Function Load(cfi As CacheFileInformation, ByRef cf As CacheFile) As Boolean
            Return DeserializeGeneric(cfi, cf, True)
        End Function

        ''' <summary>
        ''' Will lead the given CacheFile type object from the given 
        ''' cachefileinfo by identifier. Will throw the exceptions or return true.
        ''' <see cref="Talmedor.MemoryManagement.Enums.CacheTypes.Binary">See node for Enums.CacheTypes on MSDN by 
        ''' Microsoft.</see>
        ''' </summary>
        ''' <param name="id">The identifier to get the file information.</param>
        ''' <param name="cf">The data to save.</param>
        ''' <returns>'True' if the Load was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not work for cache file not using the valid
        ''' expiration mode.</remarks>
        Public Function Load(id As String, ByRef cf As CacheFile) As Boolean
            If Not _cacheFileInfos.ContainsKey(id) Then
                Dim e = _errorDictionary(1)
                e.Description = String.Format("There is no file info known by the id '{0}'.", id)
                Throw New CacheException(e)
            End If
            Dim cfi = _cacheFileInfos(id)
            Return DeserializeGeneric(cfi, cf, True)
        End Function

        ''' <summary>
        ''' Will tget the given CacheFile type object from the given 
        ''' cachefileinfo by identifier. Wont throw the exceptions but returns true 
        ''' or false.
        ''' </summary>
        ''' <param name="id">The identifier to get the file information.</param>
        ''' <param name="cf">The data to save.</param>
        ''' <returns>'True' if the load was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryLoad(id As String, ByRef cf As CacheFile) As Boolean
            Try
                Return Load(id, cf)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will try to Load the data by the given CacheFileINformation and return
        ''' to the given data object. Wont throw the exceptions but return true 
        ''' or false.
        ''' </summary>
        ''' <param name="cfi">he given CacheFileINformation.</param>
        ''' <param name="cf">The CacheFile to cast the resulting data to.</param>
        ''' <returns>'True' if the Load was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryLoad(cfi As CacheFileInformation, ByRef cf As CacheFile) As Boolean
            Try
                Return Load(cfi, cf)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will return the given data from the given cachefileinfo by id. Will throw the 
        ''' exceptions or return true.
        ''' </summary>
        ''' <param name="id">The identifier to get the file information.</param>
        ''' <param name="data">The data to save.</param>
        ''' <returns>'True' if the Load was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryLoad(id As String, ByRef data As Object) As Boolean
            Try
                Return Load(id, data)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will try the given data from the given cachefileinfo by id. Wont throw the 
        ''' exceptions or return true or false.
        ''' </summary>
        ''' <param name="cfi">The information about the Load.</param>
        ''' <param name="data">By ref the data result of the deserialization.</param>
        ''' <returns>'True' if the Load was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryLoad(cfi As CacheFileInformation, ByRef data As Object) As Boolean
            Try
                Return Load(cfi, data)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will try to get the data by identifier only if the cache is
        ''' valid and not expired according to the CacheFile check. If the
        ''' cache file data is loaded successfully the method
        ''' returns 'Valid', if the data is known but not valid becuase the
        ''' cache file expired, the method returns 'NonExisent' or the data
        ''' object is empty or nothing (null). If the file cannot be loaded
        ''' (e.g. when a sync operation is in progress), the method returns
        ''' 'Invalid'.
        ''' </summary>
        ''' <param name="id">The identifier of the cache file.</param>
        ''' <param name="data">By ref the data result of the deserialization.</param>
        ''' <returns>'CacheStates.Valid' if the cache is not expired and the
        ''' data could be deserialized succesfully, 'CacheStates.NonExistent' 
        ''' if the file does exist in the cache store but the cache-expiration-time 
        ''' ran out. 'CacheStates.Invalid' if an error occurred 
        ''' while the cache store tried to get the data (e.g. not available because
        ''' a synchronisation is in progress).</returns>
        ''' <remarks>The data MUST be secured by the given expiration time
        ''' within the cache file.</remarks>
        Public Function LoadCachedData(id As String, ByRef data As Object) As Enums.CacheStates
            If Not _cacheFileInfos.ContainsKey(id) Then
                Dim e = _errorDictionary(1)
                e.Description = String.Format("There is no file info known by the id '{0}'.", id)
                Throw New CacheException(e)
            End If
            Dim cfi = _cacheFileInfos(id)
            Return LoadCachedData(cfi, data)
        End Function

        ''' <summary>
        ''' Will try to Load the data by the given CacheFileINformation only
        ''' if the cache is valid and not expired according to the CacheFile
        ''' check. If the cache file datta is loade successfully the method
        ''' returns 'True', otherwise 'False'. AS long as the ransfer of the
        ''' data is not successful the data object will be set to empty (by 
        ''' default, as you pass an empty data object).
        ''' </summary>
        ''' <param name="cfi">The given CacheFileInformation.</param>
        ''' <param name="data">By ref the data result of the deserialization.</param>
        ''' <returns>'True' if the load was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions. The data MUST be secured by
        ''' the expiration time wtihin the cache file.</remarks>
        Public Function LoadCachedData(cfi As CacheFileInformation, ByRef data As Object) As Enums.CacheStates
            Dim cf As CacheFile = Nothing
            DeserializeGeneric(cfi, cf, True)
            If cf Is Nothing Then
                Return Enums.CacheStates.NonExistent
            ElseIf cf.HasCacheExpired Then
                Return Enums.CacheStates.Expired
            Else
                data = cf.Data
                Return Enums.CacheStates.Valid
            End If
        End Function

        ''' <summary>
        ''' Will try to get the data by identifier only if the cache is
        ''' valid and not expired according to the CacheFile check. If the
        ''' cache file data is loaded successfully the method
        ''' returns 'Valid', if the data is known but not valid becuase the
        ''' cache file expired, the method returns 'NonExisent' or the data
        ''' object is empty or nothing (null). If an unknown error occured
        ''' or the file cannot be loaded (e.g. when a sync operation is in 
        ''' progress), the method returns 'Invalid'.
        ''' </summary>
        ''' <param name="id">The identifier of the cache file.</param>
        ''' <param name="data">By ref the data result of the deserialization.</param>
        ''' <returns>'CacheStates.Valid' if the cache is not expired and the
        ''' data could be deserialized succesfully, 'CacheStates.NonExistent' 
        ''' if the file does exist in the cache store but the cache-expiration-time 
        ''' ran out. 'CacheStates.Invalid' if an error occurred 
        ''' while the cache store tried to get the data (e.g. not available because
        ''' a synchronisation is in progress).</returns>
        ''' <remarks>NOT the data MUST be secured by the given expiration
        ''' time within the cache file.</remarks>
        Public Function TryLoadCachedData(ByVal id As String, ByRef data As Object) As Enums.CacheStates
            Try
                Return LoadCachedData(id, data)
            Catch
                Return Enums.CacheStates.Invalid
            End Try
        End Function

        ''' <summary>
        ''' Will try to Load the data by the given CacheFileINformation only
        ''' if the cache is valid and not expired according to the CacheFile
        ''' check. If the cache file data is loade successfully  the method
        ''' returns 'Valid', if the data is known but not valid becuase the
        ''' cache file expired, the method returns 'NonExisent' or the data
        ''' object is empty or nothing (null). If the file cannot be loaded
        ''' or an unknown error occured, the method returns 
        ''' 'Invalid'. As long as the ransfer of the data is not successful 
        ''' the data object will be set to empty (by default, as you pass an 
        ''' empty data object).
        ''' </summary>
        ''' <param name="cfi">The given CacheFileInformation.</param>
        ''' <param name="data">By ref the data result of the deserialization.</param>
        ''' <returns>'CacheStates.Valid' if the cache is not expired and the
        ''' data could be deserialized succesfully, 'CacheStates.NonExistent' 
        ''' if the file does exist in the cache store but the cache-expiration-time 
        ''' ran out. 'CacheStates.Invalid' if an error occurred 
        ''' while the cache store tried to get the data (e.g. not available because
        ''' a synchronisation is in progress).</returns>
        ''' <remarks>NOT the data MUST be secured by the given expiration time
        ''' wtihin the cache file.</remarks>
        Public Function TryLoadCachedData(cfi As CacheFileInformation, ByRef data As Object) As Enums.CacheStates
            Try
                Return LoadCachedData(cfi, data)
            Catch
                Return Enums.CacheStates.Invalid
            End Try
        End Function

        ''' <summary>
        ''' Will delete the given cacheFile. Will throw an exception or
        ''' return true.
        ''' </summary>
        ''' <param name="cfi">The information of the file to delete.</param>
        ''' <returns>'True' on success, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function Delete(cfi As CacheFileInformation) As Boolean
            cfi.Delete()
            Return True
        End Function

        ''' <summary>
        ''' Will delete the given cacheFile. Will throw an exception or
        ''' return true.
        ''' </summary>
        ''' <param name="id">The identifier of the file to delete.</param>
        ''' <returns>'True' on success, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function Delete(id As String) As Boolean
            If Not _cacheFileInfos.ContainsKey(id) Then
                Dim e = _errorDictionary(1)
                e.Description = String.Format("There is no file info known by the id '{0}'.", id)
                Throw New CacheException(e)
            End If
            Dim cfi = _cacheFileInfos(id)
            Return Delete(cfi)
        End Function
#End Region

#Region "DeleteMethod profile"
        ''' <summary>
        ''' Will delete all files in the given profile group. Throws an CacheException
        ''' if the profile group is not known.
        ''' </summary>
        ''' <param name="id">The profile group id to use.</param>
        ''' <returns>'True' if deletion was successful, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function DeleteProfileGroup(id As String) As Boolean
            Dim result = False
            For Each cd As CacheDirectory In _cacheRoots
                If cd.DirectoryType = Enums.CacheDirectoryTypes.Profiles AndAlso cd.Identifier = id Then
                    Dim paths = FileHelper.GetFilesRecursive(cd.DirectoryInfo.FullPath, "*.*")
                    For Each p In paths
                        File.Delete(p)
                    Next
                    result = True
                    Exit For
                End If
            Next
            If Not result Then
                Dim e = _errorDictionary(11)
                e.Description = String.Format("Profile group id '{0}' is unknown.", id)
                Throw New CacheException(e)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Will delete all files in the given external group. Throws an CacheException
        ''' if the external group is not known.
        ''' </summary>
        ''' <returns>'True' if deletion was successful, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function DeleteExternalGroup(id As String) As Boolean
            Dim result = False
            For Each cd As CacheDirectory In _cacheRoots
                If cd.DirectoryType = Enums.CacheDirectoryTypes.ObserveAndDelete AndAlso cd.Identifier = id Then
                    Dim paths = FileHelper.GetFilesRecursive(cd.DirectoryInfo.FullPath, "*.*")
                    For Each p In paths
                        File.Delete(p)
                    Next
                    result = True
                    Exit For
                End If
            Next

            If Not result Then
                Dim e = _errorDictionary(12)
                e.Description = String.Format("External group id '{0}' is unknown.", id)
                Throw New CacheException(e)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Will delete the given CacheFile from cache. Will throw an exception or
        ''' return true.
        ''' </summary>
        ''' <param name="id">The identifier of the file to delete.</param>
        ''' <returns>'True' on success, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function DeleteProfile(ByVal id As String) As Boolean
            Return Delete(id)
        End Function

        ''' <summary>
        ''' Will delete the given CacheFile from cache. Will throw an exception or
        ''' return true.
        ''' </summary>
        ''' <param name="cfi">The information of the file to delete.</param>
        ''' <returns>'True' on success, otherwise 'False'.</returns>
        ''' <remarks></remarks>
        Public Function DeleteProfile(cfi As CacheFileInformation) As Boolean
            Return Delete(cfi)
        End Function
#End Region

#Region "TryDeleteMethod"
        ''' <summary>
        ''' Will delete the given CacheFile from cache. Wont throw an exception
        ''' but return true or false.
        ''' </summary>
        ''' <param name="id">The identifier of the file to delete.</param>
        ''' <returns>'True' on success, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryDelete(id As String) As Boolean
            Try
                Return Delete(id)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will delete the given CacheFile from cache. Wont throw an exception
        ''' but return true or false.
        ''' </summary>
        ''' <param name="cfi">The information of the file to delete.</param>
        ''' <returns>'True' on success, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryDelete(cfi As CacheFileInformation) As Boolean
            Try
                Return Delete(cfi)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will delete the given CacheFile from cache. Wont throw an exception
        ''' but return true or false.
        ''' </summary>
        ''' <param name="id">The information of the file to delete.</param>
        ''' <returns>'True' on success, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryDeleteProfile(id As String) As Boolean
            Try
                Return Delete(id)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will delete the given CacheFile from cache. Wont throw an exception
        ''' but return true or false.
        ''' </summary>
        ''' <param name="cfi">The information of the file to delete.</param>
        ''' <returns>'True' on success, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryDeleteProfile(cfi As CacheFileInformation) As Boolean
            Try
                Return Delete(cfi)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will delete all files in the given profile group. Wont throw an exception
        ''' but return true or false.
        ''' </summary>
        ''' <param name="id">The profile group id to use.</param>
        ''' <returns>'True' if deletion was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryDeleteProfileGroup(id As String) As Boolean
            Try
                Return DeleteProfileGroup(id)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Will delete all files in the given external group. Wont throw an exception
        ''' but return true or false.
        ''' </summary>
        ''' <param name="id">The profile group id to use.</param>
        ''' <returns>'True' if deletion was successful, otherwise 'False'.</returns>
        ''' <remarks>Will not throw the execptions.</remarks>
        Public Function TryDeleteExternalGroup(id As String) As Boolean
            Try
                Return DeleteExternalGroup(id)
            Catch ex As Exception
                Return False
            End Try
        End Function
#End Region

    End Class
End Namespace
