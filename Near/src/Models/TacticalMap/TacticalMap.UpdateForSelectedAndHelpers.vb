' Keeps the items on a tactical map workspace in step with user edits and supplies lookup,
' persistence and utility helpers over the shared _tacticalMapItems collection, which nearly every
' method here scans linearly. An edit made on one item reaches UpdateForAllSelectedInternal with
' the property name, and that value is copied to every selected item of the same kind and into the
' map's own settings. Item events attach intel when a system loads, snap selected systems to the
' grid on mouse release when auto-align is on, and remove items that ask to be removed. Ids come
' from a running _nextId counter that skips ids already in use, and the save list is built from
' every item except TacticalSpecialItem.
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Threading
Imports Near.Core
Imports Near.Models.TacticalMap.GateCamp
Imports Newtonsoft.Json.Linq
Imports Talmedor.Deployment
Imports Talmedor.Util

Namespace Models.TacticalMap
Partial Public Class TacticalMap
    Inherits NotifyPropertyChangedExtObject

#Region "Fields"

#End Region

#Region "Manager Vars"

#End Region

#Region "Worker Methods"

    ''' <summary>
    ''' Copies one edited property from the sender to every selected item, choosing the property by
    ''' the name in e.Parameter. propertyName is declared as Object, so each "=" below is a
    ''' late-bound comparison. A name that matches no branch changes nothing. In the system-setting
    ''' branches the sender is DirectCast to TacticalSystem only inside the loop, so a sender of
    ''' another type throws InvalidCastException only when at least one selected system exists.
    ''' </summary>
    Private Sub UpdateForAllSelectedInternal(sender As Object, e As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItemPropertyEditedEventArgs)
        Dim propertyName As Object = e.Parameter

        If propertyName = "Width" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.Width = DirectCast(sender, TacticalSystem).Settings.Width
                    ' Keeps the map-level _settings equal to the value just copied to the selected
                    ' systems; the same pairing repeats in each branch below.
                    _settings.Width = DirectCast(sender, TacticalSystem).Settings.Width
                End If
            Next
        ElseIf propertyName = "Height" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.Height = DirectCast(sender, TacticalSystem).Settings.Height
                    _settings.Height = DirectCast(sender, TacticalSystem).Settings.Height
                End If
            Next
        ElseIf propertyName = "ShowRegionName" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.ShowRegionName = DirectCast(sender, TacticalSystem).Settings.ShowRegionName
                    _settings.ShowRegionName = DirectCast(sender, TacticalSystem).Settings.ShowRegionName
                End If
            Next
        ElseIf propertyName = "RectangularForm" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.RectangularForm = DirectCast(sender, TacticalSystem).Settings.RectangularForm
                    _settings.RectangularForm = DirectCast(sender, TacticalSystem).Settings.RectangularForm
                End If
            Next
        ElseIf propertyName = "UseAlternateColor" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.UseAlternateColor = DirectCast(sender, TacticalSystem).Settings.UseAlternateColor
                    _settings.UseAlternateColor = DirectCast(sender, TacticalSystem).Settings.UseAlternateColor
                End If
            Next
        ElseIf propertyName = "AlternateColorId" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.AlternateColorId = DirectCast(sender, TacticalSystem).Settings.AlternateColorId
                    _settings.AlternateColorId = DirectCast(sender, TacticalSystem).Settings.AlternateColorId
                End If
            Next
        ElseIf propertyName = "CornerRadius" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.CornerRadius = DirectCast(sender, TacticalSystem).Settings.CornerRadius
                    _settings.CornerRadius = DirectCast(sender, TacticalSystem).Settings.CornerRadius
                End If
            Next
        ElseIf propertyName = "SystemNameFontSize" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.SystemNameFontSize = DirectCast(sender, TacticalSystem).Settings.SystemNameFontSize
                    _settings.SystemNameFontSize = DirectCast(sender, TacticalSystem).Settings.SystemNameFontSize
                End If
            Next

        ElseIf propertyName = "RegionNameFontSize" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.RegionNameFontSize = DirectCast(sender, TacticalSystem).Settings.RegionNameFontSize
                    _settings.RegionNameFontSize = DirectCast(sender, TacticalSystem).Settings.RegionNameFontSize
                End If
            Next
        ElseIf propertyName = "StatisticsFontSize" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.StatisticsFontSize = DirectCast(sender, TacticalSystem).Settings.StatisticsFontSize
                    _settings.StatisticsFontSize = DirectCast(sender, TacticalSystem).Settings.StatisticsFontSize
                End If
            Next
        ElseIf propertyName = "CharacterNameFontSize" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.CharacterNameFontSize = DirectCast(sender, TacticalSystem).Settings.CharacterNameFontSize
                    _settings.CharacterNameFontSize = DirectCast(sender, TacticalSystem).Settings.CharacterNameFontSize
                End If
            Next
        ElseIf propertyName = "HostileCountFontSize" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.HostileCountFontSize = DirectCast(sender, TacticalSystem).Settings.HostileCountFontSize
                    _settings.HostileCountFontSize = DirectCast(sender, TacticalSystem).Settings.HostileCountFontSize
                End If
            Next
        ElseIf propertyName = "StructureCountFontSize" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.StructureCountFontSize = DirectCast(sender, TacticalSystem).Settings.StructureCountFontSize
                    _settings.StructureCountFontSize = DirectCast(sender, TacticalSystem).Settings.StructureCountFontSize
                End If
            Next
        ElseIf propertyName = "FriendlyCountFontSize" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.FriendlyCountFontSize = DirectCast(sender, TacticalSystem).Settings.FriendlyCountFontSize
                    _settings.FriendlyCountFontSize = DirectCast(sender, TacticalSystem).Settings.FriendlyCountFontSize
                End If
            Next
        ElseIf propertyName = "CharacterListOffset" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.CharacterListOffset = DirectCast(sender, TacticalSystem).Settings.CharacterListOffset
                    _settings.CharacterListOffset = DirectCast(sender, TacticalSystem).Settings.CharacterListOffset
                End If
            Next
        ElseIf propertyName = "HostileCountOffset" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.HostileCountOffset = DirectCast(sender, TacticalSystem).Settings.HostileCountOffset
                    _settings.HostileCountOffset = DirectCast(sender, TacticalSystem).Settings.HostileCountOffset
                End If
            Next
        ElseIf propertyName = "FriendlyCountOffset" Then
            For Each wsi In _tacticalMapItems
                Dim ts As TacticalSystem = TryCast(wsi, TacticalSystem)
                If ts IsNot Nothing AndAlso ts.IsSelected Then
                    ts.Settings.FriendlyCountOffset = DirectCast(sender, TacticalSystem).Settings.FriendlyCountOffset
                    _settings.FriendlyCountOffset = DirectCast(sender, TacticalSystem).Settings.FriendlyCountOffset
                End If
            Next
        ElseIf propertyName = "LineThickness" Then
            ' Line thickness applies to both jump bridges and routes, but only items of the
            ' sender's own type are updated: editing a route leaves selected jump bridges
            ' unchanged, and a sender of neither type changes nothing.
            Dim jumpBridge = TryCast(sender, TacticalJumpBridge)

            If jumpBridge IsNot Nothing Then

                For Each wsi In _tacticalMapItems
                    Dim tmi As TacticalJumpBridge = TryCast(wsi, TacticalJumpBridge)
                    If tmi IsNot Nothing AndAlso tmi.IsSelected Then
                        tmi.LineThickness = jumpBridge.LineThickness
                        ' Also records the value on the map's own LineThickness property, as the
                        ' route loop below does.
                        LineThickness = jumpBridge.LineThickness
                    End If
                Next
            End If

            Dim route = TryCast(sender, TacticalRoute)

            If route IsNot Nothing Then

                For Each wsi In _tacticalMapItems
                    Dim tmi As TacticalRoute = TryCast(wsi, TacticalRoute)
                    If tmi IsNot Nothing AndAlso tmi.IsSelected Then
                        tmi.LineThickness = route.LineThickness
                        LineThickness = route.LineThickness
                    End If
                Next
            End If
        ElseIf propertyName = "DashArray" Then
            ' Dash patterns exist only on routes, so any other sender is ignored here.
            Dim route = TryCast(sender, TacticalRoute)

            If route IsNot Nothing Then
                For Each wsi In _tacticalMapItems
                    Dim tmi As TacticalRoute = TryCast(wsi, TacticalRoute)
                    If tmi IsNot Nothing AndAlso tmi.IsSelected Then
                        tmi.DashArray = route.DashArray
                        DashArray = route.DashArray
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when a workspace item has loaded; items that are not systems are ignored. The intel is
    ''' looked up by the item's name.
    ''' </summary>
    Private Sub OnWorkSpaceItemLoaded(sender As Object, e As Windows.RoutedEventArgs)
        Dim ts As TacticalSystem = TryCast(sender, TacticalSystem)

        If ts IsNot Nothing Then
            ts.IntelSystem = _intelMngr.GetSystemIntel(ts.ItemName, False)

            ' A system without intel keeps its current state; otherwise its difference from the
            ' default intel is applied through UpdateTacticalSystemState.
            If ts.IntelSystem IsNot Nothing Then
                UpdateTacticalSystemState(ts, ts.IntelSystem.GetChangeFromDefault(), True, False, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Snaps every selected system to the grid, not only the one under the mouse, so a multi-item
    ''' drag lands aligned together. Items that are not systems are never aligned here.
    ''' </summary>
    Private Sub OnWorkSpaceItemMouseUp(sender As Object, e As Windows.Input.MouseEventArgs)
        If _userSettings.AutoAlign Then
            For Each wsi In _tacticalMapItems
                Dim item As TacticalSystem = TryCast(wsi, TacticalSystem)
                If item IsNot Nothing AndAlso item.IsSelected Then
                    AlignToGridInternal(item)
                End If
            Next
        End If
    End Sub

    Private Sub OnRemoveMe(sender As Object, e As EventArgs)
        ' The sender must be a WorkSpaceItem; any other type throws InvalidCastException.
        _tacticalMapItems.Remove(DirectCast(sender, Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem))
    End Sub

#End Region

#Region "Usersettings Changed"

    Private Sub _userSettings_TacticalMapEditModeChanged(sender As Object, e As Talmedor.Util.EventArguments.PropertyChangedExtEventArgs(Of Boolean)) Handles _userSettings.TacticalMapEditModeChanged
    End Sub

#End Region

#Region "Find System Manager"
    ''' <summary>
    ''' Filter predicate for the find-system list. A filter that is blank or shorter than two
    ''' characters matches nothing, and only systems placed on this map can match. Matching is a
    ''' case-insensitive substring test: the filter "LP" matches a system named "Alpha" because
    ''' "alpha" contains "lp".
    ''' </summary>
    Public Function SystemToFindFilter(item As Near.Core.Entities.IntelEntities.IntelSolarSystem) As Boolean
        If String.IsNullOrWhiteSpace(_currentFindSystemFilter) OrElse
           _currentFindSystemFilter.Length < 2 Then
            Return False
        End If

        If Not TacticalMapContainsSystem(item) Then
            Return False
        End If

        Return item.Name.ToLowerInvariant().Contains(_currentFindSystemFilter.ToLowerInvariant())
    End Function

    ''' <summary>
    ''' Compares names exactly and case-sensitively, unlike ContainsSystem, which lowercases both
    ''' sides.
    ''' </summary>
    Private Function TacticalMapContainsSystem(item As Core.Entities.IntelEntities.IntelSolarSystem) As Boolean
        For Each wsi In _tacticalMapItems
            Dim tmi As TacticalSystem = TryCast(wsi, TacticalSystem)
            If tmi IsNot Nothing AndAlso tmi.ItemName = item.Name Then
                Return True
            End If
        Next

        Return False
    End Function


#End Region

#Region "Access Methods"
    ''' <summary>
    ''' Case-insensitive name match that counts only TacticalSystem items; an item of another type
    ''' with the same name is passed over and the scan goes on.
    ''' </summary>
    Public Function ContainsSystem(systemName As String) As Boolean
        For Each tmi In _tacticalMapItems
            If tmi.ItemName.ToLowerInvariant() = systemName.ToLowerInvariant() Then
                Dim ts As TacticalSystem = TryCast(tmi, TacticalSystem)

                If ts IsNot Nothing Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns an id not used by any current item and advances _nextId past it. On a clash it bumps
    ''' the counter and recurses, which restarts the scan. Example: with items holding ids 0, 1 and
    ''' 2 and _nextId at 0, the calls try 0, 1 and 2, return 3 and leave _nextId at 4. Each
    ''' consecutive taken id adds one level of recursion. Uniqueness is checked only against items
    ''' present now.
    ''' </summary>
    Public Function GenerateId() As Long
        ' Wraps to 0 before any use, so Long.MaxValue itself is never handed out and the increment
        ' below cannot overflow.
        If _nextId = Long.MaxValue Then
            _nextId = 0
        End If

        For Each tmi In _tacticalMapItems
            If tmi.Id = _nextId Then
                _nextId += 1
                Return GenerateId()
            End If
        Next

        Dim temp = _nextId
        _nextId += 1
        Return temp
    End Function

    ''' <summary>
    ''' Builds the data to persist from every item except TacticalSpecialItem instances, which are
    ''' never saved.
    ''' </summary>
    Public Function CreateSaveList() As List(Of TacticalMapItemDataBase)
        Dim lst As New List(Of TacticalMapItemDataBase)

        For Each item In _tacticalMapItems
            If TypeOf item IsNot TacticalSpecialItem Then
                lst.Add(item.GetSaveData)
            End If
        Next

        ' Sorting with TacticalMapItemComparer makes the saved order depend on that comparer
        ' rather than on the order of items in the collection.
        lst.Sort(New TacticalMapItemComparer)

        Return lst
    End Function

    ''' <summary>
    ''' Returns the first item with this id, whatever its type, or Nothing if none has it.
    ''' </summary>
    Private Function FindTacticalMapItem(id As Long) As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem
        For Each tmi In _tacticalMapItems
            If tmi.Id = id Then
                Return tmi
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Case-insensitive match over all item types; the first match wins, and Nothing is returned
    ''' when no item matches.
    ''' </summary>
    Private Function FindTacticalMapItem(name As String) As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem
        For Each tmi In _tacticalMapItems
            If tmi.ItemName.ToLowerInvariant() = name.ToLowerInvariant() Then
                Return tmi
            End If
        Next

        Return Nothing
    End Function

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Clipboard.SetText can throw when another process holds the clipboard open. Failures never
    ''' propagate; they are only logged, naming the holding process when it can be found.
    ''' </summary>
    Private Sub CopyToClipBoard(msg As String)
        Try
            Clipboard.SetText(msg)
        Catch ex As Exception
            Dim p = ClipboardHelper.ProcessHoldingClipboard()

            If p IsNot Nothing Then
                Log($"Couldn't open the clipboard since it's being held open by: {p.ProcessName}")
            Else
                Log("Couldn't open the clipboard.")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens the system's page, or the region map when region is True, in the default handler;
    ''' spaces become underscores, so a region "Alpha Beta" gives {_dotlan}/map/Alpha_Beta. IIf
    ''' evaluates both strings, so RegionName and ItemName are both read whatever region is. Any
    ''' failure is caught and logged.
    ''' </summary>
    Private Sub ShowDotlan(ts As TacticalSystem, Optional region As Boolean = False)
        Try
            Process.Start(New ProcessStartInfo(IIf(region, $"{_dotlan}/map/{ts.Settings.RegionName.Replace(" ", "_")}", $"{_dotlan}/system/{ts.ItemName.Replace(" ", "_")}")))
        Catch ex As Exception
            Log($"Didn't goto dotlan: {ex.Message}.")
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without a logger or with a blank message. Every message goes out with the same
    ''' fixed integer pair.
    ''' </summary>
    Private Sub Log(msg As String)
        If _logger IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(msg) Then
                _logger.Log(msg, New Integer() {27, 3})
            End If
        End If
    End Sub

#End Region

#Region "Gate Connection Check"

    Private Sub RunTacticalMapStructuresUpdate()
        ' Starts the structures update with its flag argument set to False.
        StartUpdateTacticalMapStructures(False)
    End Sub

    Private Sub StopResetStargateUserInterfaceTimer()
        ' The timer may not exist yet; stopping is skipped rather than throwing.
        If _resetStargateUserInterfaceTimer IsNot Nothing Then
            _resetStargateUserInterfaceTimer.Stop()
        End If
    End Sub

    Private Sub StartResetStargateUserInterfaceTimer()
        ' Same guard as above: with no timer, starting is a no-op.
        If _resetStargateUserInterfaceTimer IsNot Nothing Then
            _resetStargateUserInterfaceTimer.Start()
        End If
    End Sub

#End Region

#Region "GateCamp"
    Private Function GetStarGates() As StargateInformationList
        Return LoadStarGates()
    End Function

    ''' <summary>
    ''' Restarts the gate-camp check countdown from a full hour. Stop followed by Start discards the
    ''' time already elapsed on an existing timer.
    ''' </summary>
    Private Sub ResetGateCampTimer()
        If _gateCampCheckTimer IsNot Nothing Then
            _gateCampCheckTimer.Stop()
            _gateCampCheckTimer.Start()
        Else
            ' Created lazily on first use. A DispatcherTimer built this way belongs to the
            ' dispatcher of the calling thread.
            _gateCampCheckTimer = New DispatcherTimer With {.Interval = TimeSpan.FromHours(1)}
            _gateCampCheckTimer.Start()
        End If
    End Sub

#End Region

End Class
End Namespace
