' Contract for watching a root directory, filtered by an observable list of file types. StartWatch
' and StopWatch begin and end watching; CcdHandler takes FileSystemEventArgsExt events and
' RenamedHandler takes RenamedEventArgsExt events.
Imports System.Collections.ObjectModel
Imports Talmedor.Media.EventArguments

Namespace FileSystem.Interfaces
    Public Interface IFileSysWatcher

#Region "Properties"

        Property Root() As String
        Property FileTypes() As ObservableCollection(Of String)

#End Region

#Region "Methods"

        Sub CcdHandler(ByVal sender As Object, ByVal e As FileSystemEventArgsExt)
        Sub RenamedHandler(ByVal sender As Object, ByVal e As RenamedEventArgsExt)
        Sub StartWatch()
        Sub StopWatch()

#End Region

    End Interface
End Namespace
