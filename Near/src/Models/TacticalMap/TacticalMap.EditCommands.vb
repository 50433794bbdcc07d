' Implements the map's editing commands as relay commands whose CanExecute checks read the current
' selection fields and whose Execute handlers build or rewire map items. Adding a system creates a
' TacticalSystem, links it by new gates to each one-jump neighbour already on the map, and appends
' the system and then its gates to _tacticalMapItems; adding a region repeats that for every
' stored system of the region. Bridges and routes join two map items found by name, and the edit
' commands move either end of an existing bridge or route. Each handler ends by clearing its
' selection fields and raising ClearInfo with a label naming the input that was reset.
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Essence.Core
Imports Essence.Tables.Map
Imports Near.Core
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NearEntities
Imports Exceptionless
Imports Near.Models.Characters
Imports Near.Models.Station
Imports Near.Services.Core.Models.ESI.Universe
Imports Talmedor.Collections
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Util
Imports Talmedor.Util.Commands

Namespace Models.TacticalMap
    Partial Public Class TacticalMap
        Inherits NotifyPropertyChangedExtObject


        ' Selected item variables


        'Jump Bridge

        'Route

        'Edit jump bridge

        'Structures


        '------------ Commands --------------

        'Tactical Map Commands
#Region "Add Tactical System Command"

        ''' <summary>
        ''' Enabled only while a system is selected; Execute passes that system's name and region
        ''' together with the shared _settings object.
        ''' </summary>
        Public Property AddTacticalSystemCommand As New VoidRelayCommand(AddressOf AddTacticalSystemCommand_Execute, AddressOf AddTacticalSystemCommand_CanExecute)

        Private Sub AddTacticalSystemCommand_Execute()
            AddTacticalSystemInternal(_currentSystem.Name, _currentSystem.RegionName, _settings)
        End Sub

        Private Function AddTacticalSystemCommand_CanExecute() As Boolean
            Return _currentSystem IsNot Nothing
        End Function

        ''' <summary>
        ''' Resets the system selection so the add command disables again, and empties the region
        ''' name that AddTacticalSystemInternal wrote into _settings; the "System" label on
        ''' ClearInfo tells listeners which input to clear.
        ''' </summary>
        Private Sub ClearSystemInfo()
            CurrentSystem = Nothing
            _settings.RegionName = String.Empty
            RaiseEvent ClearInfo(Me, "System")
        End Sub

        ''' <summary>
        ''' Builds the system, wires gates only to neighbours already on the map, then adds
        ''' everything to the map. Example: adding X to an empty map makes no gate; adding its
        ''' neighbour Y afterwards finds X and creates one gate named Y_to_X during Y's call.
        ''' </summary>
        Private Sub AddTacticalSystemInternal(ByVal systemName As String, ByVal regionName As String,
                                              ByVal tsSettings As TacticalSystemSettings)
            ' The region is stored on _settings first, which is the same object both callers here
            ' pass as tsSettings, so it is set before the TacticalSystem constructor receives it.
            _settings.RegionName = regionName

            Dim ownSys As New TacticalSystem(GenerateId(), systemName, tsSettings)

            ' If the data core is not loaded yet, it is polled up to 10 times at 50 ms intervals,
            ' blocking the calling thread for at most about half a second.
            If _myCore Is Nothing Then
                For attempt As Integer = 0 To 9
                    Thread.Sleep(50)

                    If _myCore IsNot Nothing Then
                        Exit For
                    End If
                Next
            End If

            ' Without the core the system is still added, only without any gates; this just logs
            ' that outcome.
            If _myCore Is Nothing Then
                Log("Could not auto-connect the system as the DataCore has not been loaded yet!")
            End If

            Dim connectingGates As New List(Of TacticalGate)

            Dim foundSystem As SolarSystem = Nothing

            ' Only the list stored under key 1 of the jump-range result is read; if that key is
            ' absent, or the name is not found, no gates are made.
            If _myCore IsNot Nothing AndAlso _myCore.Browser.TryFindSolarSystemByName(systemName, foundSystem) Then

                Dim connectedSystems =
                        _myCore.Browser.SystemsInJumpRange(1, foundSystem)

                If connectedSystems.ContainsKey(1) Then
                    For Each neighbourSystem As SolarSystem In connectedSystems(1)
                        ' Each neighbour is matched against map items by name, and neighbours not
                        ' yet on the map are skipped.
                        Dim connectedItem = FindTacticalMapItem(CType(neighbourSystem, Celestial).Name)

                        If connectedItem IsNot Nothing Then
                            Dim newGate As New TacticalGate(GenerateId(),
                                                            $"{ownSys.ItemName}_to_{connectedItem.ItemName}",
                                                            ownSys.GetMidPoint(), connectedItem.GetMidPoint(),
                                                            _settings.LineThickness)

                            'Connect both systems to the Gate
                            ownSys.Connect(newGate, 0)
                            connectedItem.Connect(newGate, 0)

                            'Connect both Gates to the system
                            newGate.Connect(ownSys, 0)
                            ' The gate holds the new system at index 0 and the neighbour at index
                            ' 1, the same end order that bridges and routes use.
                            newGate.Connect(connectedItem, 1)

                            connectingGates.Add(newGate)
                        End If
                    Next
                End If
            End If

            'Add structures
            ownSys.UpdateStructures(_publicStructures, _privateStructures)

            'Add all items to the map
            _tacticalMapItems.Add(ownSys)

            ' Gates are appended after their system, so the map list holds the system before any
            ' gate that references it.
            For Each gate In connectingGates
                _tacticalMapItems.Add(gate)
            Next

            ' Asks WPF to re-run every CanExecute check, so command-bound controls refresh after
            ' the map changed.
            CommandManager.InvalidateRequerySuggested()
            ClearSystemInfo()
        End Sub

