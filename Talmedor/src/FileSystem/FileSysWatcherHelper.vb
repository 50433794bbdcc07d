Namespace FileSystem
Public Class FileSysWatcherHelper

#Region " Public Methods "

  ''' <summary>
  ''' The directory check comes first. A path that no longer exists, such as a deleted file, returns
  ''' Unknown.
  ''' </summary>
  Public Shared Function DeterminePathType(changedPath As String, watchedFileTypes As List(Of String)) As Enums.PathTypes
    If IO.Directory.Exists(changedPath) Then Return Enums.PathTypes.Directory ' Path is a directory.
    If IO.File.Exists(changedPath) Then
      ' Path is a file.
      Dim info = New IO.FileInfo(changedPath)

      For Each _entry In watchedFileTypes
        If _entry = "*.*" Then Return Enums.PathTypes.FileMatch ' All file types, no need for further checking.

        ' Extension includes the dot, so ".txt" matches "*.txt". The match is a case-insensitive
        ' comparison of the whole entry. A file without an extension has an empty Extension, which
        ' matches only the entry "*".
        If String.Equals(_entry, "*" & info.Extension, StringComparison.OrdinalIgnoreCase) Then Return Enums.PathTypes.FileMatch
      Next
      Return Enums.PathTypes.FileNotMatch
    End If
    Return Enums.PathTypes.Unknown ' Could not determine the file type.
  End Function

  ''' <summary>
  ''' This does not check that the path exists, so it also works for deleted files.
  ''' </summary>
  Public Shared Function IsFileTypeWatched(changedPath As String, watchedFileTypes As List(Of String)) As Boolean
    Dim info = New IO.FileInfo(changedPath)

    For Each _entry In watchedFileTypes
      If _entry = "*.*" Then Return True ' All file types, no need for further checking.
      If String.Equals(_entry, "*" & info.Extension, StringComparison.OrdinalIgnoreCase) Then
        Return True
      End If
    Next
    Return False
  End Function

#End Region

End Class
End Namespace
