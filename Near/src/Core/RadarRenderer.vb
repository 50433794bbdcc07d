' Builds a ladder-style radar of the solar systems around an origin system as keyed components,
' draws them onto a WPF canvas, and keeps them in step with incoming intel. GenerateRadar stores
' the origin and jump radius, discards the old components and rebuilds the layout. RenderRadar
' must be called afterwards to put that layout on screen. Later calls use the same component
' dictionary to update node states, set connection opacity or start path visualisation. Mouse
' handlers bound to each system node raise popup and tooltip events, copy the system name to the
' clipboard, and set an autopilot waypoint through ESI for the active listener.
Imports System.Drawing
Imports System.Windows
Imports Near.Core.Entities.RadarComponents
Imports Near.Core.Entities.Enums
Imports Near.ESI.Api
Imports Near.Models
Imports Near.EventArguments
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.EventArguments
Imports System.Collections.Concurrent
Imports Near.Core.Entities
Imports System.Windows.Input
Imports System.Windows.Controls
Imports Essence.Core
Imports Essence.Tables.Map
Imports Talmedor.Deployment

Namespace Core
    Public Class RadarRenderer

#Region "Private Members"

        ''' <summary>
        ''' Its Browser supplies the systems within jump range, solar system lookups by name and the
        ''' ranges used for sound alerts.
        ''' </summary>
        Private ReadOnly _myCore As DataCore

        Private WithEvents _userSettings As UserSettings

        Private WithEvents _logger As Logger

        Private WithEvents _listeners As ListenerManager

        Private ReadOnly _radarCanvas As Canvas

        ''' <summary>
        ''' Keys are system names, "{name}_PathVisualizer", "isoLine_{i}", "isoLine_{i}_leftText"
        ''' and "isoLine_{i}_rightText", the two separators, and "{A}_to_{B}" for connections. The
        ''' dictionary is rebuilt on each GenerateRadar and read by every other public method.
        ''' </summary>
        Private ReadOnly _components As New ConcurrentDictionary(Of String, RadarComponent)

        ''' <summary>
        ''' Set by GenerateRadar; TryUpdateRadar measures sound ranges from it and skips sound while
        ''' it is still Nothing.
        ''' </summary>
        Private _currentOriginSystem As SolarSystem

        Private _currentJumpRadius As UInt32

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised with the clicked or hovered RadarSimpleSystem as sender when the popup trigger
        ''' setting matches the mouse action.
        ''' </summary>
        Public Event ShowExtendedInformation(sender As Object, e As ShowExtendedInfoEventArgs)

        Public Event NewIntelRendered(sender As Object, e As NewIntelRenderedEventArgs)

        Public Event ToolTipOpening(sender As Object, e As ToolTipEventArgs)

        Public Event HandleSound(sender As Object, e As HandleAudioEventArgs)

#End Region


#Region "Constructor"

        Public Sub New(core As DataCore, settings As UserSettings, radarCanvas As Canvas, listeners As ListenerManager, logger As Logger)
            _myCore = core
            _userSettings = settings
            _radarCanvas = radarCanvas
            _logger = logger
            _listeners = listeners
        End Sub

#End Region

#Region "Radar Generation"

        ''' <summary>
        ''' Only builds the component set; nothing appears on the canvas until RenderRadar runs. A
        ''' representation other than LadderSimple leaves the radar empty.
        ''' </summary>
        Public Sub GenerateRadar(originSystem As SolarSystem, jumpRadius As UInt32)
            _currentOriginSystem = originSystem
            _currentJumpRadius = jumpRadius
            If _components.Count <> 0 Then
                ' Old components are disposed before the clear so that nothing they hold outlives
                ' the rebuilt radar.
                For Each component In _components
                    component.Value.Dispose()
                Next

                _components.Clear()
            End If

            'loop through available shapes
            Select Case _userSettings.CurrentRadarRepresentation
                Case RadarRepresentations.LadderSimple
                    CreateLadderSimple()
            End Select
        End Sub

        ''' <summary>
        ''' Compares case-insensitively and walks every key, so its cost grows with the whole
        ''' component count, not only the system nodes.
        ''' </summary>
        Public Function RadarContainsSystem(systemName As String) As Boolean
            For Each component In _components
                ' System nodes are keyed by the system's name; no other key (iso lines, texts,
                ' connections "A_to_B") equals a system name.
                If component.Key.ToLowerInvariant() = systemName.ToLowerInvariant() Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns names in dictionary enumeration order, which does not follow ladder level or
        ''' left-to-right position.
        ''' </summary>
        Public Function GetRadarSystems() As List(Of String)
            Dim res As New List(Of String)
            For Each component In _components
                If TypeOf component.Value Is RadarSimpleSystem Then
                    res.Add(component.Key)
                End If
            Next

            Return res
        End Function

        ''' <summary>
        ''' Rows run bottom-up by level, with a 14-pixel margin on each side for the level labels.
        ''' Connections are computed from node positions held in tempDict before anything is moved
        ''' into _components.
        ''' </summary>
        Private Sub CreateLadderSimple()
            Dim radarHeight = 150.0
            Dim radarWidth = 150.0

            ' An unmeasured canvas reports 0 here, so a 150 x 150 layout is used until the real
            ' size is known.
            If _radarCanvas.ActualHeight > 0 Then
                radarHeight = _radarCanvas.ActualHeight
            End If

            If _radarCanvas.ActualWidth > 0 Then
                radarWidth = _radarCanvas.ActualWidth
            End If

            _components.TryAdd("LeftSeparator", New RadarLine("LeftSeparator", "NormalLine", New PointF(14, CSng(0)), New PointF(14, CSng(radarHeight))))
            _components.TryAdd("RightSeparator", New RadarLine("RightSeparator", "NormalLine", New PointF(CSng(radarWidth - 14), CSng(0)), New PointF(CSng(radarWidth - 14), CSng(radarHeight))))

            ' Reserves radius + 2 rows. For example, height 300 and radius 4 give 50 per row.
            ' Level i sits at y = 300 - (i + 1) * 50, so level 0 is at 250 and level 4 at 50,
            ' which leaves a free row at the top.
            Dim boxHeight = radarHeight / (_currentJumpRadius + 2)

            ' Runs from 0 to the radius inclusive, drawing one line per level. Each line gets a 10
            ' x 15 label in each margin, shifted up 7.5 to centre it on the line.
            For i As Integer = 0 To _currentJumpRadius

                _components.TryAdd("isoLine_" & i, New RadarLine("isoLine_" & i, "NormalLine", New PointF(14, CSng(radarHeight - ((i + 1) * boxHeight))), New PointF(CSng(radarWidth - 14), CSng(radarHeight - ((i + 1) * boxHeight)))))

                _components.TryAdd(String.Format("isoLine_{0}_leftText", i), New RadarText(String.Format("isoLine_{0}_leftText", i), "IsoLineText", i.ToString(), New RectangleF(New PointF(3, radarHeight - ((i + 1) * boxHeight) - 7.5F), New SizeF(10, 15))))

                _components.TryAdd(String.Format("isoLine_{0}_rightText", i), New RadarText(String.Format("isoLine_{0}_rightText", i), "IsoLineText", i.ToString(), New RectangleF(New PointF(CSng((radarWidth - 14) + 3), radarHeight - ((i + 1) * boxHeight) - 7.5F), New SizeF(10, 15))))
            Next

            Dim simpleCircleDiameter As Double


            Dim tempDict As New Dictionary(Of String, RadarComponent)

            ' Used below as a map from ladder level (kvp.Key) to the systems on that row.
            Dim systems = _myCore.Browser.SystemsInJumpRange(_currentJumpRadius, _currentOriginSystem)

            ' Tracks the horizontal spacing of the most crowded row. With a width of 328 and 4
            ' systems in a row, the spacing is (328 - 28) / 5 = 60. The Double is stored rounded
            ' into an Integer.
            Dim minimumWidth As Integer = Integer.MaxValue
            For Each kvp In systems
                Dim width = ((radarWidth - 28) / (kvp.Value.Count + 1))

                If width < minimumWidth Then
                    minimumWidth = width
                End If
            Next

            ' The value is used like a radius, because node squares are drawn at twice this size.
            ' When not fixed, it is a third of the smaller of row spacing and row height. For
            ' example, spacing 60 and boxHeight 50 give 50 / 3 ≈ 16.7, which makes a node about 33
            ' px wide.
            If _userSettings.RadarNodeFixedSize Then
                simpleCircleDiameter = _userSettings.RadarNodeSize
            Else
                If minimumWidth < boxHeight Then
                    simpleCircleDiameter = minimumWidth / 3
                Else
                    simpleCircleDiameter = boxHeight / 3
                End If
            End If

            ' Keeps nodes at least 10 px wide. A computed 4 becomes 5, and the node is drawn at 10
            ' px.
            If simpleCircleDiameter * 2 < 10 Then
                simpleCircleDiameter = 5
            End If

            ' The i-th system in a row sits at x = 14 + (i + 1) * spacing, so with spacing 60 the
            ' slots are 74, 134, 194 and so on. Its path visualizer shares the same location but
            ' is 4 px larger overall.
            For Each kvp In systems
                Dim width = ((radarWidth - 28) / (kvp.Value.Count + 1))

                For i = 0 To kvp.Value.Count - 1

                    tempDict.Add(kvp.Value(i).Name, New RadarSimpleSystem(kvp.Value(i).Name, "SystemSimple", New RectangleF(New PointF(CSng(14 + ((i + 1) * width)), CSng(radarHeight - ((kvp.Key + 1) * boxHeight))), New SizeF(CSng(simpleCircleDiameter * 2), CSng(simpleCircleDiameter * 2))), kvp.Key, AddressOf SimpleSystemMouseLeftButtonUp, AddressOf SimpleSystemMouseRightButtonUp, AddressOf SimpleSystemMouseEnter, AddressOf SimpleSystemToolTipOpening, AddressOf TargetPointChanged))

                    tempDict.Add(String.Format("{0}_PathVisualizer", kvp.Value(i).Name), New RadarPathVisualizer(String.Format("{0}_PathVisualizer", kvp.Value(i).Name), "PathVisualizer", New RectangleF(New PointF(CSng(14 + ((i + 1) * width)), CSng(radarHeight - ((kvp.Key + 1) * boxHeight))), New SizeF(CSng((simpleCircleDiameter + 2) * 2), CSng(((simpleCircleDiameter + 2) * 2)))), kvp.Key))


                Next
            Next

            ' Draws straight lines from each level to the next level, only to neighbours that are
            ' actually listed one row further out. The scan stops at the first level that has no
            ' systems.
            For i = 0 To _currentJumpRadius - 1
                If Not systems.ContainsKey(i) Then
                    Exit For
                End If
                For Each system As SolarSystem In systems.Item(i)
                    For Each outgoingConnection In system.AdjacentSolarSystems
                        Dim connectionExists = False

                        For Each outgoingSystem In systems(i + 1)
                            If outgoingConnection.Name = outgoingSystem.Name Then
                                connectionExists = True

                                Exit For
                            End If
                        Next


                        If connectionExists Then
                            Dim systemPos As New PointF
                            Dim connectionPos As New PointF

                            ' A PointF equals Nothing only at (0, 0). Node x values start at 14,
                            ' so the early exit triggers once both locations have been found.
                            For Each radarSystem In tempDict
                                If radarSystem.Value.Id = system.Name Then
                                    systemPos = DirectCast(radarSystem.Value, RadarSimpleSystem).Shape.Location
                                ElseIf radarSystem.Value.Id = outgoingConnection.Name Then
                                    connectionPos = DirectCast(radarSystem.Value, RadarSimpleSystem).Shape.Location
                                End If

                                If systemPos <> Nothing AndAlso connectionPos <> Nothing Then
                                    Exit For
                                End If
                            Next


                            ' Lines are created even when hidden. Opacity 0 keeps them in place so
                            ' SetGateConnectionOpacity can reveal them later without a rebuild.
                            _components.TryAdd(String.Format("{0}_to_{1}", system.Name, outgoingConnection.Name), New RadarGateConnection(String.Format("{0}_to_{1}", system.Name, outgoingConnection.Name), "GateConnection", systemPos, connectionPos, IIf(_userSettings.ShowConnectedSystemsLines, 1.0, 0.0)))
                        End If
                    Next
                Next
            Next

            Dim radarArcsToAdd = New List(Of RadarComponent)

            ' Looks for gates between systems on the same level, for levels 1 to radius - 1. The
            ' origin row and the outermost row are not scanned.
            For i = 1 To _currentJumpRadius - 1
                If Not systems.ContainsKey(i) Then
                    Exit For
                End If
                For Each system As SolarSystem In systems.Item(i)
                    For Each potentialConnection In systems(i)
                        If potentialConnection.Name = system.Name Then
                            Continue For
                        End If
                        If system.IsAdjacent(potentialConnection) Then


                            Dim connectionDoneAlready = False
                            ' Each pair turns up twice, once from each end, so both "A_to_B" and
                            ' "B_to_A" are checked to keep a single link per pair.
                            For Each addedConnection In radarArcsToAdd
                                If addedConnection.Id = String.Format("{0}_to_{1}", potentialConnection.Name, system.Name) OrElse addedConnection.Id = String.Format("{0}_to_{1}", system.Name, potentialConnection.Name) Then
                                    connectionDoneAlready = True
                                End If
                            Next


                            If Not connectionDoneAlready Then
                                Dim width = ((radarWidth - 28) / (systems(i).Count + 1))

                                Dim systemPos As New PointF
                                Dim connectionPos As New PointF

                                For Each radarSystem In tempDict
                                    If radarSystem.Value.Id = system.Name Then
                                        systemPos = DirectCast(radarSystem.Value, RadarSimpleSystem).Shape.Location
                                    ElseIf radarSystem.Value.Id = potentialConnection.Name Then
                                        connectionPos = DirectCast(radarSystem.Value, RadarSimpleSystem).Shape.Location
                                    End If

                                    If systemPos <> Nothing AndAlso connectionPos <> Nothing Then
                                        Exit For
                                    End If
                                Next

                                ' If the partner is not exactly one slot to the right (more than
                                ' 0.5 px away from x + spacing), an arc of half a row height is
                                ' drawn over the nodes in between. Immediate right neighbours get
                                ' a straight line only when the gap exceeds 2 × diameter + 20. For
                                ' example, spacing 60 against 2 × 16.7 + 20 = 53.4 gives a line,
                                ' and anything narrower gives an arc.
                                If Math.Abs(Math.Round(systemPos.X, 1) + Math.Round(width, 1) - Math.Round(connectionPos.X, 1)) > 0.5 Then
                                    radarArcsToAdd.Add(New RadarGateConnectionArc(String.Format("{0}_to_{1}", system.Name, potentialConnection.Name), "GateConnectionArc", systemPos, connectionPos, boxHeight / 2, IIf(_userSettings.ShowConnectedSystemsArcLines, 1.0, 0.0)))
                                ElseIf Math.Abs(Math.Round(systemPos.X, 1) - Math.Round(connectionPos.X, 1)) > (simpleCircleDiameter * 2) + 20 Then
                                    radarArcsToAdd.Add(New RadarGateConnection(String.Format("{0}_to_{1}", system.Name, potentialConnection.Name), "GateConnection", systemPos, connectionPos, IIf(_userSettings.ShowConnectedSystemsLines, 1.0, 0.0)))
                                Else
                                    radarArcsToAdd.Add(New RadarGateConnectionArc(String.Format("{0}_to_{1}", system.Name, potentialConnection.Name), "GateConnectionArc", systemPos, connectionPos, boxHeight / 2, IIf(_userSettings.ShowConnectedSystemsArcLines, 1.0, 0.0)))
                                End If
                            End If
                        End If
                    Next
                Next
            Next

            ' TryAdd leaves an existing key untouched, so a key already present in _components
            ' keeps its first component.
            For Each addition In radarArcsToAdd
                _components.TryAdd(addition.Id, addition)
            Next

            For Each tdic In tempDict
                _components.TryAdd(tdic.Key, tdic.Value)
            Next


        End Sub

        ''' <summary>
        ''' Rebuilds the canvas children completely from the current components, so it has to run on
        ''' the canvas's UI thread. Text components come from CreateObject and everything else from
        ''' CreateShape.
        ''' </summary>
        Public Sub RenderRadar()
            _radarCanvas.Children.Clear()

            For Each component In _components
                If TypeOf component.Value Is RadarText Then
                    _radarCanvas.Children.Add(DirectCast(component.Value.CreateObject(), TextBlock))
                Else
                    _radarCanvas.Children.Add(component.Value.CreateShape())
                End If
            Next
        End Sub
#End Region

#Region "Change Entities"

        ''' <summary>
        ''' State is applied only when the system has a node on this radar. The sound check below
        ''' does not depend on that: it measures range from the current origin and alerts only
        ''' within 0 to AudioRadii jumps. Re-renders skip both the intel event and the sound.
        ''' </summary>
        Public Sub TryUpdateRadar(systemIntelligence As SystemIntel, stateChanges As SystemStateChangedEventArgs, Optional isRerender As Boolean = False)
            If _components.ContainsKey(systemIntelligence.SystemName) Then
                _components(systemIntelligence.SystemName).TrySetState(stateChanges, New RenderState(systemIntelligence, _userSettings.CurrentRadarRenderMode))

                If Not isRerender Then
                    ' The cast holds because keys equal to a system name always belong to
                    ' RadarSimpleSystem nodes.
                    DetermineNewIntelRendered(systemIntelligence, stateChanges, DirectCast(_components(systemIntelligence.SystemName), RadarSimpleSystem).IsoLevel)
                End If
            End If

            If Not isRerender AndAlso Not _userSettings.SilentMode AndAlso Not String.IsNullOrWhiteSpace(systemIntelligence.SystemName) Then
                For Each state In stateChanges.AddedStates
                    Select Case state
                        Case SystemStates.SystemStatus, SystemStates.Hostile, SystemStates.Clear
                            Dim foundSystem As SolarSystem = Nothing
                            If _myCore.Browser.TryFindSolarSystemByName(systemIntelligence.SystemName, foundSystem) AndAlso _currentOriginSystem IsNot Nothing Then
                                Dim rangeTo = _currentOriginSystem.RangeTo(foundSystem)

                                If rangeTo <= ApplicationConstants.AudioRadii AndAlso rangeTo >= 0 Then
                                    RaiseEvent HandleSound(Me, New HandleAudioEventArgs(systemIntelligence, state, rangeTo))
                                End If
                            End If
                    End Select
                Next
            End If
        End Sub

        ''' <summary>
        ''' Applies to every straight connection and every arc, with arcs taking their own opacity
        ''' value.
        ''' </summary>
        Public Sub SetGateConnectionOpacity(opacity As Double, arcOpacity As Double)
            For Each component In _components
                If TypeOf component.Value Is RadarGateConnection Then
                    DirectCast(component.Value, RadarGateConnection).Opacity = opacity
                ElseIf TypeOf component.Value Is RadarGateConnectionArc Then
                    DirectCast(component.Value, RadarGateConnectionArc).Opacity = arcOpacity
                End If
            Next
        End Sub

        ''' <summary>
        ''' Raises one event for each added Hostile or SystemStatus state. Clear and other states
        ''' raise nothing.
        ''' </summary>
        Public Sub DetermineNewIntelRendered(systemIntelligence As SystemIntel, stateChanges As SystemStateChangedEventArgs, isoLevel As UInt32)
            For Each state In stateChanges.AddedStates
                Select Case state
                    Case SystemStates.Hostile, SystemStates.SystemStatus
                        RaiseEvent NewIntelRendered(Me, New NewIntelRenderedEventArgs(systemIntelligence, state, isoLevel))
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Does nothing for systems that have no node on the current radar.
        ''' </summary>
        Public Sub SetVisualizationPath(systemIntelligence As SystemIntel)
            If _components.ContainsKey(String.Format("{0}_PathVisualizer", systemIntelligence.SystemName)) Then
                DirectCast(_components.Item(String.Format("{0}_PathVisualizer", systemIntelligence.SystemName)), RadarPathVisualizer).StartVisualizingPath(systemIntelligence)
            End If
        End Sub

#End Region

#Region "Event Handling"

        ''' <summary>
        ''' The sender is the RadarSimpleSystem node, and its Id is the system name used as the
        ''' component key.
        ''' </summary>
        Private Sub SimpleSystemMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
            If _userSettings.CurrentPopupTrigger = PopupTriggers.MouseClick Then
                RaiseEvent ShowExtendedInformation(sender, New ShowExtendedInfoEventArgs(DirectCast(sender, RadarSimpleSystem).Id))
            End If
        End Sub

        Private Sub SimpleSystemMouseEnter(sender As Object, e As MouseEventArgs)
            If _userSettings.CurrentPopupTrigger = PopupTriggers.MouseEnter Then
                RaiseEvent ShowExtendedInformation(sender, New ShowExtendedInfoEventArgs(DirectCast(sender, RadarSimpleSystem).Id))
            End If

        End Sub

        Private Sub SimpleSystemToolTipOpening(sender As Object, e As ToolTipEventArgs)
            RaiseEvent ToolTipOpening(sender, e)
        End Sub

        Private Sub TargetPointChanged(sender As Object, e As Talmedor.Controls.EventArguments.TargetPointChangedEventArgs)
        End Sub

        ''' <summary>
        ''' Drops blank messages and does nothing while no logger is set.
        ''' </summary>
        Private Sub Log(msg As String)
            If _logger IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(msg) Then
                _logger.Log(msg, {26, 3})
            End If
        End Sub

        ''' <summary>
        ''' The clipboard copy and the waypoint request are independent. A failed copy is only
        ''' logged and does not stop the waypoint step.
        ''' </summary>
        Private Async Sub SimpleSystemMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
            If _userSettings.SystemNameCopyToClipBoard Then
                Try
                    Clipboard.SetText(DirectCast(sender, RadarSimpleSystem).Id)
                Catch ex As Exception
                    ' When the copy throws, the process holding the clipboard is named in the log
                    ' if it can be found.
                    Dim p = Talmedor.Util.ClipboardHelper.ProcessHoldingClipboard()
                    If p IsNot Nothing Then
                        Log(String.Format("Couldn't open the clipboard since it's being held open by: {0}", p.ProcessName))
                    Else
                        Log("Couldn't open the clipboard.")
                    End If
                End Try
            End If

            If _userSettings.SystemSetDestinationOnRight AndAlso _listeners.ActiveListener IsNot Nothing Then


                Dim listener = _listeners.ActiveListener

                If Not listener.Authorization.IsAuthorized Then
                    Dim msg As String
                    Dim title As String
                    Try
                        ' Localised strings come from application resources. If the lookup fails,
                        ' the English text below is used.
                        msg = CStr(Application.Current.FindResource("St_Auth3"))
                        title = CStr(Application.Current.FindResource("St_Auth3_Title"))
                    Catch ex As Exception
                        msg = "N.E.A.R. 2 needs ESI authorization which you can provide by using Eve's SSO functionality. Go to Settings -> Listeners and authorize the listeners you wish to use this functionality for."
                        title = "Authorization required - ESI!"
                    End Try

                    MessageBox.Show(msg, title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Else
                    ' An expired token is refreshed before use. If the refresh fails, the handler
                    ' logs it and returns without sending a waypoint.
                    If listener.Authorization.HasExpired Then
                        Dim refreshed = Await listener.RefreshToken(0)

                        If Not refreshed Then
                            Log(String.Format("Refreshing of access token for '{0}' failed!", listener))
                            Exit Sub
                        End If
                    End If

                    Dim destination As SolarSystem = Nothing
                    ' The node Id is looked up by name to get the solar system whose ItemId the
                    ' waypoint request needs.
                    _myCore.Browser.TryFindSolarSystemByName(DirectCast(sender, RadarSimpleSystem).Id, destination)

                    If destination Is Nothing Then
                        Log(String.Format("Could not find the system '{0}' when setting destination from radar!", DirectCast(sender, RadarSimpleSystem).Id))
                    Else
                        Dim api As New UserInterfaceApi(EsiHelper.Config)

                        Try
                            ' Any failure of the ESI call is caught and only its message is
                            ' logged.
                            Await api.PostUiAutopilotWaypointAsyncWithHttpInfo(False, True, destination.ItemId, Nothing, listener.Authorization.AccessToken.AccessToken)

                        Catch ex As Exception
                            Log(String.Format("Autopilot response error: '{0}'", ex.Message))
                        End Try
                    End If
                End If
            End If

        End Sub
#End Region

    End Class
End Namespace