#End Region

#Region "Add Tactical Region Command"

        Public Property AddRegionCommand As New VoidRelayCommand(AddressOf AddRegionCommand_Execute, AddressOf AddRegionCommand_CanExecute)

        Private Sub AddRegionCommand_Execute()

            ' Each stored system whose region equals the selected one is added in turn. Because
            ' every call adds to _tacticalMapItems before the next, later systems get gates to
            ' earlier ones of the same region, and each call also runs ClearSystemInfo, clearing
            ' CurrentSystem.
            For Each sys In _userSettings.Systems
                If sys.RegionName = _currentRegion Then
                    AddTacticalSystemInternal(sys.Name, sys.RegionName, _settings)
                End If
            Next

            ClearRegionInfo()
        End Sub

        ''' <summary>
        ''' Enabled only for a region name that is neither empty nor whitespace.
        ''' </summary>
        Private Function AddRegionCommand_CanExecute() As Boolean
            Return Not String.IsNullOrWhiteSpace(_currentRegion)
        End Function

        Private Sub ClearRegionInfo()
            CurrentRegion = String.Empty
            RaiseEvent ClearInfo(Me, "Region")
        End Sub

#End Region

#Region "Add Tactical Jump Bridge Command"

        Public Property AddTacticalJumpBridgeCommand As New VoidRelayCommand(AddressOf AddTacticalJumpBridgeCommand_Execute, AddressOf AddTacticalJumpBridgeCommand_CanExecute)

        Private Sub AddTacticalJumpBridgeCommand_Execute()
            ' Both selected systems are looked up on the map by name; if either is absent, the
            ' selection is cleared and nothing is added.
            Dim workSpaceItemA = FindTacticalMapItem(_currentSystemJbA.Name)
            Dim workSpaceItemB = FindTacticalMapItem(_currentSystemJbB.Name)

            If workSpaceItemA Is Nothing OrElse workSpaceItemB Is Nothing Then
                ClearJumpBridgeInfo()
                Return
            End If

            ' Named JB_<A>_to_<B>, e.g. JB_X_to_Y, and drawn with the _lineThickness field rather
            ' than _settings.LineThickness as gates are.
            Dim ownJb As New TacticalJumpBridge(GenerateId(), $"JB_{workSpaceItemA.ItemName}_to_{workSpaceItemB.ItemName}",
                                                workSpaceItemA.GetMidPoint(), workSpaceItemB.GetMidPoint(),
                                                _lineThickness)

            'Connect both systems to the Jump Bridge
            workSpaceItemA.Connect(ownJb, 0)
            workSpaceItemB.Connect(ownJb, 0)

            'Connect both Jump Bridges to the system
            ownJb.Connect(workSpaceItemA, 0)
            ' A sits at index 0 and B at index 1; EditJumpBridgeCommand_Execute reads the old ends
            ' back by these indexes.
            ownJb.Connect(workSpaceItemB, 1)

            'Add all items to the map
            _tacticalMapItems.Add(ownJb)

            CommandManager.InvalidateRequerySuggested()
            ClearJumpBridgeInfo()
        End Sub

        ''' <summary>
        ''' Needs two distinct selected objects; the check is by reference, so two different objects
        ''' carrying the same name still pass.
        ''' </summary>
        Private Function AddTacticalJumpBridgeCommand_CanExecute() As Boolean
            If _currentSystemJbA Is Nothing OrElse _currentSystemJbB Is Nothing OrElse
               _currentSystemJbA Is _currentSystemJbB Then
                Return False
            End If

            Return True
        End Function

        Private Sub ClearJumpBridgeInfo()
            CurrentSystemJbA = Nothing
            CurrentSystemJbB = Nothing
            RaiseEvent ClearInfo(Me, "Jump Bridge")
        End Sub

#End Region

#Region "Edit Jump Bridge Command"

        Public Property EditJumpBridgeCommand As New VoidRelayCommand(AddressOf EditJumpBridgeCommand_Execute, AddressOf EditJumpBridgeCommand_CanExecute)

        Private Sub EditJumpBridgeCommand_Execute()
            ' The old ends are the first item under index 0 (end A) and under index 1 (end B) of
            ' the bridge's connection list, matching the order set when the bridge was created.
            Dim oldWorkSpaceItemA = FindTacticalMapItem(CurrentEditJumpBridge.ConnectedItems(0).Item2(0).ItemName)
            Dim oldWorkSpaceItemB = FindTacticalMapItem(CurrentEditJumpBridge.ConnectedItems(1).Item2(0).ItemName)
            Dim newWorkSpaceItemA = FindTacticalMapItem(_currentSystemJbAEdit.Name)
            Dim newWorkSpaceItemB = FindTacticalMapItem(_currentSystemJbBEdit.Name)

            ' If either new end is not on the map, the edit is abandoned and the bridge keeps its
            ' old links.
            If newWorkSpaceItemA Is Nothing OrElse newWorkSpaceItemB Is Nothing Then
                ClearJumpBridgeEditInfo()
                Return
            End If

            'Disconnect from old systems
            If oldWorkSpaceItemA IsNot newWorkSpaceItemA Then
                ' Each end is rewired only if its target changed, so moving just B leaves A's
                ' links untouched; all disconnects run before any connect.
                oldWorkSpaceItemA.Disconnect(_currentEditJumpBridge)
                _currentEditJumpBridge.Disconnect(oldWorkSpaceItemA)
            End If

            If oldWorkSpaceItemB IsNot newWorkSpaceItemB Then
                oldWorkSpaceItemB.Disconnect(_currentEditJumpBridge)
                _currentEditJumpBridge.Disconnect(oldWorkSpaceItemB)
            End If

            'Connect to new systems
            If oldWorkSpaceItemA IsNot newWorkSpaceItemA Then
                ' The new A goes back to index 0 and the new B to index 1, keeping the order later
                ' edits read, and each new end system then refreshes its connected items.
                newWorkSpaceItemA.Connect(_currentEditJumpBridge, 0)
                _currentEditJumpBridge.Connect(newWorkSpaceItemA, 0)

                newWorkSpaceItemA.UpdateConnectedItems()
            End If

            If oldWorkSpaceItemB IsNot newWorkSpaceItemB Then
                newWorkSpaceItemB.Connect(_currentEditJumpBridge, 0)
                _currentEditJumpBridge.Connect(newWorkSpaceItemB, 1)

                newWorkSpaceItemB.UpdateConnectedItems()
            End If

            ' The bridge is deselected and the edit inputs cleared; WorkSpaceItemPropertyEdited
            ' then tells listeners that an edit took place.
            _currentEditJumpBridge.IsSelected = False

            ClearJumpBridgeEditInfo()
            RaiseEvent WorkSpaceItemPropertyEdited(Me, New WorkSpaceItemPropertyEditedEventArgs("Jump Bridge Edit"))
        End Sub

        ''' <summary>
        ''' Disabled unless two different systems are chosen and at least one name differs from the
        ''' stored original ends. Example: for a bridge X–Y, choosing X and Y keeps it disabled;
        ''' choosing X and Z enables it, and Execute then rewires only end B.
        ''' </summary>
        Private Function EditJumpBridgeCommand_CanExecute() As Boolean
            If _currentSystemJbAEdit Is Nothing OrElse _currentSystemJbBEdit Is Nothing OrElse
               _currentSystemJbAEdit Is _currentSystemJbBEdit OrElse
               (_currentSystemJbAEdit.Name = _currentSystemAEdit AndAlso _currentSystemJbBEdit.Name = _currentSystemBEdit) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Besides the selections, this empties the stored original end names that the CanExecute
        ''' comparison uses.
        ''' </summary>
        Private Sub ClearJumpBridgeEditInfo()
            CurrentEditJumpBridge = Nothing
            CurrentSystemJbAEdit = Nothing
            CurrentSystemJbBEdit = Nothing
            _currentSystemAEdit = String.Empty
            _currentSystemBEdit = String.Empty
            RaiseEvent ClearInfo(Me, "Jump Bridge Edit")
        End Sub

