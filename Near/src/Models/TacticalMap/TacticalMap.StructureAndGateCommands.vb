' Provides the tactical map's command handlers for stargate links, private and public structure
' lists, structure and gate-camp popups and system search, plus the constructor that stores the
' injected services. Most commands are relay-command properties whose CanExecute methods read
' shared fields such as _currentEditSystem, the two operation-in-progress flags and the current
' selections. Their Execute methods change _tacticalMapItems, which the workspace shows, or
' _privateStructures, which is then saved and mirrored onto matching TacticalSystem items. Running
' public-structure and stargate operations are stopped through the _ct and _ctGates cancellation
' sources. Popups are scaled by the inverse of the workspace content scale and added while
' workspace expansion is switched off.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports Near.Core
Imports Talmedor.Collections
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Util.Commands
Imports Near.Core.Entities.Enums
Imports Near.Services.Core.Models.ESI.Universe
Imports System.Collections.Concurrent
Imports Talmedor.Extensions
Imports System.Windows.Threading.DispatcherPriority
Imports System.Windows.Controls
Imports Near.Models.Interfaces
Imports Near.Extensions
Imports Essence.Core
Imports Essence.Tables.Map
Imports Talmedor.Deployment

Namespace Models.TacticalMap
    Partial Public Class TacticalMap
        Inherits Talmedor.Util.NotifyPropertyChangedExtObject

        ''' <summary>
        ''' Disconnects every TacticalGate attached to the system being edited, then removes those
        ''' gates from the map. Walking Item2 backwards keeps the indices valid if
        ''' DisconnectMeFromAll shrinks that list.
        ''' </summary>
        Private Sub DisconnectGatesCommand_Execute()
            Dim toRemove As New List(Of WorkSpaceItem)
            For Each kvp In _currentEditSystem.ConnectedItems
                For i As Integer = kvp.Value.Item2.Count - 1 To 0 Step -1
                    Dim gate As TacticalGate = TryCast(kvp.Value.Item2(i), TacticalGate)
                    If gate IsNot Nothing Then
                        gate.DisconnectMeFromAll()
                        toRemove.Add(gate)
                    End If
                Next
            Next
            ' Map removal waits until every gate is disconnected, so _tacticalMapItems is not
            ' changed while ConnectedItems is being enumerated.
            For Each item In toRemove
                _tacticalMapItems.Remove(item)
            Next
        End Sub
        ''' <summary>
        ''' Enabled only while a system is in edit mode.
        ''' </summary>
        Private Function DisconnectGatesCommand_CanExecute() As Boolean
            Return _currentEditSystem IsNot Nothing
        End Function

        ''' <summary>
        ''' Ten-second dispatcher timer, so its Tick is raised on the UI thread. WithEvents lets a
        ''' Handles clause receive that Tick.
        ''' </summary>
        Private WithEvents _resetStructuresUserInterfaceTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(10)}

        ''' <summary>
        ''' Refresh and recreate share one guard, so neither can start while a public-structure
        ''' operation is running.
        ''' </summary>
        Public Property RefreshPublicStructuresCommand As New VoidRelayCommand(AddressOf RefreshPublicStructuresCommand_Execute, AddressOf RefreshPublicStructuresCommand_CanExecute)
        Private Function RefreshPublicStructuresCommand_CanExecute() As Boolean
            Return Not _publicStructureOperationInProgress
        End Function

        Public Property RecreatePublicStructuresCommand As New VoidRelayCommand(AddressOf RecreatePublicStructuresCommand_Execute, AddressOf RecreatePublicStructuresCommand_CanExecute)
        Private Function RecreatePublicStructuresCommand_CanExecute() As Boolean
            Return Not _publicStructureOperationInProgress
        End Function

        ''' <summary>
        ''' Enabled in exactly the opposite state to refresh and recreate, so only cancel is
        ''' available during an operation.
        ''' </summary>
        Public Property CancelPublicStructureOperationCommand As New VoidRelayCommand(AddressOf CancelPublicStructureOperationCommand_Execute, AddressOf CancelPublicStructureOperationCommand_CanExecute)
        Private Sub CancelPublicStructureOperationCommand_Execute()
            ' The guard skips a repeated cancel. Passing False makes every registered callback
            ' run, with any exceptions gathered, instead of stopping at the first exception.
            If _ct IsNot Nothing AndAlso Not _ct.IsCancellationRequested Then
                _ct.Cancel(False)
            End If
        End Sub
        Private Function CancelPublicStructureOperationCommand_CanExecute() As Boolean
            Return _publicStructureOperationInProgress
        End Function

        Public Property AddPrivateStructureCommand As New VoidRelayCommand(AddressOf AddPrivateStructureCommand_Execute, AddressOf AddPrivateStructureCommand_CanExecute)
        ''' <summary>
        ''' Builds the new entry on a clone, so the form object stays unchanged until
        ''' ResetPrivateStructureValues replaces it. Blank fields are filled from the current system
        ''' and type selections.
        ''' </summary>
        Private Sub AddPrivateStructureCommand_Execute()
            Dim si As StructureInfo = _newPrivateStructure.Clone

            If String.IsNullOrWhiteSpace(si.SolarSystemName) Then
                si.SolarSystemName = _currentStructureInfoSystem.Name
            End If

            ' A zero system id is resolved from the system name. If the lookup fails, the id stays
            ' 0 and the entry is still stored.
            If si.SolarSystemId = 0 Then
                Dim ss As SolarSystem = Nothing
                If _myCore.Browser.TryFindSolarSystemByName(si.SolarSystemName, ss) Then
                    si.SolarSystemId = ss.ItemId
                End If
            End If

            If si.TypeId = 0 Then
                si.TypeId = _selectedStructureInfoType.TypeId
            End If

            If String.IsNullOrWhiteSpace(si.TypeName) Then
                si.TypeName = _selectedStructureInfoType.TypeName
            End If

            si.IsPublic = False

            ' GetPartial returns an existing entry with the same system and structure name that is
            ' not already equal to si.
            Dim [partial] As StructureInfo = GetPartial(si)

            ' With no name match, si is added unless the list already contains it.
            If [partial] Is Nothing Then
                If Not _privateStructures.Contains(si) Then _privateStructures.Add(si)
            Else
                ' A matching entry with StructureId 0 is replaced by the new one. A match with a
                ' real id wins, and the method returns without clearing the form or saving.
                If [partial].StructureId = 0 Then
                    _privateStructures.Remove([partial])
                    _privateStructures.Add(si)
                Else
                    Return
                End If
            End If

            ' Clearing the form also clears the chosen type and system, so
            ' AddPrivateStructureCommand_CanExecute is false until the user selects them again.
            ResetPrivateStructureValues()
            SavePrivateStructures()

            ' Map systems are matched by name, not id, so every TacticalSystem whose ItemName
            ' equals the name gets the structure.
            For Each item In _tacticalMapItems
                If TypeOf item Is TacticalSystem Then
                    If CType(item, TacticalSystem).ItemName = si.SolarSystemName Then
                        CType(item, TacticalSystem).AddStructure(si)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Needs a chosen system, a non-blank name and a chosen structure type.
        ''' </summary>
        Private Function AddPrivateStructureCommand_CanExecute() As Boolean
            Return _currentStructureInfoSystem IsNot Nothing AndAlso
                Not String.IsNullOrWhiteSpace(_newPrivateStructure.Name) AndAlso
                _selectedStructureInfoType IsNot Nothing
        End Function

        Private Sub ResetPrivateStructureValues()
            NewPrivateStructure = New StructureInfo
            SelectedStructureInfoType = Nothing
            CurrentStructureInfoSystem = Nothing
            CurrentSystemFilter = String.Empty
        End Sub

        ''' <summary>
        ''' Returns Nothing when si is already in the list by StructureInfo equality. Otherwise it
        ''' returns the first entry with the same SolarSystemName and StructureName. Example: the
        ''' list holds system "A", structure "X", id 0, and si has the same names but a different
        ''' type. The list does not contain si, so that entry is returned and then replaced by the
        ''' caller.
        ''' </summary>
        Private Function GetPartial(si As StructureInfo) As StructureInfo
            If Not _privateStructures.Contains(si) Then
                For Each s In _privateStructures
                    If s.SolarSystemName = si.SolarSystemName AndAlso
                        s.StructureName = si.StructureName Then
                        Return s
                    End If
                Next
                Return Nothing
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' The AndAlso chain stops at the first missing object, so the command is disabled rather
        ''' than failing when there is no manager, listener set or active listener, and also when
        ''' the active listener is not authorized.
        ''' </summary>
        Public Property AddCurrentPrivateStructureCommand As New VoidRelayCommand(AddressOf AddCurrentPrivateStructureCommand_Execute, AddressOf AddCurrentPrivateStructureCommand_CanExecute)
        Private Function AddCurrentPrivateStructureCommand_CanExecute() As Boolean
            Return _nearManager IsNot Nothing AndAlso
                _nearManager.Listeners IsNot Nothing AndAlso
                _nearManager.Listeners.ActiveListener IsNot Nothing AndAlso
                _nearManager.Listeners.ActiveListener.Authorization.IsAuthorized
        End Function

        Public Property RemovePrivateStructureCommand As New VoidRelayCommand(AddressOf RemovePrivateStructureCommand_Execute, AddressOf RemovePrivateStructureCommand_CanExecute)
        ''' <summary>
        ''' Removes the selected structure from every map system with the same name, then from the
        ''' stored list. The selection field is cleared directly before the list is saved.
        ''' </summary>
        Private Sub RemovePrivateStructureCommand_Execute()
            If _selectedPrivateStructure IsNot Nothing Then
                For Each item In _tacticalMapItems
                    If TypeOf item Is TacticalSystem AndAlso
                        CType(item, TacticalSystem).ItemName = _selectedPrivateStructure.SolarSystemName Then
                        CType(item, TacticalSystem).RemoveStructure(_selectedPrivateStructure)
                    End If
                Next
                _privateStructures.Remove(_selectedPrivateStructure)
                _selectedPrivateStructure = Nothing
                SavePrivateStructures()
            End If
        End Sub
        Private Function RemovePrivateStructureCommand_CanExecute() As Boolean
            Return _selectedPrivateStructure IsNot Nothing
        End Function

        Public Property StructureInfoCommand As New RelayCommand(Of Object())(AddressOf StructureInfoCommand_Execute)

        ''' <summary>
        ''' objs(0) must be a Border inside the system's visual and objs(1) the TacticalSystem.
        ''' Anything else is ignored.
        ''' </summary>
        Private Sub StructureInfoCommand_Execute(ByVal objs As Object())
            If objs IsNot Nothing AndAlso objs.Count >= 2 Then
                Dim systemBorder As Border = TryCast(objs(0), Border)
                Dim tacSystem As TacticalSystem = TryCast(objs(1), TacticalSystem)
                If systemBorder IsNot Nothing AndAlso tacSystem IsNot Nothing Then
                    ' Only one structure popup is allowed per system, matched by the system's
                    ' Id.
                    Dim exists = _tacticalMapItems.FirstOrDefault(
                        Function(i) TypeOf i Is TacticalStructurePopup AndAlso CType(i, TacticalStructurePopup).TacticalSystem.Id = tacSystem.Id)

                    If exists Is Nothing Then
                        ' The border's offset inside the system is added to the system's map
                        ' position, giving the border's map coordinates.
                        Dim borderpostion = systemBorder.TransformToAncestor(tacSystem).Transform(New Point(0, 0))
                            Dim p = New Point(tacSystem.X, tacSystem.Y)
                            Dim np = New Point(p.X + borderpostion.X, p.Y + borderpostion.Y)
                            ' The inverse scale keeps the popup the same size on screen at any
                            ' zoom. Example: ContentScale 2 gives 0.5, so a 300-wide popup is
                            ' placed 300*0.5+5 = 155 map units left of the border and drawn at
                            ' half size.
                            Dim oppositeScale As Double = 1 / Ws.ContentScale
                            Dim pop As New TacticalStructurePopup(GenerateId, $"{tacSystem.ItemName} - StructureInfo", np.X - (_userSettings.StructureInfoPopupWidth * oppositeScale) - 5, np.Y, _userSettings.StructureInfoPopupWidth, _userSettings.StructureInfoPopupHeight, tacSystem, _userSettings.FontSizeStructureInfoPopup)
                            Dim transforms As New TransformGroup
                            transforms.Children.Add(New ScaleTransform(oppositeScale, oppositeScale))
                            pop.RenderTransform = transforms

                            ' When auto-close is enabled, the popup removes itself after
                            ' CloseStructureInfoPopupDelay seconds.
                            If _userSettings.AutomaticallyCloseStructureInfoPopup Then
                                pop.StartAutoRemoval(TimeSpan.FromSeconds(_userSettings.CloseStructureInfoPopupDelay))
                            End If

                            ' Keep this pair balanced, so expansion is switched back on after the
                            ' popup is added.
                            Ws.SetExpansion(False)
                            _tacticalMapItems.Add(pop)
                            Ws.SetExpansion(True)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Ten-second dispatcher timer for the stargate side, declared WithEvents like the
        ''' structure timer.
        ''' </summary>
        Private WithEvents _resetStargateUserInterfaceTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(10)}

        Public Property RetrieveStargateInformationCommand As New VoidRelayCommand(AddressOf RetrieveStargateInformationCommand_Execute, AddressOf RetrieveStargateInformationCommand_CanExecute)
        Private Function RetrieveStargateInformationCommand_CanExecute() As Boolean
            Return Not _stargateOperationInProgress
        End Function

        Public Property CancelStargateInformationCommand As New VoidRelayCommand(AddressOf CancelStargateInformationCommand_Execute, AddressOf CancelStargateInformationCommand_CanExecute)
        ''' <summary>
        ''' The same single-cancel guard as the public-structure cancel, applied to _ctGates.
        ''' </summary>
        Private Sub CancelStargateInformationCommand_Execute()
            If _ctGates IsNot Nothing AndAlso Not _ctGates.IsCancellationRequested Then
                _ctGates.Cancel(False)
            End If
        End Sub
        Private Function CancelStargateInformationCommand_CanExecute() As Boolean
            Return _stargateOperationInProgress
        End Function

        Public Property GateCampInfoCommand As New RelayCommand(Of Object())(AddressOf GateCampInfoCommand_Execute)

        ''' <summary>
        ''' Opens at most one gate-camp popup per gate id, and only for gates currently marked
        ''' camped. It is placed 15 units, plus the scaled popup width, left of the gate line's
        ''' midpoint.
        ''' </summary>
        Private Sub GateCampInfoCommand_Execute(ByVal objs As Object())
            If objs IsNot Nothing AndAlso objs.Count >= 2 Then
                Dim gateLine As Line = TryCast(objs(0), Line)
                Dim tacGate As TacticalGate = TryCast(objs(1), TacticalGate)
                If gateLine IsNot Nothing AndAlso tacGate IsNot Nothing AndAlso tacGate.IsGateCamped Then

                    'Check if the popup already exists, if so, do not open a new one.
                    Dim exists = TacticalMapItems.FirstOrDefault(
                        Function(i) TypeOf i Is TacticalGateCampPopup AndAlso CType(i, TacticalGateCampPopup).TacticalGate.Id = tacGate.Id)

                    If exists Is Nothing Then
                        Dim oppositeScale As Double = 1 / Ws.ContentScale
                        Dim pop As New TacticalGateCampPopup(GenerateId, $"{tacGate.ItemName} - GateCamp", tacGate.GetMidPoint.X - (_userSettings.GateCampInfoPopupWidth * oppositeScale) - 15, tacGate.GetMidPoint.Y, _userSettings.GateCampInfoPopupWidth, _userSettings.GateCampInfoPopupHeight, tacGate, _userSettings.FontSizeGateCampInfoPopup)
                        Dim transforms As New TransformGroup
                        transforms.Children.Add(New ScaleTransform(oppositeScale, oppositeScale))
                        pop.RenderTransform = transforms

                        If _userSettings.AutomaticallyCloseGateCampInfoPopup Then
                            pop.StartAutoRemoval(TimeSpan.FromSeconds(_userSettings.CloseGateCampInfoPopupDelay))
                        End If

                        Ws.SetExpansion(False)
                        TacticalMapItems.Add(pop)
                        Ws.SetExpansion(True)
                    End If
                End If
            End If
        End Sub

        Public Property OpenZkbGateCampCommand As New RelayCommand(Of Object())(AddressOf OpenZkbGateCampCommand_Execute, AddressOf OpenZkbGateCampCommand_CanExecute)
        ''' <summary>
        ''' objs(0) is converted to Integer late-bound. Nothing becomes 0, which is rejected below.
        ''' </summary>
        Private Sub OpenZkbGateCampCommand_Execute(objs() As Object)
            If objs IsNot Nothing AndAlso objs.Count >= 2 Then
                Dim gateNr As Integer = objs(0)
                Dim tacGate As TacticalGate = TryCast(objs(1), TacticalGate)

                If gateNr = 0 OrElse tacGate Is Nothing Then
                    Log("Didn't goto zKillboard: invalid data.")
                    Return
                End If

                Dim zkbLink As String = String.Empty

                ' 1 selects Gate1 and 2 selects Gate2. Any other non-zero number logs and leaves
                ' the link empty, so the blank check below returns.
                If gateNr = 1 Then
                    zkbLink = $"https://zkillboard.com/location/{tacGate.Gate1.GateId}/"
                ElseIf gateNr = 2 Then
                    zkbLink = $"https://zkillboard.com/location/{tacGate.Gate2.GateId}/"
                Else
                    Log("Didn't goto zKillboard: invalid gate nr.")
                End If

                If String.IsNullOrWhiteSpace(zkbLink) Then
                    Log("Didn't goto zKillboard: invalid zkb link.")
                    Return
                End If

                ' Opens the killboard location page for that gate. Launch failures are logged
                ' instead of leaving the command.
                Try
                    Process.Start(New ProcessStartInfo(zkbLink))
                Catch ex As Exception
                    Log($"Didn't goto zKillboard: {ex.Message}.")
                End Try

            End If
        End Sub
        ''' <summary>
        ''' Repeats the Execute checks and also needs a positive GateId, so the command is disabled
        ''' for gates without a known id.
        ''' </summary>
        Private Function OpenZkbGateCampCommand_CanExecute(objs() As Object) As Boolean
            If objs Is Nothing OrElse objs.Count < 2 Then Return False

            Dim gateNr As Integer = objs(0)
            Dim tacGate As TacticalGate = TryCast(objs(1), TacticalGate)

            If gateNr = 0 OrElse tacGate Is Nothing Then Return False

            If gateNr = 1 Then
                Return tacGate.Gate1.GateId > 0
            ElseIf gateNr = 2 Then
                Return tacGate.Gate2.GateId > 0
            Else
                Return False
            End If
        End Function

        Public Property FindSystemCommand As New VoidRelayCommand(AddressOf FindSystemCommand_Execute, AddressOf FindSystemCommand_CanExecute)
        ''' <summary>
        ''' Has two modes. A chosen system is matched by exact name; otherwise the filter is matched
        ''' case-insensitively as a substring. Scrolling moves the system's midpoint to the content
        ''' midpoint by the difference of the two points.
        ''' </summary>
        Private Sub FindSystemCommand_Execute()
            For Each i In _tacticalMapItems
                If TypeOf i Is TacticalSystem Then
                    Dim s = CType(i, TacticalSystem)
                    If _currentSystemToFind IsNot Nothing Then
                        If s IsNot Nothing AndAlso
                        s.ItemName = _currentSystemToFind.Name Then
                            ' A system already within 50 units of the view centre is not scrolled
                            ' to, and the loop goes on. Example: with filter "ab", if the first
                            ' match is already centred, the next match is scrolled to instead.
                            If Not IsWorkSpaceItemAtMidPoint(s, 50) Then
                                Ws.ScrollToOffset(GetWorkSpaceContentMidPoint - s.GetMidPoint, _userSettings.UseScrollingAnimations)
                                Exit For
                            End If
                        End If
                    Else
                        ' An empty filter stops the search at once. CanExecute normally prevents
                        ' this case.
                        If String.IsNullOrWhiteSpace(_currentFindSystemFilter) Then Exit For
                        If s IsNot Nothing AndAlso
                            s.ItemName.ToLowerInvariant.Contains(_currentFindSystemFilter.ToLowerInvariant) Then
                            If Not IsWorkSpaceItemAtMidPoint(s, 50) Then
                                Ws.ScrollToOffset(GetWorkSpaceContentMidPoint - s.GetMidPoint, _userSettings.UseScrollingAnimations)
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next
        End Sub
        Private Function FindSystemCommand_CanExecute() As Boolean
            Return _currentSystemToFind IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(_currentFindSystemFilter)
        End Function

        ''' <summary>
        ''' Concurrent dictionaries allow writes from more than one thread without extra locking.
        ''' </summary>
        Private _gates As New ConcurrentDictionary(Of Long, GateCamp.TacticalGateInformation)

        Private _systemGates As New ConcurrentDictionary(Of Long, List(Of GateCamp.TacticalGateInformation))

        ''' <summary>
        ''' Only stores the injected services. Timers and commands are already created by their
        ''' field initializers before this body runs.
        ''' </summary>
        Public Sub New(core As DataCore, settings As UserSettings, logger As Logger, nameResolver As INameResolver, killmailResolver As IKillboardResolver)
            _myCore = core
            _userSettings = settings
            _nameResolver = nameResolver
            _killmailResolver = killmailResolver
            _logger = logger
        End Sub

    End Class
End Namespace
