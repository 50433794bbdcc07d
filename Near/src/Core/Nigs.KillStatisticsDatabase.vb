' Stores and prunes per-system kill and jump statistics for the Nigs class in a SQL Server
' database through RecordKeepingContext. StoreRecords writes a new batch of kill statistics only
' when its first entry is newer than the latest stored one, and it keeps _taskInProgress set while
' it runs. CleanupKillStatisticsDb deletes database rows older than the user's retention setting,
' then trims the same age range from the in-memory _systemStatistics collections. Both methods
' refuse to work while _nigsStatus reads "Offline" or "Initializing". Both log their outcome with
' the elapsed time and report success as a Boolean instead of throwing.
Imports System.Data.Common
Imports System.Data.Entity
Imports System.Data.Entity.SqlServer
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows.Threading
Imports Near.Core.Databases
Imports Near.Mapping
Imports Near.Models
Imports Near.Models.TacticalMap
Imports Talmedor.Util
Imports Exceptionless
Imports Newtonsoft.Json
Imports Near.ESI

Namespace Core
    Partial Public Class Nigs
        Inherits NotifyPropertyChangedExtObject

#Region "Records Storage"
        ''' <summary>
        ''' Returns True only when the batch was saved; a null or empty list, an unavailable
        ''' service, a batch no newer than the stored data, or any exception gives False.
        ''' </summary>
        Public Function StoreRecords(records As List(Of TacticalSystemStatisticsKills)) As Boolean
            Try
                If records Is Nothing OrElse records.Count = 0 Then Return False

                If _nigsStatus = "Offline" Then
                    Log($"Failed to store kill information: N.I.S. is offline")
                    Return False

                ElseIf _nigsStatus = "Initializing" Then
                    Log($"Failed to store kill information: N.I.S. is initializing")
                    Return False
                End If

                ' Marks work as running; the Finally block clears it on every exit path, including
                ' the early returns and the exception path.
                _taskInProgress = True

                Using ctx As New RecordKeepingContext(DatabaseHelper.CreateConnection, True)
                    Dim PerformanceTimer As New Stopwatch
                    PerformanceTimer.Start()

                    Dim firstDataTime As Date = records(0).DataTime
                    ' On an empty table the Nothing result becomes the default Date, so any real
                    ' timestamp in the batch passes the check below.
                    Dim lastOldDataTime As Date = If(ctx.SystemStatsKills.OrderByDescending(Function(a) a.DataTime).FirstOrDefault?.DataTime, Nothing)

                    ' The batch is treated as one snapshot dated by its first entry: if the newest
                    ' stored row is 12:00 and the batch starts at 12:00 or earlier, nothing is
                    ' written.
                    If firstDataTime <= lastOldDataTime Then
                        Log($"Database already contains kill information: {PerformanceTimer.ElapsedMilliseconds}ms.")
                        Return False
                    End If

                    Dim itemsExisting As Integer = 0
                    Dim itemsAdded As Integer = 0

                    For Each SystemStats In records
                        ' Duplicates are matched on system id plus data time; a Nothing result is
                        ' counted as already present, anything else as newly added.
                        If ctx.SystemStatsKills.AddIfNotExists(SystemStats, Function(a) a.SystemId = SystemStats.SystemId AndAlso a.DataTime = SystemStats.DataTime) Is Nothing Then
                            itemsExisting += 1
                        Else
                            itemsAdded += 1
                        End If
                    Next

                    ' A single save commits every addition from the loop at once, after all
                    ' duplicates have been checked.
                    ctx.SaveChanges()
                    Log($"Stored kill information (new: {itemsAdded} - existing: {itemsExisting} - total: {records.Count}) in: {PerformanceTimer.ElapsedMilliseconds} ms")
                    Return True
                End Using
            Catch ex As Exception
                Log($"Database failed to store kill information: {ex.Message}")
                Return False
            Finally
                _taskInProgress = False
            End Try
        End Function
#End Region

