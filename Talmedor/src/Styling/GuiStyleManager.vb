Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows
Imports System.Windows.Markup
Imports Talmedor.Collections
Imports Talmedor.Styling.Enums
Imports Talmedor.Util

Namespace Styling
    ''' <summary>
    ''' Keeps the catalog of available GUI styles and color schemes and swaps the matching
    ''' ResourceDictionaries in and out of Application.Current.Resources.MergedDictionaries. Fields
    ''' marked NonSerialized are rebuilt by InitializeManager after Deserialize, so a deserialized
    ''' instance is usable only once that call has run.
    ''' </summary>
    <Serializable()>
    Public Class GuiStyleManager
        Inherits NotifyPropertyChangedExtObject

#Region "Fields"

        ''' <summary>
        ''' When True, the CurrentGuiStyle setter reapplies the style even if the same reference is
        ''' assigned. InitializeManager raises it so the stored selection is loaded again, and the
        ''' setter clears it after one pass.
        ''' </summary>
        <NonSerialized()> Private _internalGuiStyleChange As Boolean
        <NonSerialized()> Private _internalColorSchemeChange As Boolean
        ''' <summary>
        ''' The exact dictionary instance that was added to MergedDictionaries. It is kept because
        ''' removal works by reference and ResourceFile.Dictionary builds a new instance on each
        ''' access. It is not serialized, so after deserialization it starts as Nothing and the
        ''' first apply removes nothing.
        ''' </summary>
        <NonSerialized()> Private _currentGuiStyleResourceDictionary As ResourceDictionary
        <NonSerialized()> Private _currentColorSchemeResourceDictionary As ResourceDictionary

        ''' <summary>
        ''' Default names are serialized with the instance and are checked against known and loaded
        ''' resources on every InitializeManager call.
        ''' </summary>
        Private ReadOnly _defaultGuiStyleName As String
        Private ReadOnly _defaultColorSchemeName As String
        ''' <summary>
        ''' The caller's list, stored as given. InitializeManager removes missing File entries from
        ''' these GuiStyle objects in place, and Deserialize passes the list back in as external
        ''' styles.
        ''' </summary>
        Private ReadOnly _applicationGuiStyles As List(Of GuiStyle)

        Private _stylesLocation As String
        ''' <summary>
        ''' BinaryFormatter does not run field initializers when it deserializes, so this is Nothing
        ''' on a deserialized instance; InitializeManager and InitializeGuiStyles recreate it before
        ''' any use.
        ''' </summary>
        <NonSerialized> Private _guiStyles As New SortedObservableCollection(Of GuiStyle)
        ''' <summary>
        ''' Both current selections are serialized so Deserialize can read their names and select
        ''' the matching entries again in the rebuilt collection.
        ''' </summary>
        Private _currentGuiStyle As GuiStyle
        Private _currentColorScheme As ResourceFile

#End Region

#Region "Properties"

        Public ReadOnly Property DefaultGuiStyleName As String
            Get
                Return _defaultGuiStyleName
            End Get
        End Property

        Public ReadOnly Property DefaultColorSchemeName As String
            Get
                Return _defaultColorSchemeName
            End Get
        End Property

        ''' <summary>
        ''' Returns the same list that was passed to the constructor, not a copy.
        ''' </summary>
        Public ReadOnly Property ApplicationGuiStyles As List(Of GuiStyle)
            Get
                Return _applicationGuiStyles
            End Get
        End Property

        Public Property StylesLocation As String
            Get
                Return _stylesLocation
            End Get
            Set
                If _stylesLocation <> value Then
                    _stylesLocation = value
                    OnPropertyChanged("StylesLocation")
                End If
            End Set
        End Property

        Public Property GuiStyles As SortedObservableCollection(Of GuiStyle)
            Get
                Return _guiStyles
            End Get
            Set
                ' Compares by reference, so assigning the same collection raises no notification.
                If _guiStyles IsNot value Then
                    _guiStyles = value
                    OnPropertyChanged("GuiStyles")
                End If
            End Set
        End Property

        Public Property CurrentGuiStyle As GuiStyle
            Get
                Return _currentGuiStyle
            End Get
            Set
                ' Assigns the field before applying, so SetGuiStyleInternal works with the new
                ' style; that call may also replace the current color scheme and raise
                ' CurrentColorScheme. Assigning Nothing stores Nothing but leaves the loaded
                ' dictionaries unchanged, because SetGuiStyleInternal exits early.
                If _internalGuiStyleChange OrElse _currentGuiStyle IsNot value Then
                    _currentGuiStyle = value
                    SetGuiStyleInternal(_currentGuiStyle)
                    OnPropertyChanged("CurrentGuiStyle")

                    ' Cleared after one forced pass, so later assignments of the same reference
                    ' are ignored again.
                    _internalGuiStyleChange = False
                End If
            End Set
        End Property

        Public Property CurrentColorScheme As ResourceFile
            Get
                Return _currentColorScheme
            End Get
            Set
                ' Same pattern as CurrentGuiStyle. A Nothing value is stored while the previously
                ' merged scheme dictionary stays loaded, because SetColorSchemeInternal exits on
                ' Nothing.
                If _internalColorSchemeChange OrElse _currentColorScheme IsNot value Then
                    _currentColorScheme = value
                    SetColorSchemeInternal(_currentColorScheme)
                    OnPropertyChanged("CurrentColorScheme")

                    _internalColorSchemeChange = False
                End If
            End Set
        End Property

