' Wraps one directory path and answers questions about it from the live file system: existence,
' name, parent and drive, plus creating, deleting and showing it in Explorer. _FullPath is the
' only state, and every other member recomputes from it on each call, so answers follow later disk
' changes. Name and DriveInfo check Exists first, while ParentDirectoryName works on the text
' alone. The = operator compares FullPath strings, while CompareTo orders them ignoring case.
Namespace FileSystem
<Serializable>
Public Class DirectoryInformation
  Implements ICloneable, IComparable(Of DirectoryInformation)

#Region " Fields "

  Protected _FullPath As String

#End Region

#Region " Public Interface "

#Region " Methods "

  ''' <summary>
  ''' One trailing backslash is trimmed, so "C:\Temp\" becomes "C:\Temp". A drive root such as "C:\"
  ''' keeps its backslash, because "C:" alone would name the drive's current directory instead.
  ''' </summary>
  Public Sub New(fullPath As String)
    If fullPath.EndsWith("\") AndAlso Not fullPath.EndsWith(":\") Then
      _FullPath = fullPath.Remove(fullPath.Length - 1, 1)
    Else
      _FullPath = fullPath
    End If
  End Sub

  Public Sub CreateParentDirectory()
    If String.IsNullOrWhiteSpace(FullPath) Then Return
    If Not ParentDirectoryExists Then
      Dim info = New IO.DirectoryInfo(FullPath)

      info.Parent.Create()
    End If
  End Sub

  Public Sub CreateDirectory()
    If Not Exists Then
      If String.IsNullOrWhiteSpace(FullPath) Then Return
      Dim info = New IO.DirectoryInfo(FullPath)

      info.Create()
    End If
  End Sub

  ''' <summary>
  ''' The /select switch opens a new Explorer window at the parent folder with this directory
  ''' highlighted.
  ''' </summary>
  Public Sub BrowseTo()
    If Exists Then
      Diagnostics.Process.Start("explorer.exe", "/n, /e, /select," + _FullPath)
    End If
  End Sub

  ''' <summary>
  ''' Directory.Delete without the recursive flag removes only an empty directory and throws
  ''' IOException otherwise.
  ''' </summary>
  Public Sub Delete()
    If Exists Then
      IO.Directory.Delete(_FullPath)
    End If
  End Sub

  ''' <summary>
  ''' Clones a directory node.
  ''' </summary>
  Public Function Clone() As Object Implements ICloneable.Clone
    Return New DirectoryInformation(_FullPath)
  End Function

  Public Overrides Function ToString() As String
    Return _FullPath
  End Function

#End Region

#Region " Properties "

  Public ReadOnly Property DriveInfo As IO.DriveInfo
    Get
      If Exists Then Return New IO.DriveInfo(_FullPath)
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Unlike the constructor, the setter stores the value as given, so a trailing backslash is kept.
  ''' </summary>
  Public Property FullPath As String
    Get
      Return _FullPath
    End Get
    Set(value As String)
      If Not _FullPath = value Then
        _FullPath = value
      End If
    End Set
  End Property

  Public ReadOnly Property Name As String
    Get
      If Not Exists Then Return String.Empty

      If _FullPath.Contains("\") Then
        ' For "C:\Temp\Logs" this returns "Logs", the text after the last backslash. Backslash is
        ' tried before forward slash, and a path with neither drops everything from its last dot.
        Return _FullPath.Substring(_FullPath.LastIndexOf("\", StringComparison.Ordinal) + 1, (_FullPath.Length - _FullPath.LastIndexOf("\", StringComparison.Ordinal)) - 1)
      ElseIf _FullPath.Contains("/") Then
        Return _FullPath.Substring(_FullPath.LastIndexOf("/", StringComparison.Ordinal) + 1, (_FullPath.Length - _FullPath.LastIndexOf("/", StringComparison.Ordinal)) - 1)
      Else
        Dim dotIndex = _FullPath.LastIndexOf(".", StringComparison.Ordinal)
        If dotIndex < 0 Then Return _FullPath
        Return _FullPath.Substring(0, dotIndex)
      End If
    End Get
  End Property

  Public ReadOnly Property Exists As Boolean
    Get
      If String.IsNullOrWhiteSpace(_FullPath) Then Return False
      Return IO.Directory.Exists(_FullPath)
    End Get
  End Property

  Public ReadOnly Property ParentDirectoryName As String
    Get
      If String.IsNullOrWhiteSpace(_FullPath) Then Return String.Empty
      Dim splitArray As String()
      If _FullPath.Contains("\") Then
        splitArray = _FullPath.Split("\"c)
      ElseIf _FullPath.Contains("/") Then
        splitArray = _FullPath.Split("/"c)
      Else
        Return String.Empty
      End If

      ' Splitting "C:\Temp\Logs" gives three parts and returns "Temp". Splitting "C:\Temp" or
      ' "C:\" gives only two, so the result is empty.
      If splitArray.Count() <= 2 Then Return String.Empty
      Return splitArray(splitArray.Count() - 2)
    End Get
  End Property

  Public ReadOnly Property ParentDirectoryExists As Boolean
    Get
      Dim info = New IO.FileInfo(FullPath)
      Return info.Directory.Exists
    End Get
  End Property

#End Region

#Region " Operators "

  Public Shared Operator =(a As DirectoryInformation, b As DirectoryInformation) As Boolean
    If a Is Nothing AndAlso b Is Nothing Then Return True
    If (a Is Nothing And Not b Is Nothing) OrElse (Not a Is Nothing And b Is Nothing) Then Return False
    If a.FullPath = b.FullPath Then Return True
    Return False
  End Operator

  Public Shared Operator <>(a As DirectoryInformation, b As DirectoryInformation) As Boolean
    Return Not a = b
  End Operator

#End Region

#End Region

#Region " IComparable(Of DirectoryInformation) Implementation "

  Public Function CompareTo(objToCompareTo As DirectoryInformation) As Integer Implements IComparable(Of DirectoryInformation).CompareTo
    If objToCompareTo Is Nothing Then
      Throw New NullReferenceException("Object is not set to an instance of DirectoryInformation.")
    End If

    Return String.Compare(_FullPath, objToCompareTo.FullPath, StringComparison.CurrentCultureIgnoreCase)
  End Function

#End Region

End Class
End Namespace
