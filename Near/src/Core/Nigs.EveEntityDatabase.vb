' Reads, inserts and updates character records, together with their alliance and corporation,
' through RecordKeepingContext, and builds KnownName lists from them. Each public method runs its
' work in a Task.Run task and opens a new context for each call. Each one checks the shared
' _nigsStatus string and refuses to work while it is "Offline" or "Initializing". Each logs its
' outcome and elapsed time through Log, and turns an exception inside its Try block into a logged
' failure value instead of throwing. The store and update methods set the shared _taskInProgress
' flag while they run and clear it in a Finally block.
Imports System.Data.Entity
Imports System.Data.Entity.SqlServer
Imports Essence.Common.Extensions
Imports Near.Core.Databases
Imports Near.Core.Entities.Cache
Imports Near.Core.Entities.EveEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.User
Imports Near.Core.Helpers

Imports Newtonsoft.Json
Imports Services.Core

Namespace Core
Partial Public Class Nigs

#Region "Eve Character"

    ''' <summary>
    ''' Returns Nothing for a blocked status, for no match and after a logged exception, so the
    ''' result alone cannot tell those cases apart.
    ''' </summary>
    Public Async Function FindEveEntityAsync(characterName As String) As Task(Of NigsCharacter)
        Return Await Task.Run(Function() As NigsCharacter
                                     Try
                                         If _nigsStatus = "Offline" Then
                                             Log(String.Format("Failed to find character: Nigs is offline"))
                                             Return Nothing
                                         End If
                                         If _nigsStatus = "Initializing" Then
                                             Log(String.Format("Failed to find character: Nigs is initializing"))
                                             Return Nothing
                                         End If
                                         Using db As New RecordKeepingContext(DatabaseHelper.CreateConnection, True)
                                             Dim sw As New Stopwatch
                                             sw.Start()
                                             ' Matches the exact name and only builds the query;
                                             ' Count and First below each run it against the
                                             ' database, and the logged time covers only the Count
                                             ' round trip.
                                             Dim chars = (From c In db.Characters Where c.Name = characterName).Include("Alliance").Include("Corporation").AsNoTracking
                                             If chars.Count = 0 Then
                                                 Log(String.Format("Could not find '{1}' in: {0} ms", sw.ElapsedMilliseconds, characterName))
                                                 Return Nothing
                                             Else
                                                 Log(String.Format("Found character '{1}' in: {0} ms", sw.ElapsedMilliseconds, characterName))
                                                 ' The Include calls mean Alliance and Corporation
                                                 ' come back loaded on this detached result. No
                                                 ' ordering is given, so with several same-named rows
                                                 ' which one is returned is not fixed.
                                                 Return chars.First
                                             End If
                                         End Using
                                     Catch ex As Exception
                                         Log(String.Format("Database failed to find character: {0}", ex.Message))
                                     End Try
                                     ' Reached only after the Catch has run, because every path
                                     ' inside the Using returns.
                                     Return Nothing
                                 End Function)
    End Function

    Public Async Function StoreEveEntityAsync(character As NigsCharacter) As Task(Of Boolean)
        Return Await Task.Run(Function() As Boolean
                                     Try
                                         ' A non-positive Id is rejected before the status checks
                                         ' and without a log entry.
                                         If character.Id <= 0 Then
                                             Return False
                                         End If
                                         If _nigsStatus = "Offline" Then
                                             Log(String.Format("Failed to store character: Nigs is offline"))
                                             Return False
                                         End If
                                         If _nigsStatus = "Initializing" Then
                                             Log(String.Format("Failed to store character: Nigs is initializing"))
                                             Return False
                                         End If
                                         ' Set only once the guards pass; the Finally clears it on
                                         ' every exit from the Try.
                                         _taskInProgress = True
                                         Using db As New RecordKeepingContext(DatabaseHelper.CreateConnection, True)
                                             Dim sw As New Stopwatch
                                             sw.Start()
                                             ' Store only inserts. An existing Id is never
                                             ' overwritten here. Add also marks an Alliance or
                                             ' Corporation attached to the character as a new row
                                             ' when its Id is not yet in the database.
                                             If (From a In db.Characters Where a.Id = character.Id).AsNoTracking.Count = 0 Then
                                                 ' Attaching an alliance that already exists makes
                                                 ' the context treat it as unchanged. Add below then
                                                 ' links the character to the existing row instead of
                                                 ' inserting a duplicate alliance. Each Any is its
                                                 ' own query.
                                                 If character.Alliance IsNot Nothing AndAlso db.Alliances.Any(Function(x) x.Id = character.Alliance.Id) Then
                                                     db.Alliances.Attach(character.Alliance)
                                                 End If
                                                 If character.Corporation IsNot Nothing AndAlso db.Corporations.Any(Function(x) x.Id = character.Corporation.Id) Then
                                                     db.Corporations.Attach(character.Corporation)
                                                 End If
                                                 db.Characters.Add(character)
                                                 ' One SaveChanges writes the character and any new
                                                 ' alliance or corporation; a key or constraint error
                                                 ' lands in the Catch and returns False.
                                                 db.SaveChanges()
                                                 Log(String.Format("Stored character '{1}' in: {0} ms", sw.ElapsedMilliseconds, character.Name))
                                                 Return True
                                             Else
                                                 Log(String.Format("Character '{0}' already exists in the database.", character.Name))
                                                 Return False
                                             End If
                                         End Using
                                     Catch ex As Exception
                                         Log(String.Format("Database failed to store character: {0}", ex.Message))
                                         Return False
                                     Finally
                                         _taskInProgress = False
                                     End Try
                                 End Function)
    End Function

    ''' <summary>
    ''' Unlike the store method, this one expects the Id to exist already. It loads the row, copies
    ''' the incoming values over it and relinks alliance and corporation by Id.
    ''' </summary>
    Public Async Function UpdateEveEntityAsync(character As NigsCharacter) As Task(Of Boolean)
        Return Await Task.Run(Function() As Boolean
                                     Try
                                         If character.Id <= 0 Then
                                             Return False
                                         End If
                                         If _nigsStatus = "Offline" Then
                                             Log(String.Format("Failed to update character: Nigs is offline"))
                                             Return False
                                         End If
                                         If _nigsStatus = "Initializing" Then
                                             Log(String.Format("Failed to update character: Nigs is initializing"))
                                             Return False
                                         End If
                                         _taskInProgress = True
                                         Using db As New RecordKeepingContext(DatabaseHelper.CreateConnection, True)
                                             Dim sw As New Stopwatch
                                             sw.Start()
                                             ' The Includes load the current links so the
                                             ' comparisons below can see them. When no row has the
                                             ' Id, existing is Nothing and db.Entry throws, so the
                                             ' Catch logs and returns False.
                                             Dim existing = (From x In db.Characters Where x.Id = character.Id).Include("Corporation").Include("Alliance").SingleOrDefault
                                             ' SetValues copies scalar properties onto the tracked
                                             ' row but not navigation properties, which is why
                                             ' alliance and corporation are handled by hand below.
                                             db.Entry(existing).CurrentValues.SetValues(character)
                                             ' A Nothing alliance on the incoming character never
                                             ' clears the stored link. An alliance with the same
                                             ' Id is also left alone, so changed fields on it,
                                             ' such as a new Name, are not saved.
                                             If character.Alliance IsNot Nothing Then
                                                 If existing.Alliance Is Nothing OrElse existing.Alliance.Id <> character.Alliance.Id Then
                                                     ' Example: stored alliance Id 5, incoming Id 7. If
                                                     ' row 7 exists, the loaded instance is linked and
                                                     ' the incoming object's other fields are ignored.
                                                     ' Otherwise the incoming object itself is linked and
                                                     ' saved as a new row.
                                                     Dim alliance = (From x In db.Alliances Where x.Id = character.Alliance.Id).SingleOrDefault
                                                     If alliance Is Nothing Then
                                                         existing.Alliance = character.Alliance
                                                         Log(String.Format("New alliance '{0}' added to the database.", character.Alliance.Name))
                                                     Else
                                                         existing.Alliance = alliance
                                                     End If
                                                 End If
                                             End If
                                             ' Follows the same rules as the alliance block, for
                                             ' the corporation.
                                             If character.Corporation IsNot Nothing Then
                                                 If existing.Corporation Is Nothing OrElse existing.Corporation.Id <> character.Corporation.Id Then
                                                     Dim corporation = (From x In db.Corporations Where x.Id = character.Corporation.Id).SingleOrDefault
                                                     If corporation Is Nothing Then
                                                         existing.Corporation = character.Corporation
                                                         Log(String.Format("New corporation '{0}' added to the database.", character.Corporation.Name))
                                                     Else
                                                         existing.Corporation = corporation
                                                     End If
                                                 End If
                                             End If
                                             db.SaveChanges()
                                             ' The elapsed time here includes SaveChanges, unlike
                                             ' the time logged by the find method.
                                             Log(String.Format("Character '{0}' updated in {1} ms.", character.Name, sw.ElapsedMilliseconds))
                                             Return True
                                         End Using
                                     Catch ex As Exception
                                         Log(String.Format("Database failed to update character: {0}", ex.Message))
                                         Return False
                                     Finally
                                         _taskInProgress = False
                                     End Try
                                 End Function)
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when the status never clears, when nothing matches or
    ''' when an exception occurs before the loop. An exception during the loop returns the entries
    ''' built so far.
    ''' </summary>
    Public Async Function GetKnownNames(delta As TimeSpan) As Task(Of List(Of KnownName))
        Return Await Task.Run(Function() As List(Of KnownName)
                                     Dim names As New List(Of KnownName)
                                     Try
                                         ' Polls the status up to three times with 500 ms sleeps,
                                         ' so a call waits at most about 1.5 s for the status to
                                         ' leave Offline or Initializing.
                                         Dim retries As UInt32 = 3
                                         Dim status As Boolean = False
                                         Do
                                             If _nigsStatus = "Offline" Then
                                                 Log(String.Format("Failed to retrieve known names from db: N.I.S. is offline"))
                                                 retries -= 1UI
                                                 Threading.Thread.Sleep(500)
                                             ElseIf _nigsStatus = "Initializing" Then
                                                 Log(String.Format("Failed to retrieve known names from db: N.I.S. is initializing"))
                                                 retries -= 1UI
                                                 Threading.Thread.Sleep(500)
                                             Else
                                                 ' Setting retries to zero ends the loop at once;
                                                 ' status records that the check passed.
                                                 retries = 0
                                                 status = True
                                             End If
                                         Loop Until retries = 0
                                         If Not status Then
                                             Return names
                                         End If
                                         Using db As New RecordKeepingContext(DatabaseHelper.CreateConnection, True)
                                             Dim sw As New Stopwatch
                                             sw.Start()
                                             Dim chars As IQueryable(Of NigsCharacter)
                                             ' Any positive span, even a fraction of a day,
                                             ' filters by date; a zero or negative span returns
                                             ' every character.
                                             If delta.TotalDays > 0 Then
                                                 ' Adds the local offset from UTC in minutes to the
                                                 ' span. Example: at UTC+2 with one day, 120 + 1440 =
                                                 ' 1560. If LastKnownLocationDate holds UTC time, a
                                                 ' row written 1000 minutes ago differs from the
                                                 ' local Date.Now by 1120 and is kept. One written
                                                 ' 1500 minutes ago differs by 1620 and is dropped.
                                                 Dim difference As Double = (DateTime.Now - DateTime.UtcNow).TotalMinutes + delta.TotalMinutes
                                                 ' Characters with no recorded date always pass.
                                                 ' SqlFunctions.DateDiff is translated for SQL
                                                 ' Server, so this query depends on that provider.
                                                 chars = (From c In db.Characters Where c.LastKnownLocationDate Is Nothing OrElse SqlFunctions.DateDiff("minute", c.LastKnownLocationDate, Date.Now) < difference).AsNoTracking
                                             Else
                                                 chars = (From c In db.Characters Where True).AsNoTracking
                                             End If
                                             ' The query runs here, again for the count in the log
                                             ' call and once more in the loop, so the logged count
                                             ' and the list can differ if rows change in between.
                                             If chars.Count = 0 Then
                                                 Log(String.Format("No known names within {0} day(s) in db: {1} ms", delta.TotalDays, sw.ElapsedMilliseconds))
                                                 Return names
                                             Else
                                                 Log(String.Format("Found {0} known names within {1} day(s) in db: {2} ms", chars.Count, delta.TotalDays, sw.ElapsedMilliseconds))
                                                 For Each character In chars
                                                     ' Every entry is marked valid and not excluded from
                                                     ' expiration. A character without a recorded date
                                                     ' gets the current local time as its RetrievalTime.
                                                     names.Add(New KnownName With {.CharacterName = character.Name, .CharacterId = character.Id, .IsValid = True, .ExcludeFromExpiration = False, .RetrievalTime = IIf(character.LastKnownLocationDate Is Nothing, Date.Now, character.LastKnownLocationDate)})
                                                 Next
                                                 Return names
                                             End If
                                         End Using
                                     Catch ex As Exception
                                         Log(String.Format("Database failed to create known names list: {0}", ex.Message))
                                         Return names
                                     End Try
                                 End Function)
    End Function

#End Region

End Class
End Namespace
