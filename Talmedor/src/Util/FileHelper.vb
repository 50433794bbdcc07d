Imports System.IO

Namespace Util
    ''' <summary>
    ''' Helpers for files on disk.
    ''' </summary>
    Public NotInheritable Class FileHelper

        ''' <summary>
        ''' The paths of all files matching <paramref name="pattern"/> in <paramref name="path"/> and its subdirectories.
        ''' </summary>
        Public Shared Function GetFilesRecursive(path As String, pattern As String) As IEnumerable(Of String)
            Return Directory.EnumerateFiles(path, pattern, SearchOption.AllDirectories)
        End Function

    End Class
End Namespace
