' A WPF user control that holds a file or folder path, lets the user pick one through Windows
' Forms file and folder dialogs, and opens the chosen item in Explorer. Path and InitialDirectory
' are dependency properties whose change callbacks clear values that do not exist on disk. Path is
' checked as a file or a folder according to Type. The browse handler writes Path itself and
' raises the _internalPathChange flag around that write so the callback skips the disk check.
' Title, Filter, FilterIndex and MultiSelect are copied into the dialogs, and the text-change and
' Loaded handlers keep the end of the path scrolled into view.
Imports System.Windows.Controls
Imports System.ComponentModel
Imports Talmedor.Controls.Enums
Imports System.Windows
Imports System.IO
Imports System.Windows.Threading

Namespace Controls
Partial Public Class PathBrowseControl : Inherits UserControl

#Region "Properties"

    ''' <summary>
    ''' Path binds two-way by default, so a binding receives a pick from Browse without setting
    ''' Mode, and every assigned value passes through OnPathChanged.
    ''' </summary>
    Public Shared ReadOnly PathProperty As DependencyProperty =
        DependencyProperty.Register("Path",
                                    GetType(String),
                                    GetType(PathBrowseControl),
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                  New PropertyChangedCallback(AddressOf OnPathChanged)))

    ''' <summary>
    ''' Only BrowseButton_Click sets this, around its own write to Path; while it is true,
    ''' OnPathChanged accepts the value without checking the disk. It is needed because a multi-file
    ''' selection is stored as "a; b", which is not a single existing file and would otherwise be
    ''' cleared.
    ''' </summary>
    Private _internalPathChange As Boolean = False
    Public Property Path As String
        Get
            Return CStr(GetValue(PathProperty))
        End Get
        Set(value As String)
            SetValue(PathProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "C:\", and OnInitialDirectoryChanged resets a folder that does not exist to
    ''' Nothing. Both dialogs use this value as their starting folder.
    ''' </summary>
    Public Shared ReadOnly InitialDirectoryProperty As DependencyProperty =
        DependencyProperty.Register("InitialDirectory",
                                    GetType(String),
                                    GetType(PathBrowseControl),
                                    New FrameworkPropertyMetadata("C:\",
                                                                  New PropertyChangedCallback(AddressOf OnInitialDirectoryChanged)))

    Public Property InitialDirectory As String
        Get
            Return DirectCast(GetValue(InitialDirectoryProperty), String)
        End Get
        Set(value As String)
            SetValue(InitialDirectoryProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Chooses which dialog Browse opens and whether Path is checked as a file or a folder; the
    ''' default is Directory.
    ''' </summary>
    Public Shared ReadOnly TypeProperty As DependencyProperty =
        DependencyProperty.Register("Type",
                                    GetType(PathTypes),
                                    GetType(PathBrowseControl),
                                    New FrameworkPropertyMetadata(PathTypes.Directory))

    Public Property Type As PathTypes
        Get
            Return DirectCast(GetValue(TypeProperty), PathTypes)
        End Get
        Set(value As PathTypes)
            SetValue(TypeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly GoToVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("GoToVisibility",
                                    GetType(Visibility),
                                    GetType(PathBrowseControl),
                                    New FrameworkPropertyMetadata(Visibility.Visible))

    Public Property GoToVisibility As Visibility
        Get
            Return DirectCast(GetValue(GoToVisibilityProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(GoToVisibilityProperty, value)
        End Set
    End Property

    Public Shared ReadOnly BrowseVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("BrowseVisibility",
                                    GetType(Visibility),
                                    GetType(PathBrowseControl),
                                    New FrameworkPropertyMetadata(Visibility.Visible))

    Public Property BrowseVisibility As Visibility
        Get
            Return DirectCast(GetValue(BrowseVisibilityProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(BrowseVisibilityProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TitleProperty As DependencyProperty =
        DependencyProperty.Register("Title",
                                    GetType(String),
                                    GetType(PathBrowseControl),
                                    New FrameworkPropertyMetadata("Select..."))
    Public Property Title As String
        Get
            Return DirectCast(GetValue(TitleProperty), String)
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Only the file dialog receives this; the folder dialog always returns a single folder.
    ''' </summary>
    Public Shared ReadOnly MultiSelectProperty As DependencyProperty =
        DependencyProperty.Register("MultiSelect",
                                    GetType(Boolean),
                                    GetType(PathBrowseControl),
                                    New FrameworkPropertyMetadata(True))

    Public Property MultiSelect As Boolean
        Get
            Return DirectCast(GetValue(MultiSelectProperty), Boolean)
        End Get
        Set(value As Boolean)
            SetValue(MultiSelectProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to OpenFileDialog.Filter, and FilterIndex (default 0) is passed on the same
    ''' way.
    ''' </summary>
    Public Shared ReadOnly FilterProperty As DependencyProperty =
        DependencyProperty.Register("Filter",
                                    GetType(String),
                                    GetType(PathBrowseControl),
                                    New FrameworkPropertyMetadata("All files | *.*"))
    Public Property Filter As String
        Get
            Return DirectCast(GetValue(FilterProperty), String)
        End Get
        Set(value As String)
            SetValue(FilterProperty, value)
        End Set
    End Property

    Public Shared ReadOnly FilterIndexProperty As DependencyProperty =
        DependencyProperty.Register("FilterIndex",
                                    GetType(Integer),
                                    GetType(PathBrowseControl),
                                    New FrameworkPropertyMetadata(0))

    Public Property FilterIndex As Integer
        Get
            Return DirectCast(GetValue(FilterIndexProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(FilterIndexProperty, value)
        End Set
    End Property


#End Region 'PROPERTIES

#Region "Methods"

#Region "CLR Property Changed Events"

    ''' <summary>
    ''' Null or whitespace values are kept as they are, which also ends the recursion: clearing a
    ''' bad path sets Path to Nothing, and that re-enters this callback with a value it skips. For
    ''' example, with Type = File, assigning "C:\missing.txt" when no such file exists leaves Path
    ''' as Nothing. Types other than File and Directory get no check.
    ''' </summary>
    Private Shared Sub OnPathChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim value As String = DirectCast(e.NewValue, String)
        If Not String.IsNullOrWhiteSpace(value) Then
            Dim ctrl As PathBrowseControl = DirectCast(sender, PathBrowseControl)
            If ctrl._internalPathChange = False Then
                Select Case ctrl.Type
                    Case PathTypes.File
                        If Not File.Exists(value) Then
                            ctrl.Path = Nothing
                            Return
                        End If
                    Case PathTypes.Directory
                        If Not Directory.Exists(value) Then
                            ctrl.Path = Nothing
                            Return
                        End If
                End Select
            Else
                ' The flag is cleared as soon as the internal write arrives, and the caller clears
                ' it again afterwards. That second reset covers writes that never reach this
                ' branch, such as an empty value or one equal to the current value, for which WPF
                ' raises no change callback.
                ctrl._internalPathChange = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the same pattern as OnPathChanged: a folder that does not exist becomes Nothing, and
    ''' the follow-up call with Nothing is skipped.
    ''' </summary>
    Private Shared Sub OnInitialDirectoryChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim value As String = DirectCast(e.NewValue, String)
        If Not String.IsNullOrWhiteSpace(value) Then
            Dim ctrl As PathBrowseControl = DirectCast(sender, PathBrowseControl)
            If Not Directory.Exists(value) Then
                ctrl.InitialDirectory = Nothing
            End If
        End If
    End Sub

#End Region 'CLR PROPERTY CHANGED EVENTS

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The assignment runs through OnPathChanged, so a path that does not exist is dropped at once.
    ''' The check uses whatever Type holds at this point, which is Directory unless it was already
    ''' set otherwise.
    ''' </summary>
    Public Sub New(initialPath As String)
        InitializeComponent()
        Path = initialPath
    End Sub

#End Region 'CONSTRUCTORS

#Region "Event Handlers"

    ''' <summary>
    ''' Cancel returns with Path untouched, and any other dialog result writes the selection; each
    ''' dialog is disposed on both exits.
    ''' </summary>
    Private Sub BrowseButton_Click(sender As Object, e As RoutedEventArgs) Handles BrowseButton.Click
        Select Case Type
            Case PathTypes.File
                Dim dialog As New System.Windows.Forms.OpenFileDialog With {
                    .Multiselect = MultiSelect,
                    .CheckFileExists = True,
                    .CheckPathExists = True,
                    .Title = Title,
                    .Filter = Filter,
                    .FilterIndex = FilterIndex,
                    .InitialDirectory = InitialDirectory
                }
                If dialog.ShowDialog() = Forms.DialogResult.Cancel Then
                    dialog.Dispose()
                    Return
                End If
                ' Joins the selected names with "; " between them: picking C:\a.txt and C:\b.txt
                ' gives "C:\a.txt; C:\b.txt", while a single pick gives just its name.
                Dim str As String = String.Empty
                For i As Integer = 0 To dialog.FileNames.Count - 1
                    str += dialog.FileNames(i)
                    If dialog.FileNames.Count <> 1 AndAlso i <> dialog.FileNames.Count - 1 Then
                        str += "; "
                    End If
                Next
                ' The flag is raised around the write so that OnPathChanged does not reject a
                ' joined multi-file string that is not itself an existing file.
                _internalPathChange = True
                Path = str
                _internalPathChange = False
                dialog.Dispose()
            Case PathTypes.Directory
                ' Browsing is rooted at My Computer and starts at InitialDirectory when that is
                ' set.
                Dim dialog As New System.Windows.Forms.FolderBrowserDialog With {
                    .ShowNewFolderButton = True,
                    .Description = Title,
                    .RootFolder = Environment.SpecialFolder.MyComputer,
                    .SelectedPath = InitialDirectory
                }
                If dialog.ShowDialog() = Forms.DialogResult.Cancel Then
                    dialog.Dispose()
                    Return
                End If
                _internalPathChange = True
                Path = dialog.SelectedPath
                _internalPathChange = False
                dialog.Dispose()
        End Select
    End Sub

    ''' <summary>
    ''' Does nothing when Path is empty or the item no longer exists. For a file, Explorer opens a
    ''' new window with the file selected; for a folder, it opens the folder itself.
    ''' </summary>
    Private Sub GoToButton_Click(sender As Object, e As RoutedEventArgs) Handles GoToButton.Click
        If Not String.IsNullOrWhiteSpace(Path) Then
            Select Case Type
                Case PathTypes.File
                    If Not Path.Contains(";") Then
                        If Not File.Exists(Path) Then Return
                        Process.Start("explorer.exe", "/n, /e, /select," & Path)
                    Else
                        ' A multi-file Path such as "C:\a.txt; C:\b.txt" is split on ';' and only
                        ' the first name is used, which has no leading space; later names would
                        ' keep the space left by the "; " joiner.
                        Dim paths As String() = Path.Split(";"c)
                        If Not File.Exists(paths(0)) Then Return
                        Process.Start("explorer.exe", "/n, /e, /select," & paths(0))
                    End If
                Case PathTypes.Directory
                    If Not Directory.Exists(Path) Then Return
                    Process.Start("explorer.exe", "/n, /e," & Path)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' This runs on every text change, including typing, so the caret is moved to the end each
    ''' time.
    ''' </summary>
    Private Sub PathTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles PathTextBox.TextChanged
        ' Get the right most character position
        PathTextBox.CaretIndex = PathTextBox.Text.Length
        ' Now get the rectangle for that last character
        Dim lastCharRect As Rect = PathTextBox.GetRectFromCharacterIndex(PathTextBox.CaretIndex)
        ' Scroll so that the last character is always visible
        PathTextBox.ScrollToHorizontalOffset(System.Math.Max(lastCharRect.Right, PathTextBox.CaretIndex))
    End Sub

    ''' <summary>
    ''' Applies the same end-of-text scroll once the control has loaded, keyed on Path rather than
    ''' on the text box contents.
    ''' </summary>
    Private Sub PathBrowseControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not String.IsNullOrWhiteSpace(Path) Then
            ' Get the right most character position
            PathTextBox.CaretIndex = PathTextBox.Text.Length
            ' Now get the rectangle for that last character
            Dim lastCharRect As Rect = PathTextBox.GetRectFromCharacterIndex(PathTextBox.CaretIndex)
            ' Scroll so that the last character is always visible
            PathTextBox.ScrollToHorizontalOffset(System.Math.Max(lastCharRect.Right, PathTextBox.CaretIndex))
        End If
    End Sub

#End Region 'EVENT HANDLERS

#End Region 'METHODS

End Class
End Namespace
