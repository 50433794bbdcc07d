' Loads, refreshes, prunes and stores per-system statistics for the tactical map. Every routine is
' an Async Sub that sets _taskInProgress on entry and clears it after its last step. Database rows
' replace the in-memory _systemStatistics list. Kill and jump data from ESI is merged into that
' list right away and also queued on _taskQueue for storage. The map then receives a copy of the
' list, when a map exists.
Imports System.Windows.Threading
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.NigsEntities
Imports Near.Esi.Models
Imports Near.Models
Imports Near.Models.History.Structures
Imports Near.Models.Structures
Imports Near.Models.Ui
Imports Near.Services.Core.Abstract
Imports System.ServiceModel
Imports Near.Core.Entities.DbEntities
Imports Near.Esi
Imports Near.Models.TacticalMap
Imports Newtonsoft.Json.Linq

Namespace Core
	Partial Public Class Nigs
		Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Methods"

#Region "Interface methods"

#Region "General"

#Region "Statistics"

		''' <summary>
		'''     Re-queries system statistics.
		''' </summary>
		''' <param name="updateTacticalMap">
		'''     Defines whether the tactical map should be updated with the new data.
		'''     Defaults to <c>False</c>.
		''' </param>
		''' <param name="queryEsiStats">
		'''     Defines wheter the statistics should be queried from ESI.
		'''     Defaults to <c>False</c>.
		''' </param>
		Private Async Sub RetrieveSystemStatisticsInternal(Optional ByVal updateTacticalMap As Boolean = False,
		                                                   Optional ByVal queryEsiStats As Boolean = False)

			_taskInProgress = True
			Dim sw = New Stopwatch()
			sw.Start()

			' Query the DB
			Dim statsFromDb =
					Await GetSystemStatisticsFromDb(TimeSpan.FromHours(_userSettings.StatisticsRetention))

			' The list is replaced only when the database returned rows. An empty result keeps the
			' previous statistics, and AddRange then adds nothing.
			If statsFromDb.Count > 0 AndAlso _systemStatistics.Count > 0 Then _
				_systemStatistics.Clear()
			_systemStatistics.AddRange(statsFromDb)
			Log($"Retrieved statistics from db in {sw.ElapsedMilliseconds} ms.")
			' After the restart, the next log measures only the ESI stage. When ESI is skipped,
			' that log shows almost no elapsed time.
			sw.Restart()

			' Query ESI 
			If queryEsiStats AndAlso _userSettings.IsMapStatisticsEnabled Then
				' The three ESI queries run one after another, each awaited in turn, not in
				' parallel.
				Dim kills = Await QueryEsiKills()
				Dim jumps = Await QueryEsiJumps()
				Dim sovereignty = Await QueryEsiSovereignty()

				If kills.Count > 0 Then
					' Storage is deferred to the task queue, while the in-memory merge happens at
					' once on the next line.
					_taskQueue.Enqueue(New NigsTask(Nothing, NigsTasks.StoreStatsKills,
					                        kills))
					Await UpdateKillStatistics(kills)
				End If

				If jumps.Count > 0 Then
					_taskQueue.Enqueue(New NigsTask(Nothing, NigsTasks.StoreStatsJumps, jumps))
					Await UpdateJumpStatistics(jumps)
				End If

				' Sovereignty data is only merged; unlike kills and jumps, it is not queued for
				' storage.
				If sovereignty.Count > 0 Then _
					Await UpdateSovereigntyStatistics(sovereignty)
			End If

			Log($"Retrieved statistics from ESI in {sw.ElapsedMilliseconds} ms.")

			' Update map
			If updateTacticalMap AndAlso _userSettings.IsMapStatisticsEnabled Then _
				_tacticalMap?.UpdateSystemStatistics(_systemStatistics.ToList())

			' The stopwatch is not restarted after the ESI log, so this time covers ESI plus the
			' map update.
			Log($"Completed retrieval of system statistics in {sw.ElapsedMilliseconds} ms.")
			_taskInProgress = False
		End Sub

		''' <summary>
		''' Kill-only refresh. Unlike the full retrieval, it does not check IsMapStatisticsEnabled
		''' and updates the map whenever one exists.
		''' </summary>
		Private Async Sub RequeryKillStatisticsInternal()

			_taskInProgress = True
			Dim sw = New Stopwatch()
			sw.Start()

			' Query ESI 
			Dim kills = Await QueryEsiKills()

            If kills.Count > 0 Then
                _taskQueue.Enqueue(New NigsTask(Nothing, NigsTasks.StoreStatsKills, kills))
                Await UpdateKillStatistics(kills)
            End If


            ' Measured from the start, so this covers both the query and the merge.
            Log($"Retrieved kill statistics from ESI in {sw.ElapsedMilliseconds} ms.")

			'Update map
			_tacticalMap?.UpdateSystemStatistics(_systemStatistics.ToList())

			Log($"Completed retrieval of kill statistics in {sw.ElapsedMilliseconds} ms.")
			_taskInProgress = False
		End Sub

		''' <summary>
		''' Jump-only counterpart of the kill refresh, with the same queue-then-merge order and
		''' unconditional map update.
		''' </summary>
		Private Async Sub RequeryJumpStatisticsInternal()

			_taskInProgress = True
			Dim sw = New Stopwatch()
			sw.Start()

			' Query ESI 
			Dim jumps = Await QueryEsiJumps()

            If jumps.Count > 0 Then
                _taskQueue.Enqueue(New NigsTask(Nothing, NigsTasks.StoreStatsJumps, jumps))

                Await UpdateJumpStatistics(jumps)
            End If


            Log($"Retrieved jump statistics from ESI in {sw.ElapsedMilliseconds} ms.")

			'Update map
			_tacticalMap?.UpdateSystemStatistics(_systemStatistics.ToList())

			Log($"Completed retrieval of jump statistics in {sw.ElapsedMilliseconds} ms.")
			_taskInProgress = False
		End Sub

		''' <summary>
		'''     Cleans up system statistics that are older than the retention time.
		''' </summary>
		Private Async Sub CleanupSystemStatisticsInternal()

			_taskInProgress = True
			Dim sw = New Stopwatch()
			sw.Start()

			' StatisticsRetention is read as hours; for example, 24 yields a 24-hour TimeSpan. The
			' map is cleaned only after the database cleanup completes.
			Await CleanUpSystemStatisticsInDb(TimeSpan.FromHours(_userSettings.StatisticsRetention))
			_tacticalMap?.CleanSystemStatistics()

			Log($"Completed cleanup of system statistics in {sw.ElapsedMilliseconds} ms.")
			_taskInProgress = False
		End Sub

		''' <summary>
		''' Writes the given kill rows to the database only. It does not merge them in memory or
		''' touch the map.
		''' </summary>
		Private Async Sub StoreSystemKillStatisticsInternal(ByVal ks As List(Of TacticalSystemStatisticsKills))

			_taskInProgress = True
			Dim sw = New Stopwatch()
			sw.Start()

			Await StoreStatKillsAsync(ks)

			Log($"Completed storing of system  kill statistics in db in {sw.ElapsedMilliseconds} ms.")
			_taskInProgress = False
		End Sub

#End Region

#End Region

#End Region

#End Region

	End Class
End Namespace
