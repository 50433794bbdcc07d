' Wraps a file path string and derives the name, extension and parent folder from it by string
' search, without touching the disk; only Exists, ParentDirectoryExists, CreateParentDirectory,
' BrowseTo and Delete reach the file system. Every member reads the single _FullPath field, so
' setting FullPath changes all derived values at once. CompareTo orders paths with a culture
' comparison that ignores case, while the = operator uses plain VB string equality.
Namespace FileSystem
  <Serializable>
  Public Class FileInformation
    Implements IComparable(Of FileInformation)

        ' ReSharper disable FieldCanBeMadeReadOnly.Global
    ' ReSharper disable InconsistentNaming
    Protected _FullPath As String

    #Region "Unterklasse"


    #End Region

    #Region "Public Methods"

    Public Function CompareTo(objToCompareTo As FileInformation) As Integer _
    Implements IComparable(Of FileInformation).CompareTo

      ' A Nothing argument throws instead of sorting first, so collections sorted through this
      ' comparison must hold no Nothing entries.
      If objToCompareTo Is Nothing Then Throw New NullReferenceException(
        "Object is not set to an instance of FileInformation.")
      ' String.Compare places a Nothing path before any non-null path.
      Return String.Compare(_FullPath, objToCompareTo.FullPath, StringComparison.CurrentCultureIgnoreCase)
    End Function

    Public Property FullPath As String
      Get
        Return _FullPath
      End Get
      Set(value As String)
        ' VB string equality treats Nothing and an empty string as equal, so switching between
        ' them leaves the field unchanged.
        If _FullPath = value Then Return
        _FullPath = value
      End Set
    End Property

    Public ReadOnly Property Name As String
      Get
        ' A dot counts only if it lies after the last separator: for C:\dir.v2\readme the dot at 6
        ' precedes the separator at 9, so Name is readme; with neither dot nor separator both
        ' indexes are -1 and the whole path is returned.
        If String.IsNullOrWhiteSpace(_FullPath) Then
          Return String.Empty
        ElseIf _FullPath.LastIndexOf(".", StringComparison.Ordinal) <= System.Math.Max(_FullPath.LastIndexOf("\", StringComparison.Ordinal), _FullPath.LastIndexOf("/", StringComparison.Ordinal)) Then
          ' No dot in the file name: the whole last segment is the name.
          Return _FullPath.Substring(System.Math.Max(_FullPath.LastIndexOf("\", StringComparison.Ordinal), _FullPath.LastIndexOf("/", StringComparison.Ordinal)) + 1)
        ElseIf _FullPath.Contains("\") Then
          ' Cuts between the last backslash and the last dot: C:\a\file.tar.gz gives file.tar.
          Return _FullPath.Substring(_FullPath.LastIndexOf("\", StringComparison.Ordinal) + 1, _FullPath.LastIndexOf(".", StringComparison.Ordinal) - _FullPath.LastIndexOf("\", StringComparison.Ordinal) - 1)
        ElseIf _FullPath.Contains("/") Then
          Return _FullPath.Substring(_FullPath.LastIndexOf("/", StringComparison.Ordinal) + 1, _FullPath.LastIndexOf(".", StringComparison.Ordinal) - _FullPath.LastIndexOf("/", StringComparison.Ordinal) - 1)
        Else
          ' No separator at all: notes.txt gives notes, and .gitignore gives an empty name.
          Return _FullPath.Substring(0, _FullPath.LastIndexOf(".", StringComparison.Ordinal))
        End If
      End Get
    End Property

    Public ReadOnly Property NameAndExtension As String
      Get
        Return $"{Name}{Extension}"
      End Get
    End Property

    Public ReadOnly Property Extension As String
      Get
        If String.IsNullOrWhiteSpace(_FullPath) Then
          Return String.Empty
        ElseIf _FullPath.LastIndexOf(".", StringComparison.Ordinal) <= System.Math.Max(_FullPath.LastIndexOf("\", StringComparison.Ordinal), _FullPath.LastIndexOf("/", StringComparison.Ordinal)) Then
          ' No dot in the file name: no extension.
          Return String.Empty
        Else
          ' Keeps the dot: C:\a\file.tar.gz gives .gz, so Name plus Extension rebuilds
          ' file.tar.gz.
          Return _FullPath.Substring(_FullPath.LastIndexOf(".", StringComparison.Ordinal), _FullPath.Length - _FullPath.LastIndexOf(".", StringComparison.Ordinal))
        End If
      End Get
    End Property

    Public ReadOnly Property Exists As Boolean
      Get
        If String.IsNullOrWhiteSpace(_FullPath) Then Return False

        ' Returns False for directories as well, since File.Exists only reports files.
        Return IO.File.Exists(_FullPath)
      End Get
    End Property

    Public ReadOnly Property ParentDirectoryName As String
      Get
        If String.IsNullOrWhiteSpace(_FullPath) Then Return String.Empty

        Dim tmpArr() As String
        If _FullPath.Contains("\") Then
          tmpArr = _FullPath.Split("\"c)
        ElseIf _FullPath.Contains("/") Then
          tmpArr = _FullPath.Split("/"c)
        Else
          Return String.Empty
        End If

        If Not tmpArr.Count > 2 Then Return String.Empty
        Return tmpArr(tmpArr.Count - 2)
      End Get
    End Property

    Public ReadOnly Property ParentDirectoryExists As Boolean
      Get
        ' FileInfo rejects a Nothing or empty path with an exception, unlike the members above,
        ' which check for blank paths first.
        Return (New IO.FileInfo(FullPath)).Directory.Exists
      End Get
    End Property

    Public Sub New()
      ' Nichts tun
    End Sub

    Public Sub New(fullPath As String)
      _FullPath = fullPath
    End Sub

    Public Shared Operator =(a As FileInformation, b As FileInformation) As Boolean
      If a Is Nothing AndAlso b Is Nothing Then Return True
      ' And binds tighter than OrElse, so this is true when exactly one side is Nothing;
      ' a.FullPath below is then reached only with both sides set.
      If a Is Nothing And b IsNot Nothing OrElse a IsNot Nothing And b Is Nothing Then Return False
      If a.FullPath = b.FullPath Then
        Return True
      Else
        Return False
      End If
    End Operator

    Public Shared Operator <>(a As FileInformation, b As FileInformation) As Boolean
      Return Not a = b
    End Operator

    Public Sub CreateParentDirectory()
      If Not ParentDirectoryExists AndAlso Not String.IsNullOrWhiteSpace(FullPath) Then
        ' DirectoryInfo.Create also creates any missing higher levels of the path.
        Dim fileInf = New IO.FileInfo(FullPath)
        fileInf.Directory.Create()
      End If
    End Sub

    Public Sub BrowseTo()
      If Exists Then
        ' Opens a new Explorer window with the file selected.
        Process.Start("explorer.exe", "/n, /e, /select," + _FullPath)
      End If
    End Sub

    Public Sub Delete()
      ' The check also keeps blank paths away from File.Delete, which throws on an empty path.
      If Exists Then
        IO.File.Delete(_FullPath)
      End If
    End Sub

    ' Textengine...
    Public Overrides Function ToString() As String
      ' Returns the name without extension, so readme.txt displays as readme.
      Return Name
    End Function

    #End Region

        ' ReSharper restore FieldCanBeMadeReadOnly.Global
        ' ReSharper restore InconsistentNaming

    End Class
End Namespace
