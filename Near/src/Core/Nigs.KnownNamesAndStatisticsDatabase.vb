Imports System.Data.Entity
Imports System.Data.Entity.SqlServer
Imports System.Threading
Imports Near.Core.Databases
Imports Near.Core.Entities.NigsEntities
Imports Near.Models.TacticalMap

Namespace Core
Partial Public Class Nigs
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject


    ''' <summary>
    ''' Returns characters from the database whose last known location falls inside the given
    ''' window, or every character when the window is zero or negative. It first waits for the store
    ''' to leave the Offline or Initializing state and returns an empty list if it never does. Any
    ''' exception is logged and yields whatever was collected before it, so callers always get a
    ''' list, never Nothing.
    ''' </summary>
    Public Function GetKnownNamesAsNisCharacters(olderThanDays As TimeSpan) As List(Of NigsCharacter)

        Dim nisOnline As Boolean
        Dim knownCharacters As New List(Of NigsCharacter)

        Try
            ' Three status checks at most, each failed one followed by a 500 ms pause, so a store
            ' that stays Offline costs about 1.5 s before the empty return. Any other status,
            ' including an unset one, counts as online.
            Dim retries As UInteger = 3
            Do
                Select Case _nigsStatus
                    Case "Offline"
                        Log($"Failed to retrieve known names from db: N.I.S. is offline")
                        retries = CUInt(retries - 1)
                        Thread.Sleep(500)
                    Case "Initializing"
                        Log($"Failed to retrieve known names from db: N.I.S. is initializing")
                        retries = CUInt(retries - 1)
                        Thread.Sleep(500)
                    Case Else
                        retries = 0
                        nisOnline = True
                End Select
            Loop While retries <> 0

            If nisOnline = False Then
                Return knownCharacters
            End If

            Using db As New RecordKeepingContext(Databases.DatabaseHelper.CreateConnection, True)
                Dim stopwatch As Stopwatch = New Stopwatch
                stopwatch.Start()

                Dim query As IQueryable(Of NigsCharacter)
                ' The window in minutes is widened by the local clock's offset from UTC. For
                ' example, at UTC+2 with a seven-day span, 120 + 10080 gives 10200 minutes. West
                ' of UTC the offset is negative and the window shrinks.
                Dim difference As Double = (DateTime.Now - DateTime.UtcNow).TotalMinutes + olderThanDays.TotalMinutes

                Log($"Minutes difference: {difference}")

                If olderThanDays.TotalDays > 0 Then
                    query =
                    (From c In db.Characters
                     Where
                     ' Characters with no recorded location date are left out of the windowed
                     ' query. The unfiltered branch below keeps them.
                     c.LastKnownLocationDate IsNot Nothing AndAlso
                     SqlFunctions.DateDiff("minute", c.LastKnownLocationDate, Date.Now) < difference).AsNoTracking

                Else
                    query =
                    (From c In db.Characters
                     Where True).AsNoTracking

                End If

                ' Count runs a separate database query here and again in the log below, and the
                ' For Each runs a third query that fetches the rows. The logged time covers only
                ' the first count.
                If query.Count = 0 Then
                    Log($"No known names within {olderThanDays.TotalDays} day(s) in db: {stopwatch.ElapsedMilliseconds} ms")
                    Return knownCharacters
                End If

                Log($"Found {query.Count} known names within {olderThanDays.TotalDays} day(s) in db: {stopwatch.ElapsedMilliseconds} ms")

                ' If enumeration fails midway, the catch returns the characters added so far.
                For Each c In query
                    knownCharacters.Add(c)
                Next

                Return knownCharacters
            End Using

        Catch ex As Exception
            Log($"Database failed to create known names list: {ex.Message}")

            Return knownCharacters
        End Try

    End Function


    ''' <summary>
    ''' Builds one entry per system from the stored kill and jump rows, after the same status wait
    ''' as the known-names query. Unlike that query, the window here is plain minutes with no UTC
    ''' offset added.
    ''' </summary>
    Public Function GetStatistics(olderThanDays As TimeSpan) As List(Of TacticalSystemStatisticsFull)

        Dim nisOnline As Boolean
        Dim systemStats As New List(Of TacticalSystemStatisticsFull)

        Try
            Dim retries As UInteger = 3
            Do
                Select Case _nigsStatus
                    Case "Offline"
                        Log("Failed to retrieve statistics from db: N.I.S. is offline")
                        retries = CUInt(retries - 1)
                        Thread.Sleep(500)
                    Case "Initializing"
                        Log("Failed to retrieve statistics from db: N.I.S. is initializing")
                        retries = CUInt(retries - 1)
                        Thread.Sleep(500)
                    Case Else
                        retries = 0
                        nisOnline = True
                End Select
            Loop While retries <> 0

            If nisOnline = False Then
                Return systemStats
            End If

            Using db As New RecordKeepingContext(Databases.DatabaseHelper.CreateConnection, True)
                Dim stopwatch As Stopwatch = New Stopwatch
                stopwatch.Start()

                'get kills
                Dim queryKills As IQueryable(Of TacticalSystemStatisticsKills)
                ' A zero or negative span selects every kill row.
                If olderThanDays.TotalDays > 0 Then
                    ' Comparing DataTime to Nothing tests for the default Date value, so rows
                    ' without a real time are always included, whatever the window.
                    queryKills =
                    (From c In db.SystemStatsKills
                     Where c.DataTime = Nothing OrElse SqlFunctions.DateDiff("minute", c.DataTime, Date.Now) < olderThanDays.TotalMinutes).AsNoTracking
                Else
                    queryKills =
                    (From c In db.SystemStatsKills
                     Where True).AsNoTracking
                End If

                If queryKills.Count = 0 Then
                    Log($"No kill statistics within {olderThanDays.TotalDays} day(s) in db: {stopwatch.ElapsedMilliseconds} ms")
                Else
                    Log($"Found {queryKills.Count} kill statistics within {olderThanDays.TotalDays} day(s) in db: {stopwatch.ElapsedMilliseconds} ms")

                    For Each k In queryKills
                        ' A linear search per row keeps one entry per SystemId. Kills are merged
                        ' first, so systems seen only in jump rows are appended after the systems
                        ' that have kills.
                        Dim systemStatistic = systemStats.FirstOrDefault(Function(c) c.SystemId = k.SystemId)
                        If systemStatistic Is Nothing Then
                            systemStatistic = New TacticalSystemStatisticsFull(k.SystemId)
                            systemStatistic.Kills.Add(CType(k.Clone, TacticalSystemStatisticsKills))
                            systemStats.Add(systemStatistic)
                        Else
                            systemStatistic.Kills.Add(CType(k.Clone, TacticalSystemStatisticsKills))
                        End If
                    Next
                End If

                'get jumps
                stopwatch.Restart()
                Dim queryJumps As IQueryable(Of TacticalSystemStatisticsJumps)
                ' The same window rule as for kills applies to jumps.
                If olderThanDays.TotalDays > 0 Then
                    queryJumps =
                    (From c In db.SystemStatsJumps
                     Where c.DataTime = Nothing OrElse SqlFunctions.DateDiff("minute", c.DataTime, Date.Now) < olderThanDays.TotalMinutes).AsNoTracking

                Else
                    queryJumps =
                    (From c In db.SystemStatsJumps
                     Where True).AsNoTracking

                End If

                If queryJumps.Count = 0 Then
                    Log($"No jump statistics within {olderThanDays.TotalDays} day(s) in db: {stopwatch.ElapsedMilliseconds} ms")
                Else
                    Log($"Found {queryJumps.Count} jump statistics within {olderThanDays.TotalDays} day(s) in db: {stopwatch.ElapsedMilliseconds} ms")

                    For Each k In queryJumps
                        Dim systemStatistic = systemStats.FirstOrDefault(Function(c) c.SystemId = k.SystemId)
                        If systemStatistic Is Nothing Then
                            systemStatistic = New TacticalSystemStatisticsFull(k.SystemId)
                            systemStatistic.Jumps.Add(CType(k.Clone, TacticalSystemStatisticsJumps))
                            systemStats.Add(systemStatistic)
                        Else
                            systemStatistic.Jumps.Add(CType(k.Clone, TacticalSystemStatisticsJumps))
                        End If
                    Next
                End If

                Return systemStats
            End Using

        Catch ex As Exception
            Log($"Database failed to create statistics list: {ex.Message}")

            ' A failure in either phase returns the entries merged so far, so kills can be present
            ' with no jumps.
            Return systemStats
        End Try

    End Function

    ''' <summary>
    ''' Writes a batch of jump rows and returns True only when SaveChanges ran. There is no status
    ''' wait here: an Offline or Initializing store refuses the batch at once.
    ''' </summary>
    Public Function StoreJumpsInDatabase(stats As List(Of TacticalSystemStatisticsJumps)) As Boolean
        Try
            If stats Is Nothing OrElse stats.Count = 0 Then
                Return False
            End If

            Select Case _nigsStatus
                Case "Offline"
                    Log($"Failed to store jump information: N.I.S. is offline")
                    Return False
                Case "Initializing"
                    Log($"Failed to store jump information: N.I.S. is initializing")
                    Return False
            End Select

            ' While this flag is set, the queue timer starts no new task. The Finally clears it on
            ' every exit from the Try.
            _taskInProgress = True

            Using db As New RecordKeepingContext(Databases.DatabaseHelper.CreateConnection, True)
                Dim stopwatch As Stopwatch = New Stopwatch
                stopwatch.Start()

                'check if jumps not already loaded
                Dim newestStatDate As Date = stats(0).DataTime
                ' The first element of stats is taken as the newest in the batch, and the batch is
                ' skipped unless it is later than the newest stored row.
                Dim latestRecord = db.SystemStatsJumps.OrderByDescending(Function(a) a.DataTime).FirstOrDefault
                Dim latestRecordedDate As Date = Nothing
                If latestRecord IsNot Nothing Then
                    latestRecordedDate = latestRecord.DataTime
                End If
                ' With an empty table, latestRecordedDate keeps the default Date, so any batch
                ' with a real time passes this check.
                If newestStatDate <= latestRecordedDate Then
                    Log($"Database already contains jump information: {stopwatch.ElapsedMilliseconds}ms.")
                    Return False
                End If

                Dim existingCount As Integer = 0
                Dim newCount As Integer = 0

                For Each j In stats
                    ' AddIfNotExists matches on SystemId and DataTime. A Nothing result is counted
                    ' as an existing row, anything else as a new one.
                    Dim exists = db.SystemStatsJumps.AddIfNotExists(j, Function(a) a.SystemId = j.SystemId AndAlso a.DataTime = j.DataTime)
                    If exists Is Nothing Then
                        existingCount += 1
                    Else
                        newCount += 1
                    End If
                Next

                ' All additions are saved together after the loop. An exception here is logged and
                ' the method returns False.
                db.SaveChanges()

                Log($"Stored jump information (new: {newCount} - existing: {existingCount} - total: {stats.Count}) in: {stopwatch.ElapsedMilliseconds} ms")

                ' True is returned even when every row already existed.
                Return True
            End Using

        Catch ex As Exception
            Log($"Database failed to store jump information: {ex.Message}")
            Return False
        Finally
            _taskInProgress = False
        End Try

    End Function

End Class
End Namespace