#End Region

#Region "C'tor"

        ''' <summary>
        ''' StylesLocation must be set before InitializeManager runs, because the built-in style
        ''' lookup and the folder scan both read it. The defaults also become the initial selection,
        ''' and an ArgumentException comes out of InitializeManager when neither default can be
        ''' found.
        ''' </summary>
        Public Sub New(defaultGuiStyleName As String, _
                       defaultColorSchemeName As String, _
                       stylesLocation As String, _
                       Optional applicationGuiStyles As List(Of GuiStyle) = Nothing)

            Me._defaultGuiStyleName = defaultGuiStyleName
            Me._defaultColorSchemeName = defaultColorSchemeName
            Me.StylesLocation = stylesLocation
            Me._applicationGuiStyles = applicationGuiStyles

            Me.InitializeManager(_defaultGuiStyleName, _defaultColorSchemeName, applicationGuiStyles)
        End Sub

#End Region

#Region "Methods"

#Region "Serialization"

        ''' <summary>
        ''' Writes every serializable field to the path with BinaryFormatter, creating missing
        ''' folders first. FileMode.Create replaces an existing file. Loaded dictionaries and the
        ''' style collection are not written.
        ''' </summary>
        Public Shared Sub Serialize(obj As GuiStyleManager, filePath As String)
            Dim fileInfo As FileInfo = New FileInfo(filePath)
            If (Not fileInfo.Directory.Exists) Then fileInfo.Directory.Create()

            Using stream As FileStream = New FileStream(filePath, _
                                                            FileMode.Create, _
                                                            FileAccess.ReadWrite, _
                                                            FileShare.Read)

                Dim formatter As BinaryFormatter = New BinaryFormatter()

                formatter.Serialize(stream, obj)
            End Using
        End Sub

        ''' <summary>
        ''' Returns False without touching deserializeTo when the file is missing; otherwise it
        ''' replaces the caller's reference and rebuilds the non-serialized state.
        ''' </summary>
        Public Shared Function Deserialize(ByRef deserializeTo As GuiStyleManager, filePath As String) As Boolean
            If Not IO.File.Exists(filePath) Then Return False

            Using stream As FileStream = New FileStream(filePath, _
                                                            FileMode.Open, _
                                                            FileAccess.ReadWrite, _
                                                            FileShare.Read)

                Dim formatter As BinaryFormatter = New BinaryFormatter()

                deserializeTo = DirectCast(formatter.Deserialize(stream), GuiStyleManager)
            End Using

            ' Rebuilds the style collection and reapplies the stored selection by name. A stored
            ' style is required here because its Name is read directly. A missing color scheme
            ' passes Nothing as the scheme name.
            deserializeTo.InitializeManager(deserializeTo._currentGuiStyle.Name, deserializeTo._currentColorScheme?.Name, deserializeTo._applicationGuiStyles)

            Return True
        End Function

#End Region

#Region "Initialization"

        ''' <summary>
        ''' Builds the catalog in a fixed order: external styles, then built-in styles, then the
        ''' defaults, then folder extensions, so that later steps can find names added by earlier
        ''' ones. It then applies the requested style and scheme and drops the application's own
        ''' copies of the default dictionaries.
        ''' </summary>
        Public Sub InitializeManager(guiStyleName As String, colorSchemeName As String, Optional externalGuiStyles As List(Of GuiStyle) = Nothing)
            'Add externals GuiStyles to this GuiStyleManager
            If externalGuiStyles IsNot Nothing Then
                ' Goes through the property so a GuiStyles change notification is raised for the
                ' new collection.
                If Me._guiStyles Is Nothing Then Me.GuiStyles = New SortedObservableCollection(Of GuiStyle)

                For Each externalGuiStyle In externalGuiStyles
                    ' Walks backwards so RemoveAt does not shift the entries still to be visited;
                    ' with 3 entries, removing index 1 leaves index 0 in place for the next step.
                    For i = externalGuiStyle.ColorSchemes.Count - 1 To 0 Step -1
                        ' Only File entries are checked on disk; Page entries are URIs and are
                        ' kept as they are.
                        If externalGuiStyle.ColorSchemes(i).FileType = ResourceFileTypes.File AndAlso
                            Not IO.File.Exists(externalGuiStyle.ColorSchemes(i).FilePath) Then
                            externalGuiStyle.ColorSchemes.RemoveAt(i)
                        End If
                    Next

                    For i = externalGuiStyle.ControlStyles.Count - 1 To 0 Step -1
                        If externalGuiStyle.ControlStyles(i).FileType = ResourceFileTypes.File AndAlso
                            Not IO.File.Exists(externalGuiStyle.ControlStyles(i).FilePath) Then
                            externalGuiStyle.ControlStyles.RemoveAt(i)
                        End If
                    Next

                    Me._guiStyles.Add(externalGuiStyle)
                Next
            End If

            InitializeGuiStyles()

            ' "Used" means a merged dictionary of that name is currently loaded in the
            ' application. "Known" means this manager's collection already holds it. Either one is
            ' enough for a default to be valid.
            Dim isDefaultGuiStyleNameMergedResource As Boolean = Me.IsResourceUsed(Me._defaultGuiStyleName)
            Dim isDefaultColorSchemeNameMergedResource As Boolean = Me.IsResourceUsed(Me._defaultColorSchemeName)
            Dim isDefaultGuiStyleNameResource As Boolean = Me.IsGuiStyleKnown(Me._defaultGuiStyleName)
            ' The default scheme counts as known only when it belongs to the default style, not to
            ' any other style.
            Dim isDefaultColorSchemeNameResource As Boolean = Me.IsColorSchemeKnown(Me._defaultColorSchemeName, Me._defaultGuiStyleName)

            'If the default values for the GuiStyle or the ColorScheme were wrong (not used and not known) then throw an exception
            If Not isDefaultGuiStyleNameResource AndAlso Not isDefaultGuiStyleNameMergedResource Then
                ' The style is checked first, so when both defaults are invalid only the GuiStyle
                ' error is reported.
                Throw New ArgumentException("The default value for the GuiStyle is invalid: it is unknown.", "guiStyleName")
            ElseIf Not isDefaultColorSchemeNameResource AndAlso Not isDefaultColorSchemeNameMergedResource Then
                Throw New ArgumentException("The default value for the ColorScheme is invalid: it is unknown.", "colorSchemeName")
            ElseIf isDefaultGuiStyleNameMergedResource AndAlso Not isDefaultGuiStyleNameResource Then
                'If the default value for the GuiStyle wasn't a known value but a used value
                'add the used value as a known GuiStyle
                '(Note: The know value means the value is known by the this GuiStyleManager instance -- the used value is maybe a whole different Resource dictionary)
                Dim defaultGuiStyleDictionary As ResourceDictionary = Me.FindResourceByName(Me._defaultGuiStyleName)
                If defaultGuiStyleDictionary IsNot Nothing Then
                    ' Wraps the loaded dictionary's Source as a Page resource, so the default
                    ' style is loaded again later through its URI.
                    Dim defaultGuiStyle As New GuiStyle(New ResourceFile(defaultGuiStyleDictionary.Source.OriginalString, ResourceFileTypes.Page, ResourceTypes.ControlStyleSet))

                    'add the default colorscheme if necassary
                    If isDefaultColorSchemeNameMergedResource AndAlso Not isDefaultColorSchemeNameResource Then
                        Dim defaultColorSchemeDictionary As ResourceDictionary = Me.FindResourceByName(Me._defaultColorSchemeName)
                        ' The default scheme is attached only to this new style, and only when the
                        ' manager did not already know it.
                        If defaultColorSchemeDictionary IsNot Nothing Then defaultGuiStyle.ColorSchemes.Add(New ResourceFile(defaultColorSchemeDictionary.Source.OriginalString, ResourceFileTypes.Page, ResourceTypes.ColorScheme))
                    End If

                    Me._guiStyles.Add(defaultGuiStyle)
                End If
            End If

            ' Runs after the defaults were added, so ColorSchemes and ControlStyles folders whose
            ' parent folder name matches a default style can attach to it.
            FindGuiStyleExtensions()

            'set previous styles
            Me._internalColorSchemeChange = True
            ' Both flags force the setters to reapply, because after deserialization the stored
            ' selection may not be in MergedDictionaries.
            Me._internalGuiStyleChange = True

            ' The style is applied before the scheme. SetGuiStyleInternal loads the style's first
            ' scheme, and the next line then replaces it with the requested one when that name
            ' exists within this style.
            Me.CurrentGuiStyle = FindGuiStyle(guiStyleName)
            Me.CurrentColorScheme = FindColorScheme(colorSchemeName, guiStyleName)

            'clear defaults if necassary
            If isDefaultGuiStyleNameMergedResource Then Me.RemoveResourceByName(Me._defaultGuiStyleName)
            ' The startup copies are removed only after the manager's own dictionaries were
            ' merged, so the keys they provide stay available throughout.
            If isDefaultColorSchemeNameMergedResource Then Me.RemoveResourceByName(Me._defaultColorSchemeName)
        End Sub

        ''' <summary>
        ''' Appends whatever StyleResourceManager returns for the styles location; no name check is
        ''' made against styles already in the collection.
        ''' </summary>
        Private Sub InitializeGuiStyles()
            'Initialize for deserialization
            If Me._guiStyles Is Nothing Then Me.GuiStyles = New SortedObservableCollection(Of GuiStyle)

            'Find internal GuiStyles
            For Each style As GuiStyle In StyleResourceManager.GetGuiStyles(Me._stylesLocation)
                Me._guiStyles.Add(style)
            Next
        End Sub

        ''' <summary>
        ''' Expects StylesLocation\&lt;style folder&gt;\*.xaml, where the first .xaml file is the
        ''' control style set, plus optional ColorSchemes and ControlStyles subfolders. For example,
        ''' Styles\Dark\Dark.xaml and Styles\Dark\ColorSchemes\Blue.xaml give style "Dark" with
        ''' scheme "Blue".
        ''' </summary>
        Private Sub FindGuiStyleExtensions()
            If String.IsNullOrWhiteSpace(Me.StylesLocation) OrElse
                Not Directory.Exists(Me.StylesLocation) Then Return
            'Find GuiStyle-ResourceDictionaries (the GuiStyles with default ColorScheme for MergeDictionaries)
            For Each guiStyleFolder As String In Directory.EnumerateDirectories(Me.StylesLocation)
                Dim styleSetFiles = Directory.EnumerateFiles(guiStyleFolder, "*.xaml")

                ' A non-zero count converts to True. If a folder holds several .xaml files, the
                ' enumeration order of the file system decides which one becomes the style set.
                If styleSetFiles.Count Then
                    Dim styleSetResource As New ResourceFile(styleSetFiles(0), ResourceFileTypes.File, ResourceTypes.ControlStyleSet)

                    ' The style name comes from the file name, not the folder, and a style already
                    ' known by that name is not added twice.
                    If Not IsGuiStyleKnown(styleSetResource.Name) Then
                        Me._guiStyles.Add(New GuiStyle(styleSetResource))
                    End If
                End If

                'Find extensions in ResourceDictionaries
                For Each guiStyleExtensionFolder As String In Directory.EnumerateDirectories(guiStyleFolder)
                    Dim extensionDirectory As New DirectoryInfo(guiStyleExtensionFolder)
                    ' Extensions are matched by the parent folder's name. They attach only when a
                    ' known style has exactly that name; otherwise the folder is skipped.
                    Dim guiStyleName As String = extensionDirectory.Parent.Name
                    Dim foundGuiStyle As GuiStyle = Me.FindGuiStyle(guiStyleName)

                    If foundGuiStyle IsNot Nothing Then
                        'find colorschemes
                        If extensionDirectory.Name = "ColorSchemes" Then
                            For Each colorSchemeFile As String In Directory.EnumerateFiles(guiStyleExtensionFolder, "*.xaml")
                                Dim colorSchemeResource As New ResourceFile(colorSchemeFile, ResourceFileTypes.File, ResourceTypes.ColorScheme)
                                ' Duplicates are detected by name within this style, so a scheme
                                ' already supplied by an external or built-in style wins over the
                                ' file.
                                If Not Me.IsColorSchemeKnown(colorSchemeResource.Name, guiStyleName) Then
                                    foundGuiStyle.ColorSchemes.Add(colorSchemeResource)
                                End If
                            Next
                            Continue For
                            'find controlstyles
                        ElseIf extensionDirectory.Name = "ControlStyles" Then
                            For Each controlStyleFile As String In Directory.EnumerateFiles(guiStyleExtensionFolder, "*.xaml")
                                Dim controlStyleResource As New ResourceFile(controlStyleFile, ResourceFileTypes.File, ResourceTypes.ControlStyle)
                                If Not Me.IsControlStyleKnown(controlStyleResource.Name, guiStyleName) Then
                                    foundGuiStyle.ControlStyles.Add(controlStyleResource)
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        End Sub

#End Region

#Region "Search"

        ''' <summary>
        ''' Names each top-level merged dictionary the way ResourceFile does for Page paths, taking
        ''' the text between the last "/" and the last "."; "/App;component/Dark.xaml" yields
        ''' "Dark". Dictionaries without a Source are skipped.
        ''' </summary>
        Private Function IsResourceUsed(resourceName As String) As Boolean
            For Each mergedDictionary As ResourceDictionary In Application.Current.Resources.MergedDictionaries
                If mergedDictionary.Source Is Nothing Then Continue For

                If New ResourceFile(mergedDictionary.Source.OriginalString, ResourceFileTypes.Page, ResourceTypes.MergedDictionary).Name = resourceName Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Removes only the first dictionary whose name matches. Leaving right after the removal
        ''' keeps the For Each from moving on over a collection that has just changed.
        ''' </summary>
        Private Sub RemoveResourceByName(resourceName As String)
            For Each mergedDictionary As ResourceDictionary In Application.Current.Resources.MergedDictionaries
                If mergedDictionary.Source Is Nothing Then Continue For

                If New ResourceFile(mergedDictionary.Source.OriginalString, ResourceFileTypes.Page, ResourceTypes.MergedDictionary).Name = resourceName Then
                    If Not Application.Current.Resources.MergedDictionaries.Remove(mergedDictionary) Then
                        Throw New Exception($"Couldn't remove the MergedDictionary: {mergedDictionary.Source.OriginalString}")
                    Else
                        Exit Sub
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' A linear search by exact name; with several styles sharing a name, only existence is
        ''' reported.
        ''' </summary>
        Private Function IsGuiStyleKnown(guiStyleName As String) As Boolean
            For Each style As GuiStyle In Me._guiStyles
                If style.Name = guiStyleName Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' With a style name, only the first style of that name is searched, and the result is
        ''' False when no such style exists. Without one, every style's schemes are searched.
        ''' </summary>
        Private Function IsColorSchemeKnown(colorSchemeName As String, Optional guiStyleName As String = Nothing) As Boolean
            If Not String.IsNullOrWhiteSpace(guiStyleName) Then
                For Each style In Me._guiStyles
                    If style.Name = guiStyleName Then
                        For Each colorScheme In style.ColorSchemes
                            If colorScheme.Name = colorSchemeName Then Return True
                        Next

                        Return False
                    End If
                Next
            Else
                For Each style In Me._guiStyles
                    For Each colorScheme In style.ColorSchemes
                        If colorScheme.Name = colorSchemeName Then Return True
                    Next
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' Same search rules as IsColorSchemeKnown, applied to control styles.
        ''' </summary>
        Private Function IsControlStyleKnown(controlStyleName As String, Optional guiStyleName As String = Nothing) As Boolean
            If Not String.IsNullOrWhiteSpace(guiStyleName) Then
                For Each style In Me._guiStyles
                    If style.Name = guiStyleName Then
                        For Each existingControlStyle In style.ControlStyles
                            If existingControlStyle.Name = controlStyleName Then Return True
                        Next

                        Return False
                    End If
                Next
            Else
                For Each style In Me._guiStyles
                    For Each existingControlStyle In style.ControlStyles
                        If existingControlStyle.Name = controlStyleName Then Return True
                    Next
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns the first merged dictionary whose derived name matches, or Nothing; nested
        ''' merged dictionaries are not searched.
        ''' </summary>
        Private Function FindResourceByName(resourceName As String) As ResourceDictionary
            For Each mergedDictionary As ResourceDictionary In Application.Current.Resources.MergedDictionaries
                If mergedDictionary.Source Is Nothing Then Continue For

                If New ResourceFile(mergedDictionary.Source.OriginalString, ResourceFileTypes.Page, ResourceTypes.MergedDictionary).Name = resourceName Then
                    Return mergedDictionary
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the first style with that name, or Nothing, which the CurrentGuiStyle setter
        ''' stores without loading anything.
        ''' </summary>
        Private Function FindGuiStyle(guiStyleName As String) As GuiStyle
            For Each style In Me._guiStyles
                If style.Name = guiStyleName Then Return style
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Mirrors IsColorSchemeKnown but returns the entry itself; Nothing means the name is not
        ''' in the given style, or in any style when no style name is given.
        ''' </summary>
        Private Function FindColorScheme(colorSchemeName As String, guiStyleName As String) As ResourceFile
            If Not String.IsNullOrWhiteSpace(guiStyleName) Then
                For Each style In Me._guiStyles
                    If style.Name = guiStyleName Then
                        For Each colorScheme In style.ColorSchemes
                            If colorScheme.Name = colorSchemeName Then Return colorScheme
                        Next

                        Return Nothing
                    End If
                Next
            Else
                For Each style In Me._guiStyles
                    For Each colorScheme In style.ColorSchemes
                        If colorScheme.Name = colorSchemeName Then Return colorScheme
                    Next
                Next
            End If

            Return Nothing
        End Function

#End Region

#Region "Set CurrentGuiStyle and CurrentColorScheme"

        ''' <summary>
        ''' Adds the new dictionary before removing the old one, so the color keys are never absent
        ''' in between. A later merged dictionary also takes precedence for keys both define.
        ''' </summary>
        Private Sub SetColorSchemeInternal(newColorScheme As ResourceFile)
            If newColorScheme Is Nothing Then Exit Sub

            'Find the color scheme ResourceDictionary and add it to the Application.Current.Resources
            Dim newColorSchemeResourceDictionary As ResourceDictionary = newColorScheme.Dictionary

            Application.Current.Resources.MergedDictionaries.Add(newColorSchemeResourceDictionary)

            'remove the old colorscheme resource
            If Me._currentColorSchemeResourceDictionary IsNot Nothing AndAlso
                Not Application.Current.Resources.MergedDictionaries.Remove(Me._currentColorSchemeResourceDictionary) Then
                ' If the old dictionary was already removed elsewhere, this throws after the new
                ' one was added, while the stored field still points at the old instance.
                Throw New KeyNotFoundException($"Couldn't remove the old ColorScheme ResourceDictionary with source: {Me._currentColorSchemeResourceDictionary.Source.ToString()}")
            End If

            'store the new resource
            Me._currentColorSchemeResourceDictionary = newColorSchemeResourceDictionary
        End Sub

        ''' <summary>
        ''' Merges the style's first color scheme, then the style dictionary, then removes the old
        ''' style and, only when a new scheme was loaded, the old scheme. A style without schemes
        ''' therefore keeps the previous scheme in place.
        ''' </summary>
        Private Sub SetGuiStyleInternal(newGuiStyle As GuiStyle)
            If newGuiStyle Is Nothing Then Exit Sub

            Dim newColorSchemeResourceDictionary As ResourceDictionary = Nothing

            'If we have a color scheme, then load it
            If newGuiStyle.ColorSchemes.Count Then
                ' Kept in a local so the matching instance can be removed later by reference.
                newColorSchemeResourceDictionary = newGuiStyle.ColorSchemes(0).Dictionary
                Application.Current.Resources.MergedDictionaries.Add(newColorSchemeResourceDictionary)
            End If

            'Find the GuiStyle ResourceDictionary and add it to the Application.Current.Resources
            Dim newGuiStyleResourceDictionary As ResourceDictionary = newGuiStyle.Dictionary

            Application.Current.Resources.MergedDictionaries.Add(newGuiStyleResourceDictionary)

            'remove the old gui resource
            If Me._currentGuiStyleResourceDictionary IsNot Nothing AndAlso
                Not Application.Current.Resources.MergedDictionaries.Remove(Me._currentGuiStyleResourceDictionary) Then
                Throw New KeyNotFoundException($"Couldn't remove the old GuiStyle ResourceDictionary with source: {Me._currentGuiStyleResourceDictionary.Source.ToString()}")
            End If

            'then remove the old colorscheme resource
            If newColorSchemeResourceDictionary IsNot Nothing Then
                If Me._currentColorSchemeResourceDictionary IsNot Nothing AndAlso
                    Not Application.Current.Resources.MergedDictionaries.Remove(Me._currentColorSchemeResourceDictionary) Then
                    Throw New KeyNotFoundException($"Couldn't remove the old ColorScheme ResourceDictionary with source: {Me._currentColorSchemeResourceDictionary.Source.ToString()}")
                End If

                'store new colorscheme resource
                Me._currentColorSchemeResourceDictionary = newColorSchemeResourceDictionary
                ' Writes the field directly instead of using the property setter, because the
                ' setter would call SetColorSchemeInternal and merge the scheme a second time. The
                ' notification is raised by hand instead.
                Me._currentColorScheme = newGuiStyle.ColorSchemes(0)

                Me.OnPropertyChanged("CurrentColorScheme")
            End If

            'store new gui resource
            Me._currentGuiStyleResourceDictionary = newGuiStyleResourceDictionary
        End Sub