#End Region

#Region "Add Tactical Route Command"

        Public Property AddTacticalRouteCommand As New VoidRelayCommand(AddressOf AddTacticalRouteCommand_Execute, AddressOf AddTacticalRouteCommand_CanExecute)

        Private Sub AddTacticalRouteCommand_Execute()
            ' Follows the same flow as the bridge add, but the route also takes _dashArray and is
            ' named Route_<A>_to_<B>.
            Dim workSpaceItemA = FindTacticalMapItem(_currentSystemRouteA.Name)
            Dim workSpaceItemB = FindTacticalMapItem(_currentSystemRouteB.Name)

            If workSpaceItemA Is Nothing OrElse workSpaceItemB Is Nothing Then
                ClearRouteInfo()
                Return
            End If

            Dim ownRoute As New TacticalRoute(GenerateId(), $"Route_{workSpaceItemA.ItemName}_to_{workSpaceItemB.ItemName}",
                                              workSpaceItemA.GetMidPoint(), workSpaceItemB.GetMidPoint(),
                                              _lineThickness, _dashArray)

            'Connect both systems to the Route
            workSpaceItemA.Connect(ownRoute, 0)
            workSpaceItemB.Connect(ownRoute, 0)

            'Connect the Route to both systems
            ownRoute.Connect(workSpaceItemA, 0)
            ' End A at index 0 and end B at index 1 is the order EditRouteCommand_Execute relies
            ' on.
            ownRoute.Connect(workSpaceItemB, 1)

            'Add all items to the map
            _tacticalMapItems.Add(ownRoute)

            CommandManager.InvalidateRequerySuggested()
            ClearRouteInfo()
        End Sub

        ''' <summary>
        ''' Same rule as for bridges: two distinct selected objects, compared by reference.
        ''' </summary>
        Private Function AddTacticalRouteCommand_CanExecute() As Boolean
            If _currentSystemRouteA Is Nothing OrElse _currentSystemRouteB Is Nothing OrElse
               _currentSystemRouteA Is _currentSystemRouteB Then
                Return False
            End If

            Return True
        End Function

        Private Sub ClearRouteInfo()
            CurrentSystemRouteA = Nothing
            CurrentSystemRouteB = Nothing
            RaiseEvent ClearInfo(Me, "Route")
        End Sub

#End Region

#Region "Edit Route Command"

        Public Property EditRouteCommand As New VoidRelayCommand(AddressOf EditRouteCommand_Execute, AddressOf EditRouteCommand_CanExecute)

        Private Sub EditRouteCommand_Execute()
            ' Mirrors the bridge edit: the old ends come from indexes 0 and 1 of the route's
            ' connection list, and only ends whose target changed are disconnected and
            ' reconnected.
            Dim oldWorkSpaceItemA = FindTacticalMapItem(CurrentEditRoute.ConnectedItems(0).Item2(0).ItemName)
            Dim oldWorkSpaceItemB = FindTacticalMapItem(CurrentEditRoute.ConnectedItems(1).Item2(0).ItemName)
            Dim newWorkSpaceItemA = FindTacticalMapItem(_currentSystemRouteAEdit.Name)
            Dim newWorkSpaceItemB = FindTacticalMapItem(_currentSystemRouteBEdit.Name)

            If newWorkSpaceItemA Is Nothing OrElse newWorkSpaceItemB Is Nothing Then
                ClearRouteEditInfo()
                Return
            End If

            'Disconnect from old systems
            If oldWorkSpaceItemA IsNot newWorkSpaceItemA Then
                oldWorkSpaceItemA.Disconnect(_currentEditRoute)
                _currentEditRoute.Disconnect(oldWorkSpaceItemA)
            End If

            If oldWorkSpaceItemB IsNot newWorkSpaceItemB Then
                oldWorkSpaceItemB.Disconnect(_currentEditRoute)
                _currentEditRoute.Disconnect(oldWorkSpaceItemB)
            End If

            'Connect to new systems
            If oldWorkSpaceItemA IsNot newWorkSpaceItemA Then
                newWorkSpaceItemA.Connect(_currentEditRoute, 0)
                _currentEditRoute.Connect(newWorkSpaceItemA, 0)

                newWorkSpaceItemA.UpdateConnectedItems()
            End If

            If oldWorkSpaceItemB IsNot newWorkSpaceItemB Then
                newWorkSpaceItemB.Connect(_currentEditRoute, 0)
                _currentEditRoute.Connect(newWorkSpaceItemB, 1)

                newWorkSpaceItemB.UpdateConnectedItems()
            End If

            _currentEditRoute.IsSelected = False

            ClearRouteEditInfo()
            RaiseEvent WorkSpaceItemPropertyEdited(Me, New WorkSpaceItemPropertyEditedEventArgs("Route Edit"))
        End Sub

        ''' <summary>
        ''' The original end names are held in _currentRouteSystemAEdit and
        ''' _currentRouteSystemBEdit; if both chosen names match them, the command stays disabled.
        ''' </summary>
        Private Function EditRouteCommand_CanExecute() As Boolean
            If _currentSystemRouteAEdit Is Nothing OrElse _currentSystemRouteBEdit Is Nothing OrElse
               _currentSystemRouteAEdit Is _currentSystemRouteBEdit OrElse
               (_currentSystemRouteAEdit.Name = _currentRouteSystemAEdit AndAlso
                _currentSystemRouteBEdit.Name = _currentRouteSystemBEdit) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Also empties the stored original route end names, so the next edit starts from a blank
        ''' comparison.
        ''' </summary>
        Private Sub ClearRouteEditInfo()
            CurrentEditRoute = Nothing
            CurrentSystemRouteAEdit = Nothing
            CurrentSystemRouteBEdit = Nothing
            _currentRouteSystemAEdit = String.Empty
            _currentRouteSystemBEdit = String.Empty
            RaiseEvent ClearInfo(Me, "Route Edit")
        End Sub

#End Region

#Region "Align To Grid Command"

        Public Property AlignToGridCommand As New VoidRelayCommand(AddressOf AlignToGridCommand_Execute, AddressOf AlignToGridCommand_CanExecute)

        Private Sub AlignToGridCommand_Execute()

            ' With _updateForAll, every TacticalSystem on the map is snapped and other item types
            ' are skipped; otherwise only the system being edited is snapped.
            If _updateForAll Then
                For Each item As WorkSpaceItem In _tacticalMapItems
                    Dim ts As TacticalSystem = TryCast(item, TacticalSystem)
                    If ts IsNot Nothing Then
                        AlignToGridInternal(ts)
                    End If
                Next
            Else
                AlignToGridInternal(_currentEditSystem)
            End If
        End Sub

        ''' <summary>
        ''' Enabled only while a system is being edited, even when _updateForAll would snap every
        ''' system.
        ''' </summary>
        Private Function AlignToGridCommand_CanExecute() As Boolean
            Return _currentEditSystem IsNot Nothing
        End Function

        ''' <summary>
        ''' Rounds the current position to the nearest multiple of 100 and writes it to the system's
        ''' settings. Math.Round rounds halves to even: X=149 gives 1.49→1→100, X=250 gives
        ''' 2.5→2→200, and X=350 gives 3.5→4→400.
        ''' </summary>
        Private Sub AlignToGridInternal(ByVal ts As TacticalSystem)
            ts.Settings.X = Math.Round(ts.X / 100) * 100
            ts.Settings.Y = Math.Round(ts.Y / 100) * 100
        End Sub

#End Region

#Region "Disconnect Gates Command"

        ''' <summary>
        ''' Exposes gate disconnection as a bindable command, in the same pattern as the commands
        ''' above.
        ''' </summary>
        Public Property DisconnectGatesCommand As New VoidRelayCommand(AddressOf DisconnectGatesCommand_Execute, AddressOf DisconnectGatesCommand_CanExecute)

#End Region

    End Class
End Namespace
