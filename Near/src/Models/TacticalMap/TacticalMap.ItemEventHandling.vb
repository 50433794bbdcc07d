' Keeps every item in the tactical map's item collection wired to this map's handlers. When items
' are added, removed or replaced, their context-menu, property-edit, load, mouse-up and removal
' events are hooked or unhooked, and newly added systems get their characters updated.
' Context-menu clicks are dispatched by their parameter string to browser lookups, the clipboard,
' note editing or outgoing events. Property edits copy line thickness to gates, are passed on to
' all items or only to selected ones, and are then re-raised. Kill statistics are also bucketed by
' elapsed hour so that runs of recent activity can be checked.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Essence.Core
Imports Essence.Helpers
Imports Essence.Tables.Map
Imports Essence.Tables.Spai
Imports Essence.Utility.General
Imports Exceptionless
Imports Exceptionless.Models.Data
Imports Near.Core
Imports Near.EventArguments
Imports Talmedor.Collections
Imports Talmedor.Util

Namespace Models.TacticalMap
    Partial Public Class TacticalMap
        Inherits NotifyPropertyChangedExtObject


#Region "Fields"





#End Region 'Fields

#Region "Events"

#End Region 'Events

#Region "Methods"


        ''' <summary>
        ''' Fills _statsDic with keys 1 through 25, all set to zero, then counts each kill into the
        ''' bucket for the hours since it happened. Because Dictionary.Add throws on an existing
        ''' key, the dictionary must be empty before this runs.
        ''' </summary>
        Private Sub CreateStatsDictionary()
            Dim systemStats As List(Of TacticalSystemStatisticsFull) = _nearManager.NigSystem.GetStatistics
            For i As Integer = 1 To 25
                _statsDic.Add(i, 0)
            Next
            For Each stat As TacticalSystemStatisticsFull In systemStats
                For Each tacticalSystemStatisticsKills As TacticalSystemStatisticsKills In stat.Kills

                    Dim today As DateTime = DateTime.Now

                    Dim diff As TimeSpan = today - tacticalSystemStatisticsKills.DataTime

                    ' Elapsed time is rounded up, so a kill 0.4 hours ago lands in bucket 1 and
                    ' one 2.3 hours ago lands in bucket 3.
                    Dim timeinterval As Integer = CInt(Math.Ceiling(diff.TotalHours))
                    _statsDic(timeinterval) += 1
                Next
            Next
        End Sub

        ''' <summary>
        ''' Returns True only if buckets 1 through hours each hold at least one kill. For example,
        ''' with hours = 3 and counts {1:2, 2:0, 3:5}, it returns False at i = 2. A value of 0 or
        ''' less skips the loop and returns True.
        ''' </summary>
        Private Function HasConsecutiveStatsFor(hours As Integer)
            For i = 1 To hours
                If _statsDic(i) = 0 Then Return False
            Next

            Return True
        End Function


        ''' <summary>
        ''' Hooks the same five handlers that RemoveEventHandlers unhooks. Both lists must stay in
        ''' step, or detached items keep calling back into the map.
        ''' </summary>
        Public Sub AddEventHandlers(wsi As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem)
            AddHandler wsi.ContextMenuItemClicked, AddressOf OnContextMenuItemClicked
            AddHandler wsi.WorkSpaceItemPropertyEdited, AddressOf OnWorkSpaceItemPropertyEdited
            AddHandler wsi.Loaded, AddressOf OnWorkSpaceItemLoaded
            AddHandler wsi.MouseUp, AddressOf OnWorkSpaceItemMouseUp
            AddHandler wsi.RemoveMe, AddressOf OnRemoveMe
        End Sub


        Public Sub RemoveEventHandlers(wsi As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem)
            RemoveHandler wsi.ContextMenuItemClicked, AddressOf OnContextMenuItemClicked
            RemoveHandler wsi.WorkSpaceItemPropertyEdited, AddressOf OnWorkSpaceItemPropertyEdited
            RemoveHandler wsi.Loaded, AddressOf OnWorkSpaceItemLoaded
            RemoveHandler wsi.MouseUp, AddressOf OnWorkSpaceItemMouseUp
            RemoveHandler wsi.RemoveMe, AddressOf OnRemoveMe
        End Sub