#Region "Database Cleanup"
        Private Function CleanupKillStatisticsDb() As Boolean
            ' StatisticsRetention is read as hours, so a setting of 168 gives a seven-day window.
            Dim retention As TimeSpan = TimeSpan.FromHours(_userSettings.StatisticsRetention)

            Try
                ' Waits for the service to come online for up to three checks 500 ms apart, which
                ' blocks the calling thread for about 1.5 seconds in the worst case; an online
                ' status leaves the loop on the first pass.
                Dim retriesRemaining As UInteger = 3
                Dim nisOnline As Boolean = False

                Do
                    If _nigsStatus = "Offline" Then
                        Log($"Failed to cleanup statistics from db: N.I.S. is offline")
                        retriesRemaining += -1
                        Thread.Sleep(500)
                    ElseIf _nigsStatus = "Initializing" Then
                        Log($"Failed to cleanup statistics from db: N.I.S. is initializing")
                        retriesRemaining += -1
                        Thread.Sleep(500)
                    Else
                        retriesRemaining = 0
                        nisOnline = True
                    End If
                Loop While retriesRemaining <> 0

                ' Returns False without touching any data when all three checks saw the service
                ' unavailable.
                If nisOnline = False Then Return False

                Using ctx As New RecordKeepingContext(DatabaseHelper.CreateConnection, True)
                    Dim PerformanceTimer As New Stopwatch
                    PerformanceTimer.Start()

                    Dim kills As IQueryable(Of TacticalSystemStatisticsKills)
                    ' A retention of zero hours or less turns database pruning off.
                    If retention.TotalDays > 0 Then
                        ' Rows with no time are always removed. With 24 hours, rows more than 1440
                        ' minutes old are removed.
                        kills = ctx.SystemStatsKills.RemoveRange(From c In ctx.SystemStatsKills Where c.DataTime = Nothing OrElse SqlFunctions.DateDiff("minute", c.DataTime, Date.Now) > retention.TotalMinutes)
                    Else
                        kills = New List(Of TacticalSystemStatisticsKills)().AsQueryable()
                    End If

                    ' Changes are saved only when rows were marked for removal.
                    If kills.Count = 0 Then
                        Log($"No kill statistics fall outside {retention.TotalDays} day(s) in db: {PerformanceTimer.ElapsedMilliseconds} ms")
                    Else
                        Log($"Removed {kills.Count} kill statistics that fall outside {retention.TotalDays} day(s) in db: {PerformanceTimer.ElapsedMilliseconds} ms")
                        ctx.SaveChanges()
                    End If

                    PerformanceTimer.Restart()

                    Dim jumps As IQueryable(Of TacticalSystemStatisticsJumps)
                    If retention.TotalDays > 0 Then
                        ' Jump rows follow the same retention rule and zero-retention behaviour as
                        ' the kill rows above.
                        jumps = ctx.SystemStatsJumps.RemoveRange(From c In ctx.SystemStatsJumps Where c.DataTime = Nothing OrElse SqlFunctions.DateDiff("minute", c.DataTime, Date.Now) > retention.TotalMinutes)
                    Else
                        jumps = New List(Of TacticalSystemStatisticsJumps)().AsQueryable()
                    End If

                    If jumps.Count = 0 Then
                        Log($"No jump statistics fall outside {retention.TotalDays} day(s) in db: {PerformanceTimer.ElapsedMilliseconds} ms")
                    Else
                        Log($"Removed {jumps.Count} jump statistics that fall outside {retention.TotalDays} day(s) in db: {PerformanceTimer.ElapsedMilliseconds} ms")
                        ctx.SaveChanges()
                    End If

                    ' After the database pass, the in-memory per-system statistics are pruned with
                    ' the same retention window.
                    For Each systemStatistic As TacticalSystemStatisticsFull In _systemStatistics
                        Dim expiredKills As New List(Of TacticalSystemStatisticsKills)

                        For Each killStatistic As TacticalSystemStatisticsKills In systemStatistic.Kills
                            ' The cutoff here is the retention period before now; zero or less keeps everything.
                            If retention.TotalDays > 0 AndAlso killStatistic.DataTime < (Date.Now - retention) Then
                                expiredKills.Add(killStatistic)
                            End If
                        Next
                        ' Expired entries are removed in a second loop because removing from Kills
                        ' while enumerating it would invalidate the enumerator.
                        For Each killStatistic As TacticalSystemStatisticsKills In expiredKills
                            systemStatistic.Kills.Remove(killStatistic)
                        Next

                        Dim expiredJumps As New List(Of TacticalSystemStatisticsJumps)
                        For Each jumpStatistic In systemStatistic.Jumps
                            If retention.TotalDays > 0 AndAlso jumpStatistic.DataTime < (Date.Now - retention) Then
                                expiredJumps.Add(jumpStatistic)
                            End If
                        Next
                        For Each jumpStatistic In expiredJumps
                            systemStatistic.Jumps.Remove(jumpStatistic)
                        Next
                    Next

                    ' Returns True even when retention is zero or less and nothing was removed.
                    Return True
                End Using
            Catch ex As Exception
                ' Any exception, from the database or from the in-memory pruning, logs its message
                ' and returns False; deletions saved before the failure are kept.
                Log($"Database failed to cleanup statistics in db: {ex.Message}")
                Return False
            End Try
        End Function
#End Region

    End Class

End Namespace
