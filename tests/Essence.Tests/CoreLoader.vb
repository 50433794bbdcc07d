Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports Essence.Core

''' <summary>
''' Creates a DataCore on a thread with a dispatcher-like SynchronizationContext, as Near does on
''' its UI thread, and runs that context until the load completes.
''' </summary>
Public Class CoreLoader
    Inherits SynchronizationContext

    Private ReadOnly _queue As New BlockingCollection(Of Tuple(Of SendOrPostCallback, Object))

    Public Shared ReadOnly DataDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data")

    Public Property Core As DataCore
    Public Property Completed As ModifyDataCoreCompleteEventArgs
    Public Property CompletedOnThread As Integer
    Public Property CreatingThread As Integer

    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        _queue.Add(Tuple.Create(d, state))
    End Sub

    ''' <summary>
    ''' Runs create with this context set and pumps posted work until ModifyDataCoreComplete; an
    ''' exception of the background load comes out of here.
    ''' </summary>
    Public Shared Function Load(create As Func(Of DataCore)) As CoreLoader
        Dim loader As New CoreLoader
        Dim previous = SynchronizationContext.Current
        SynchronizationContext.SetSynchronizationContext(loader)
        Try
            loader.CreatingThread = Thread.CurrentThread.ManagedThreadId
            Dim deadline = Date.UtcNow.AddSeconds(60)
            ' When both background steps finish before their Await, the load completes inside
            ' create and raises ModifyDataCoreComplete before the handler is attached: load again.
            Do
                If Date.UtcNow > deadline Then Throw New TimeoutException("The data core did not complete.")
                loader.Core = create()
                AddHandler loader.Core.ModifyDataCoreComplete,
                    Sub(sender, e)
                        loader.Completed = e
                        loader.CompletedOnThread = Thread.CurrentThread.ManagedThreadId
                    End Sub
            Loop Until loader.Core.ModificationInProgress
            Dim item As Tuple(Of SendOrPostCallback, Object) = Nothing
            While loader.Completed Is Nothing
                If Date.UtcNow > deadline Then Throw New TimeoutException("The data core did not complete.")
                If loader._queue.TryTake(item, 100) Then item.Item1.Invoke(item.Item2)
            End While
        Finally
            SynchronizationContext.SetSynchronizationContext(previous)
        End Try
        Return loader
    End Function
End Class
