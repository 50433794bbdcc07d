' Keeps a list of selectable XAML resource dictionaries and swaps the chosen one into
' Application.Current.Resources.MergedDictionaries. InitializeLoader fills _resources from
' caller-supplied entries, the *.xaml files in a watched folder, and a default dictionary that may
' already be merged. It then selects the default. SwitchResource merges the new dictionary,
' unmerges the one it merged before, and raises ResourceLoaded. Watcher handlers keep _resources
' in step with created, deleted and renamed files, and raise ResourceChanged for each add or
' remove.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports Talmedor.Collections
Imports Talmedor.FileSystem
Imports Talmedor.Media.EventArguments
Imports Talmedor.Styling.EventArguments
Imports Talmedor.Styling.Enums

Namespace Styling

<Serializable> _
Public Class DynamicResourceLoader
	Implements INotifyPropertyChanged

	''' <summary>
	''' NonSerialized on the event keeps its subscriber list out of the serialized graph.
	''' </summary>
	<NonSerialized> _
	Public Event PropertyChanged As PropertyChangedEventHandler _
		Implements INotifyPropertyChanged.PropertyChanged


	Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
		If Me.PropertyChangedEvent IsNot Nothing Then
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
		End If
	End Sub

	''' <summary>
	''' Takes the property name from a lambda whose body is a plain member access, so Function()
	''' CurrentResource yields "CurrentResource". Any other body shape raises nothing.
	''' </summary>
	Protected Overridable Sub OnPropertyChanged(Of T)(expression As System.Linq.Expressions.Expression(Of T))
		Dim memberExpression = TryCast(expression.Body, System.Linq.Expressions.MemberExpression)
		If memberExpression IsNot Nothing Then
			OnPropertyChanged(memberExpression.Member.Name)
		End If
	End Sub

	''' <summary>
	''' WithEvents makes the Handles clauses below follow whatever watcher is assigned here, so
	''' InitializeLoader's reassignment rewires both handlers.
	''' </summary>
	<NonSerialized> Private WithEvents _watcher As FileSysWatcher

	<NonSerialized> _
	Public Event ResourceLoaded As ResourceLoadedEventHandler
	Public Delegate Sub ResourceLoadedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

	<NonSerialized> _
	Public Event ResourceChanged As ResourceChangedEventHandler
	Public Delegate Sub ResourceChangedEventHandler(ByVal sender As Object, ByVal e As ResourceChangeEventArgs)

	Private ReadOnly _defaultResourceName As String
	Public ReadOnly Property DefaultResourceName() As String
		Get
			Return _defaultResourceName
		End Get
	End Property

	Private _resourcesLocation As DirectoryInformation
	Public Property ResourcesLocation As DirectoryInformation
		Set
			' Only stores and notifies. The watcher and the scanned list stay on the old folder
			' until InitializeLoader runs again.
			If _resourcesLocation = Value Then
				Exit Property
			End If
			_resourcesLocation = Value
			OnPropertyChanged()
		End Set
		Get
			Return _resourcesLocation
		End Get
	End Property

	Private ReadOnly _applicationResources As List(Of ResourceFile)
	Public ReadOnly Property ApplicationResources As List(Of ResourceFile)
		Get
			Return _applicationResources
		End Get
	End Property

	<NonSerialized> Private _resources As New SortedObservableCollection(Of ResourceFile)()
	Public Property Resources() As SortedObservableCollection(Of ResourceFile)
		Get
			Return _resources
		End Get
		Set(value As SortedObservableCollection(Of ResourceFile))
			If _resources Is value Then
				Exit Property
			End If
			_resources = value
			OnPropertyChanged()
		End Set
	End Property

	''' <summary>
	''' Set by InitializeLoader just before assigning CurrentResource, so the setter switches even
	''' when the same ResourceFile is assigned again. The setter clears it afterwards.
	''' </summary>
	<NonSerialized> Private _internalResourceChange As Boolean

	Private _currentResource As ResourceFile
	Public Property CurrentResource() As ResourceFile
		Get
			Return _currentResource
		End Get
		Set(value As ResourceFile)
			' The switch runs before PropertyChanged, so listeners already see the new dictionary
			' merged. Assigning Nothing clears the field and still notifies, but merged
			' dictionaries stay untouched.
			If _currentResource Is value AndAlso _internalResourceChange = False Then
				Exit Property
			End If
			_currentResource = value
			SwitchResource(_currentResource)
			OnPropertyChanged()
			_internalResourceChange = False
		End Set
	End Property

	''' <summary>
	''' The exact instance this loader merged last. The next switch removes this instance, not a
	''' dictionary matched by name.
	''' </summary>
	<NonSerialized> Private _currentResourceResourceDictionary As ResourceDictionary


	Public Sub New(ByVal defaultResourceName As String, ByVal resourcesLocation As String, Optional applicationResources As List(Of ResourceFile) = Nothing)
		_defaultResourceName = defaultResourceName
		_resourcesLocation = New DirectoryInformation(resourcesLocation)
		_applicationResources = applicationResources

		' Throws ArgumentException from here when the default name is neither listed nor merged.
		InitializeLoader(_defaultResourceName, _applicationResources)
	End Sub

	''' <summary>
	''' Can run again. It restarts the watcher and adds to _resources without clearing it, so a
	''' second call keeps the earlier entries.
	''' </summary>
	Public Sub InitializeLoader(defResourceName As String, Optional externalResources As List(Of ResourceFile) = Nothing)
		If (_resourcesLocation.Exists = False) Then _
			_resourcesLocation.CreateDirectory()

		' Stopping first keeps a replaced watcher from raising events. On the first call no
		' watcher exists and this does nothing.
		StopWatch()
		_watcher = New FileSysWatcher(_resourcesLocation.FullPath, "*.xaml", IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.LastWrite, False, Nothing, Nothing, False)
		StartWatch()

		If _resources Is Nothing Then Resources = New SortedObservableCollection(Of ResourceFile)

		If externalResources IsNot Nothing Then

			For Each res As ResourceFile In externalResources
				' Non-file entries are always kept, and file entries only when their path exists.
				' The folder scan that follows skips known names, so a supplied entry wins over a
				' folder file of the same name.
				If (res.FileType <> ResourceFileTypes.File) OrElse (IO.File.Exists(res.FilePath)) Then
					_resources.Add(res)
				End If
			Next
		End If

		'We also need to add all designVariants for the application:
		FindResourceExtensions()

		' Used means a merged dictionary has this name. Known means an entry with this name is in
		' _resources.
		Dim defResourceNameIsUsed = IsResourceUsed(_defaultResourceName)
		Dim defaultResourceNameIsKnown = IsResourceKnown(_defaultResourceName)

		'DefaultResourceName is not valid, if it is neither known, nor used
		If defaultResourceNameIsKnown = False AndAlso defResourceNameIsUsed = False Then Throw New ArgumentException( _
		   "The default value for the Resource is invalid: it is unknown.", "defResourceName")

		' A default that is merged but not listed gets a Page entry built from its Source. The
		' watcher's delete and rename handling never removes Page entries.
		If defResourceNameIsUsed = True AndAlso defaultResourceNameIsKnown = False Then
			Dim defRes = FindResourceByName(_defaultResourceName)
			If defRes IsNot Nothing Then
				Dim defResFile = New ResourceFile(defRes.Source.OriginalString, ResourceFileTypes.Page, ResourceTypes.Resource)
				_resources.Add(defResFile)
			End If
		End If


		_internalResourceChange = True
		' Looks up the defResourceName argument, not the validated _defaultResourceName. If
		' nothing matches, CurrentResource becomes Nothing and no switch happens.
		CurrentResource = FindResourceFile(defResourceName)

		' Must follow the switch, because the new dictionary was appended and the first name match
		' is the one merged earlier. With [Base, Dark] and Dark selected, the list becomes [Base,
		' Dark, Dark'], and this removes the original to leave [Base, Dark'].
		If defResourceNameIsUsed = True Then RemoveResourceByName(_defaultResourceName)
	End Sub

	''' <summary>
	''' Names come from wrapping each merged dictionary's Source in a ResourceFile, matching how
	''' file entries get theirs. Dictionaries without a Source never match.
	''' </summary>
	Public Function IsResourceUsed(ByVal resourceName As String) As Boolean
		For Each resDic In Application.Current.Resources.MergedDictionaries
			If resDic.Source IsNot Nothing Then
				If New ResourceFile(resDic.Source.OriginalString, ResourceFileTypes.Page, ResourceTypes.MergedDictionary).Name = resourceName Then
					Return True
				End If
			End If
		Next
		Return False
	End Function

	Public Sub RemoveResourceByName(ByVal resourceName As String)
		For Each resDic In Application.Current.Resources.MergedDictionaries
			If resDic.Source IsNot Nothing Then
				If New ResourceFile(resDic.Source.OriginalString, ResourceFileTypes.Page, ResourceTypes.MergedDictionary).Name = resourceName Then
					If (Application.Current.Resources.MergedDictionaries.Remove(resDic) = False) Then _
						Throw New Exception(String.Format("Couldn't remove the MergedDictionary: {0}", resDic.Source.OriginalString))
					' Leaving right after Remove stops the loop from advancing over the changed
					' collection. Only the first match goes.
					Exit Sub
				End If
			End If
		Next
	End Sub

	Public Function FindResourceByName(ByVal resourceName As String) As ResourceDictionary
		For Each resDic In Application.Current.Resources.MergedDictionaries
			If resDic.Source IsNot Nothing Then
				If New ResourceFile(resDic.Source.OriginalString, ResourceFileTypes.Page, ResourceTypes.MergedDictionary).Name = resourceName Then
					Return resDic
				End If
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Linear scan in which the first entry with the name wins, as in FindResourceFile.
	''' </summary>
	Public Function IsResourceKnown(ByVal resourceName As String) As Boolean
		For Each resFile In _resources
			If resFile.Name = resourceName Then
				Return True
			End If
		Next
		Return False
	End Function

	Private Function FindResourceFile(ByVal resourceName As String) As ResourceFile
		For Each resFile In _resources
			If resFile.Name = resourceName Then
				Return resFile
			End If
		Next
		Return Nothing
	End Function

	Private Function RemoveResourceFile(ByVal resourceName As String) As Boolean
		For Each resFile In _resources
			If resFile.Name = resourceName Then
				_resources.Remove(resFile)
				' Returning at once means enumeration never continues over the modified
				' collection.
				Return True
			End If
		Next
		Return False
	End Function

	Private Sub FindResourceExtensions()
		If _resourcesLocation IsNot Nothing AndAlso _resourcesLocation.Exists Then
			Dim files As IEnumerable(Of String) = IO.Directory.EnumerateFiles(_resourcesLocation.FullPath, "*.xaml")
			For Each file As String In files
				Dim f As New ResourceFile(file, ResourceFileTypes.File, ResourceTypes.Resource)

				If Not IsResourceKnown(f.Name) Then
					_resources.Add(f)
				End If
			Next
		End If
	End Sub

	Public Sub SwitchResource(ByVal newResourceName As String)
		SwitchResource(FindResourceFile(newResourceName))
	End Sub

	''' <summary>
	''' Nothing is a no-op with no event. Appending before removing means the styles never go a
	''' moment with neither dictionary merged. If the old dictionary was already removed elsewhere,
	''' KeyNotFoundException leaves the new one merged and the field still on the old one.
	''' </summary>
	Public Sub SwitchResource(ByVal newResource As ResourceFile)
		If newResource IsNot Nothing Then
			Dim newResDic As ResourceDictionary = newResource.Dictionary

			Application.Current.Resources.MergedDictionaries.Add(newResDic)
			If _currentResourceResourceDictionary IsNot Nothing Then
				If (Application.Current.Resources.MergedDictionaries.Remove(_currentResourceResourceDictionary) = False) Then
					Throw New KeyNotFoundException(String.Format("Couldn't remove the old Resource ResourceDictionary with source: {0}", _currentResourceResourceDictionary.Source.ToString()))
				End If
			End If
			_currentResourceResourceDictionary = newResDic

			RaiseEvent ResourceLoaded(Me, Nothing)
		End If
	End Sub

	Public Sub StartWatch()
		If Not _watcher Is Nothing Then
			_watcher.StartWatch()
		End If
	End Sub

	Public Sub StopWatch()
		If Not _watcher Is Nothing Then
			_watcher.StopWatch()
		End If
	End Sub

	Private Sub _watcher_Ccd(sender As Object, e As FileSystemEventArgsExt) Handles _watcher.Ccd
		If IO.File.Exists(e.Source.FullPath) AndAlso (IO.File.GetAttributes(e.Source.FullPath) And IO.FileAttributes.Directory) = IO.FileAttributes.Directory Then Exit Sub

		Select Case e.Source.ChangeType
			Case IO.WatcherChangeTypes.Created
				Dim x As New ResourceFile(e.Source.FullPath, ResourceFileTypes.File, ResourceTypes.Resource)
				If IsResourceKnown(x.Name) Then Return
				_resources.Add(x)
				RaiseEvent ResourceChanged(Me, New ResourceChangeEventArgs(x.Name, ResourceChanges.Add))
			Case IO.WatcherChangeTypes.Deleted
				Dim x As New ResourceFile(e.Source.FullPath, ResourceFileTypes.File, ResourceTypes.Resource)

				Dim resFile As ResourceFile = FindResourceFile(x.Name)
				' Only non-Page entries are removed. Removal also unmerges the first merged
				' dictionary with that name.
				If resFile IsNot Nothing AndAlso resFile.FileType <> ResourceFileTypes.Page Then
					RemoveResourceFile(x.Name)
					RemoveResourceByName(x.Name)
					RaiseEvent ResourceChanged(Me, New ResourceChangeEventArgs(x.Name, ResourceChanges.Remove))
				End If
		End Select
	End Sub

	''' <summary>
	''' A rename is a Remove for the name built from the old path, then an Add for the name from the
	''' new path. The Remove is skipped when the old name is unknown or a Page entry, and the Add is
	''' skipped when the new name is already listed.
	''' </summary>
	Private Sub _watcher_Renamed(sender As Object, e As RenamedEventArgsExt) Handles _watcher.Renamed
		If IO.Directory.Exists(e.Source.FullPath) Then Exit Sub

		Select Case e.Source.ChangeType
			Case IO.WatcherChangeTypes.Renamed
				Dim x As New ResourceFile(e.Source.OldFullPath, ResourceFileTypes.File, ResourceTypes.Resource)
				Dim resFile As ResourceFile = FindResourceFile(x.Name)
				If resFile IsNot Nothing AndAlso resFile.FileType <> ResourceFileTypes.Page Then
					RemoveResourceFile(x.Name)
					RemoveResourceByName(x.Name)
					RaiseEvent ResourceChanged(Me, New ResourceChangeEventArgs(x.Name, ResourceChanges.Remove))
				End If

				Dim y As New ResourceFile(e.Source.FullPath, ResourceFileTypes.File, ResourceTypes.Resource)
				If IsResourceKnown(y.Name) Then Return
				_resources.Add(y)
				RaiseEvent ResourceChanged(Me, New ResourceChangeEventArgs(y.Name, ResourceChanges.Add))
		End Select
	End Sub

	Public Overrides Function ToString() As String
		If _currentResource IsNot Nothing Then
			Return String.Format("Current Resource: {0} ", _currentResource.Name)
		Else
			Return String.Format("No Resource set.")
		End If
	End Function

End Class
End Namespace