#End Region

#End Region

#Region "Override members"

        ''' <summary>
        ''' Picks one of four summaries depending on which selections are set; the full form also
        ''' counts all styles and the schemes of the current style.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Me._currentGuiStyle IsNot Nothing AndAlso
                Me._currentColorScheme IsNot Nothing Then

                Return $"Current style: {Me._currentGuiStyle.Name} - {Me._currentColorScheme.Name} -- total GuiStyles: {Me._guiStyles.Count.ToString()} - total ColorSchemes in current style: {Me._currentGuiStyle.ColorSchemes.Count.ToString()}"
            ElseIf Me._currentColorScheme IsNot Nothing Then
                Return $"Current ColorScheme: {Me._currentColorScheme.Name}"
            ElseIf Me._currentGuiStyle IsNot Nothing Then
                Return $"Current GuiStyle: {Me._currentGuiStyle.Name} - ColorSchemes: {Me._currentGuiStyle.ColorSchemes.Count.ToString()}"
            Else
                Return $"No GuiStyle set."
            End If
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Describes one XAML resource by path, path kind and role. Page paths are URI-style with "/",
    ''' and File paths are file-system paths with "\". The name and the dictionary are derived from
    ''' the path on demand.
    ''' </summary>
    <Serializable()>
    Public Class ResourceFile
        Implements IComparable(Of ResourceFile)

