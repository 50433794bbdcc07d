' Stores a list of system jump statistics through StoreStatJumpsAsync. It sets the shared
' _taskInProgress flag around the awaited call and logs how long the store took.
Imports System.Data.Entity
Imports System.Data.Entity.SqlServer
Imports Essence.Common.Extensions
Imports Near.Core.Databases
Imports Near.Core.Entities.Cache
Imports Near.Core.Entities.EveEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Entities.User
Imports Near.Core.Helpers
Imports Near.Models.TacticalMap
Imports Newtonsoft.Json
Imports Services.Core
Imports System.Runtime.CompilerServices

Namespace Core
Partial Public Class Nigs
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject


    ''' <summary>
    ''' As an Async Sub it returns to its caller at the first Await, so callers cannot await
    ''' completion. The flag stays True until the store finishes and the time is logged.
    ''' </summary>
    Private Async Sub StoreSystemJumpStatisticsInternal(js As List(Of TacticalSystemStatisticsJumps))
        _taskInProgress = True
        Dim sw As New Stopwatch
        sw.Start()
        Await StoreStatJumpsAsync(js)
        Log(String.Format("Completed storing of system  jump statistics in db in {0} ms.", sw.ElapsedMilliseconds))
        _taskInProgress = False
    End Sub

End Class
End Namespace
