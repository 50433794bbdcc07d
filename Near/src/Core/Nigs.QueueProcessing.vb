' Drains a queue of pending work one item per timer tick: each tick takes at most one task from
' the concurrent queue and passes it to the asynchronous routine for its task kind. Each task
' carries its payload in Target and, for some kinds, extra values in Arguments. These are cast to
' the types the chosen routine expects. Ticks do nothing while a name validation, a clipboard name
' validation or another task is flagged as in progress.
Imports System.Collections.Concurrent
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Windows.Threading
Imports System.Windows
Imports Exceptionless
Imports Near.Core.Util
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.ESI
Imports Near.ESI.Model
Imports Near.Models.NEWS
Imports Near.Models.TacticalMap
Imports Near.Properties
Imports Near.Resources
Imports Talmedor
Imports Talmedor.Util
Imports Talmedor.Util.EventArguments
Namespace Core
Partial Public Class Nigs
    Inherits NotifyPropertyChangedExtObject

#Region "Fields"

    'ESI requeries are handled here. 
    Private Async Sub _queueProcessTimer_Tick(sender As Object, e As EventArgs) Handles _queueProcessTimer.Tick
        ' Because the handler is Async Sub, the timer does not wait for it, so a later tick can
        ' run while an earlier task is still awaiting; in the shown code only the in-progress
        ' flags below keep ticks from overlapping work.
        Dim nTask As NigsTask = Nothing
        ' OrElse short-circuits, so TryDequeue runs only when no flag is set; a busy tick
        ' therefore leaves the queue untouched instead of removing a task it cannot run. An empty
        ' queue also returns here.
        If _nameValidationInProgress OrElse _nameValidationClipboardInProgress OrElse _taskInProgress OrElse _taskQueue.TryDequeue(nTask) = False Then
            Return
        End If

        ' A kind with no matching Case has already been dequeued, so it is dropped without
        ' running.
        Select Case nTask.Task
            Case NigsTasks.RetrieveGeneralInfo
                ' Only general-info retrievals record the task being processed in
                ' _currentRetrievalTask.
                _currentRetrievalTask = nTask
                Await RetrieveGeneralInfoAsync(CType(nTask.Target, NigsCharacter), CType(nTask.Arguments(0), Boolean))
            Case NigsTasks.UpdateCharacter
                Await UpdateCharacterAsync(CType(nTask.Target, NigsCharacter))
            Case NigsTasks.StoreCharacter
                Await StoreCharacterAsync(CType(nTask.Target, NigsCharacter))
            Case NigsTasks.UpdateLastKnownLocation
                Await UpdateLastKnownLocationAsync(CType(nTask.Target, Intel))
            Case NigsTasks.UpdateLastKnownShip
                Await UpdateLastKnownShipAsync(CType(nTask.Target, ReceivedShipUpdateEventArgs))
            Case NigsTasks.SearchCharacter
                ' This call has no Await, so the tick does not wait on any task it returns.
                SearchCharacterInternal(CType(nTask.Target, String), True)
            Case NigsTasks.AddKnownName
                Await AddKnownNameAsync(CType(nTask.Target, String), False)
            Case NigsTasks.QueryLastActivity
                Await LastActivityQueryAsync(CType(nTask.Target, String), False)
            Case NigsTasks.UpdateShipsInCurrentSession
                Await UpdateShipsInCurrentSessionAsync(CType(nTask.Target, ReceivedShipUpdateEventArgs))
            Case NigsTasks.UpdateLocationsInCurrentSession
                Await UpdateLocationsInCurrentSessionAsync(CType(nTask.Target, NisLocationsUpdate))
            Case NigsTasks.StoreStatsKills
                Await StoreSystemKillStatisticsAsync(CType(nTask.Arguments(0), List(Of TacticalSystemStatisticsKills)))
            Case NigsTasks.StoreStatsJumps
                Await StoreSystemJumpStatisticsAsync(CType(nTask.Arguments(0), List(Of TacticalSystemStatisticsJumps)))
            Case NigsTasks.RetrieveStats
                ' Arguments(0) and Arguments(1) are both read as Booleans, so a RetrieveStats task
                ' must carry at least two arguments.
                Await RetrieveSystemStatisticsAsync(CType(nTask.Arguments(0), Boolean), CType(nTask.Arguments(1), Boolean))
            Case NigsTasks.CleanStats
                Await CleanupSystemStatisticsAsync()
            Case NigsTasks.QueryEsiKills
                Await RequeryKillStatisticsAsync()
            Case NigsTasks.QueryEsiJumps
                Await RequeryJumpStatisticsAsync()
            Case NigsTasks.ValidateNameClipboard
                Await ValidateNamesClipboardAsync(CType(nTask.Target, String()))
            Case NigsTasks.ValidateName
                ' The second argument is always True here, while the third comes from the task's
                ' Arguments(0).
                Await ValidateNamesAsync(CType(nTask.Target, Intel), True, CType(nTask.Arguments(0), Boolean))
        End Select
    End Sub

#End Region
#Region "Properties"
#End Region
End Class
End Namespace