#Region "Fields"

        Private ReadOnly _filePath As String
        Private ReadOnly _fileType As ResourceFileTypes
        Private ReadOnly _resourceType As ResourceTypes

#End Region

#Region "IComparable Methods"

        ''' <summary>
        ''' Orders by Name using the VB string comparison operators. A Nothing argument fails when
        ''' its Name is read.
        ''' </summary>
        Public Function CompareTo(other As ResourceFile) As Integer Implements IComparable(Of ResourceFile).CompareTo
            If Me.Name < other.Name Then
                Return -1
            ElseIf Me.Name > other.Name Then
                Return 1
            Else
                Return 0
            End If
        End Function

#End Region

#Region "Properties"

        Public ReadOnly Property Name As String
            Get
                ' return "f" in "d\f.xaml"
                If _filePath = Nothing Then Return Nothing

                Select Case _fileType
                    Case ResourceFileTypes.Page
                        ' For "a/Dark.xaml", the last "/" is at 1 and the last "." is at 6, so the
                        ' substring starts at 2 with length 6-1-1 = 4, giving "Dark". With no "/",
                        ' the text starts at 0. With no "." after the last "/", the length is
                        ' negative and Substring throws.
                        Return (_filePath.Substring(_filePath.LastIndexOf("/", StringComparison.CurrentCulture) + 1,
                                                   _filePath.LastIndexOf(".", StringComparison.CurrentCulture) -
                                                   _filePath.LastIndexOf("/", StringComparison.CurrentCulture) - 1))

                    Case ResourceFileTypes.File
                        ' Same calculation with "\"; "C:\Styles\Blue.xaml" gives "Blue". A path
                        ' written with "/" keeps its folder part, because no "\" is found.
                        Return (_filePath.Substring(_filePath.LastIndexOf("\", StringComparison.CurrentCulture) + 1,
                                                   _filePath.LastIndexOf(".", StringComparison.CurrentCulture) -
                                                   _filePath.LastIndexOf("\", StringComparison.CurrentCulture) - 1))

                    Case Else
                        ' Any type other than Page and File has no name and throws here.
                        Throw New NotSupportedException("This ResourceFile type is not supported.")
                End Select
            End Get
        End Property

        Public ReadOnly Property FilePath As String
            Get
                Return _filePath
            End Get
        End Property

        Public ReadOnly Property FileType As ResourceFileTypes
            Get
                Return _fileType
            End Get
        End Property

        Public ReadOnly Property ResourceType As ResourceTypes
            Get
                Return Me._resourceType
            End Get
        End Property

        ''' <summary>
        ''' Returns a new dictionary on each access (parsed again for File entries), so callers that
        ''' later remove it must hold on to the instance they merged.
        ''' </summary>
        Public ReadOnly Property Dictionary As ResourceDictionary
            Get
                Select Case _fileType
                    Case ResourceFileTypes.None
                        Return Nothing

                    Case Else
                        Return GetDictionary()
                End Select
            End Get
        End Property

#End Region

#Region "C'tor"

        Public Sub New(resourceFilePath As String, resourceFileType As ResourceFileTypes, resourceType As ResourceTypes)
            _filePath = resourceFilePath
            _fileType = resourceFileType
            _resourceType = resourceType
        End Sub

#End Region

#Region "Override members"

        Public Overrides Function ToString() As String
            Return Name
        End Function

#End Region

#Region "ResourceDictionary"

        ''' <summary>
        ''' Page entries defer loading to WPF through the Source URI. File entries are parsed right
        ''' away from the file, and the stream is closed once loading finishes. A XAML root other
        ''' than ResourceDictionary fails the DirectCast with InvalidCastException.
        ''' </summary>
        Private Function GetDictionary() As ResourceDictionary
            Select Case _fileType
                Case ResourceFileTypes.Page
                    Return New ResourceDictionary() With {.Source = New Uri(FilePath, UriKind.RelativeOrAbsolute)}

                Case ResourceFileTypes.File
                    Using resourceStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Return DirectCast(XamlReader.Load(resourceStream), ResourceDictionary)
                    End Using

                Case Else
                    ' Reached for any type other than Page and File that gets past the None check
                    ' in Dictionary.
                    Throw New NotSupportedException("This ResourceFile type is not supported.")
            End Select
        End Function

#End Region

    End Class

End Namespace
