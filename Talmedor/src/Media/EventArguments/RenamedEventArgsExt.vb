' Two wrappers, each pairing a file system event's arguments with a watched-directory string so
' handlers can see both together. Both are read-only after construction.
Imports System.IO

Namespace Media.EventArguments
''' <summary>
''' Holds created, changed or deleted event arguments.
''' </summary>
Public Class FileSystemEventArgsExt
    Private ReadOnly _source As FileSystemEventArgs
    Public ReadOnly Property Source As FileSystemEventArgs
        Get
            Return _source
        End Get
    End Property
    Private ReadOnly _watchedDirectory As String
    Public ReadOnly Property WatchedDirectory As String
        Get
            Return _watchedDirectory
        End Get
    End Property
    Public Sub New(ByVal fileSystemEventArgs As FileSystemEventArgs, ByVal watchedDir As String)
        _source = fileSystemEventArgs
        _watchedDirectory = watchedDir
    End Sub
End Class
''' <summary>
''' A separate class for rename events; it does not derive from FileSystemEventArgsExt, so handlers
''' must take the two apart.
''' </summary>
Public Class RenamedEventArgsExt
    Private ReadOnly _source As RenamedEventArgs
    Public ReadOnly Property Source As RenamedEventArgs
        Get
            Return _source
        End Get
    End Property
    Private ReadOnly _watchedDirectory As String
    Public ReadOnly Property WatchedDirectory As String
        Get
            Return _watchedDirectory
        End Get
    End Property
    Public Sub New(ByVal renamedEventArgs As RenamedEventArgs, ByVal watchedDir As String)
        _source = renamedEventArgs
        _watchedDirectory = watchedDir
    End Sub
End Class
End Namespace