#End Region ' Methods
#Region "EventHandling"

        ''' <summary>
        ''' Keeps handler registration in line with collection membership. Only Add, Remove and
        ''' Replace change any hooks; other actions such as Move or Reset fall through to Case Else
        ''' without touching handlers.
        ''' </summary>
        Private Sub _tacticalMapItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) _
            Handles _tacticalMapItems.CollectionChanged
            ' Register Handlers/HookEvents for new Item

            Select Case e.Action
                Case Specialized.NotifyCollectionChangedAction.Add
                    For Each item As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem In e.NewItems
                        If TypeOf (item) Is Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem OrElse item.GetType().IsSubclassOf(GetType(Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem)) Then
                            AddEventHandlers(item)
                            ' Only systems have their characters refreshed on entry; other item
                            ' kinds just get their handlers.
                            If TypeOf (item) Is TacticalSystem Then UpdateTacticalSystemCharacters(item)
                        End If
                    Next
                Case Specialized.NotifyCollectionChangedAction.Remove
                    For Each item As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem In e.OldItems
                        If TypeOf (item) Is Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem OrElse item.GetType().IsSubclassOf(GetType(Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem)) Then
                            RemoveEventHandlers(item)
                        End If
                    Next
                ' A replace hooks the incoming items first and then unhooks the outgoing ones.
                Case Specialized.NotifyCollectionChangedAction.Replace
                    For Each item As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem In e.NewItems
                        If TypeOf (item) Is Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem OrElse item.GetType().IsSubclassOf(GetType(Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem)) Then
                            AddEventHandlers(item)
                            If TypeOf (item) Is TacticalSystem Then UpdateTacticalSystemCharacters(item)
                        End If
                    Next
                    For Each item As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem In e.OldItems
                        If TypeOf (item) Is Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem OrElse item.GetType().IsSubclassOf(GetType(Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem)) Then
                            RemoveEventHandlers(item)
                        End If
                    Next

                Case Else
                    ' ReSharper disable once RedundantJumpStatement
                    Return
            End Select
        End Sub


        ''' <summary>
        ''' Routes a context-menu action by its parameter string. Most cases treat the sender as a
        ''' WorkSpaceItem, and the waypoint and destination cases require it to be a TacticalSystem.
        ''' </summary>
        Private Sub OnContextMenuItemClicked(sender As Object, e As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.ContextMenuItemClickedEventArgs)
            Dim parameter As String = e.Parameters

            Select Case parameter
                Case "Dotlan_System", "Dotlan_Region"
                    ' Both Dotlan actions share one call, and the flag is True only for the region
                    ' variant.
                    ShowDotlan(sender, parameter = "Dotlan_Region")
                Case "Open_In_Nis"
                    RaiseEvent ShowExtendedInformation(sender, New ShowExtendedInfoEventArgs(DirectCast(sender, Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem).ItemName))
                Case "Copy_To_ClipBoard"
                    CopyToClipBoard(DirectCast(sender, Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem).ItemName)
                Case "Open_Region_Map"
                    RaiseEvent OpenRegionMap(sender, Nothing)
                Case "Set_Destination"
                    Dim mysystem As SolarSystem = Nothing
                    ' The destination event fires only when the browser can resolve the item name
                    ' to a solar system; otherwise the click does nothing.
                    If _myCore.Browser.TryFindSolarSystemByName(DirectCast(sender, TacticalSystem).ItemName, mysystem) Then
                        RaiseEvent SetDestination(mysystem, Nothing)
                    End If
                Case "Add_Waypoint"

                    Dim mysystem2 As SolarSystem = Nothing
                    If _myCore.Browser.TryFindSolarSystemByName(DirectCast(sender, TacticalSystem).ItemName, mysystem2) Then
                        RaiseEvent AddWaypoint(mysystem2, Nothing)
                    End If

                Case "Show_Note_Panel"
                    ' Makes the clicked system the only edit target by clearing any jump bridge or
                    ' route being edited. Its intel is fetched only if the system has none yet.
                    _userSettings.ShowNotePanel = True
                    CurrentEditSystem = sender
                    CurrentEditJumpBridge = Nothing
                    CurrentEditRoute = Nothing
                    If CurrentEditSystem.IntelSystem Is Nothing Then
                        CurrentEditSystem.IntelSystem = _intelMngr.GetSystemIntel(CurrentEditSystem.ItemName, True)
                    End If
                Case Else
                    ' Unknown parameters are logged rather than thrown, so a new menu entry
                    ' without a case here is harmless but inert.
                    Log($"The ContextMenuItem action '{parameter}' is not yet implemented!")
            End Select
        End Sub

        Private Sub OnWorkSpaceItemPropertyEdited(sender As Object, e As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItemPropertyEditedEventArgs)
            ' A thickness change made on a system is copied to every gate on the map and saved
            ' into the map settings, so all gates share one line thickness.
            If e.Parameter = "LineThickness" Then
                If TypeOf sender Is TacticalSystem Then
                    For Each mapItem In _tacticalMapItems
                        Dim tmpTActicalGate = TryCast(mapItem, TacticalGate)
                        If tmpTActicalGate IsNot Nothing Then
                            tmpTActicalGate.LineThickness = CType(sender, TacticalSystem).Settings.LineThickness
                            _settings.LineThickness = CType(sender, TacticalSystem).Settings.LineThickness
                        End If
                    Next
                End If
            End If

            ' _updateForAll decides whether the edit spreads to all items or only to selected
            ' ones.
            If _updateForAll Then
                UpdateForAllInternal(sender, e)
            Else
                UpdateForAllSelectedInternal(sender, e)
            End If

            ' Re-raised last, so outside listeners see the gate and settings values already
            ' updated.
            RaiseEvent WorkSpaceItemPropertyEdited(sender, e)
        End Sub


#End Region 'EventHandling
    End Class


End Namespace
