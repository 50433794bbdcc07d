' Represents one system as a movable, resizable item on a tactical map canvas. It keeps its
' position and size in step with a TacticalSystemSettings object, tracks the characters present
' and the structures located in it, and turns a selected statistic into a display string. Changes
' to the character collection are queued on the application dispatcher. The sorted and filtered
' views over both collections are also built there, so they stay Nothing until the queued
' Initialize work runs. Position sync runs both ways: a settings change moves the item and its
' connection points, an item move writes back into settings, and the two defer flags stop that
' round trip from repeating.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Controls.Enums
Imports Talmedor.Collections
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Shapes

Namespace Models.TacticalMap
Public Class TacticalSystem
    Inherits WorkSpaceItem


#Region "Fields"

    'Used to avoid infinite loop when updating connceted items location
    Private _deferXChange As Boolean
    ''' <summary>
    ''' Set just before this item writes its Y into settings, and cleared by the next settings
    ''' change event of any name.
    ''' </summary>
    Private _deferYChange As Boolean

    ''' <summary>
    ''' Assigned through SetProperty, so bindings are notified when a different intel object is set.
    ''' </summary>
    Private _intelSystem As Core.Entities.IntelEntities.SystemIntel
    ''' <summary>
    ''' Must be assigned before UpdateStatistics is called with any type other than None, because
    ''' every other branch reads it.
    ''' </summary>
    Private _systemStatistics As TacticalSystemStatisticsFull
    ''' <summary>
    ''' Display text produced by UpdateStatistics; empty when the chosen statistic has nothing to
    ''' show.
    ''' </summary>
    Private _currentSystemStatistic As String

    ''' <summary>
    ''' Declared WithEvents so that assigning a new settings object moves the PropertyChanged
    ''' subscription to it, which drives _settings_PropertyChanged.
    ''' </summary>
    Private WithEvents _settings As TacticalSystemSettings

    ''' <summary>
    ''' Holds clones of the positions passed to AddCharacter and UpdateCharacter, not the caller's
    ''' objects.
    ''' </summary>
    Private _characters As New SortedObservableCollection(Of CharacterPosition)
    ''' <summary>
    ''' Created asynchronously in Initialize; code that refreshes it must run after that queued
    ''' work.
    ''' </summary>
    Private _charactersView As ListCollectionView

    Private _structures As New ThreadSafeObservableCollection(Of Near.Services.Core.Models.ESI.Universe.StructureInfo)
    Private _structuresView As ListCollectionView

#End Region


#Region "Public Properties"

    Public Property IntelSystem As Core.Entities.IntelEntities.SystemIntel
        Set(value As Core.Entities.IntelEntities.SystemIntel)
            SetProperty(_intelSystem, value)
        End Set
        Get
            Return _intelSystem
        End Get
    End Property
    Public Property SystemStatistics As TacticalSystemStatisticsFull
        Get
            Return _systemStatistics
        End Get
        Set(value As TacticalSystemStatisticsFull)
            _systemStatistics = value

            ' Raises the notification on every assignment, even when the same instance is set
            ' again, so bindings re-read the statistics.
            OnPropertyChanged("SystemStatistics")
        End Set
    End Property
    Public Property CurrentSystemStatistic As String
        Set(value As String)
            SetProperty(_currentSystemStatistic, value)
        End Set
        Get
            Return _currentSystemStatistic
        End Get
    End Property


    Public Property Settings As TacticalSystemSettings
        Set(value As TacticalSystemSettings)
            SetProperty(_settings, value)
        End Set
        Get
            Return _settings
        End Get
    End Property


    Public Property Characters As SortedObservableCollection(Of CharacterPosition)
        Set(value As SortedObservableCollection(Of CharacterPosition))
            SetProperty(_characters, value)
        End Set
        Get
            Return _characters
        End Get
    End Property
    Public ReadOnly Property CharactersView As ListCollectionView
        Get
            Return _charactersView
        End Get
    End Property
    ''' <summary>
    ''' Evaluated on each read with no backing field; RefreshCharacterPositions raises its change
    ''' notification after every character change.
    ''' </summary>
    Public ReadOnly Property ContainsActiveCharacter As Boolean
        Get
            For Each c As CharacterPosition In _characters
                If c.IsActiveListener Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Lists every character name, not only the three the filtered view shows, joined by a comma
    ''' and a line break with no trailing separator, e.g. "A,\r\nB" for two entries.
    ''' </summary>
    Public ReadOnly Property CharactersToolTip As String
        Get
            Dim result As String = String.Empty

            For i As Integer = 0 To _characters.Count - 1
                If i = _characters.Count - 1 Then
                    result &= String.Format("{0}", _characters(i).CharacterName)
                Else
                    result &= String.Format("{0},{1}", _characters(i).CharacterName, vbCrLf)
                End If
            Next

            Return result
        End Get
    End Property


    Public Property Structures As ThreadSafeObservableCollection(Of Services.Core.Models.ESI.Universe.StructureInfo)
        Set(value As ThreadSafeObservableCollection(Of Services.Core.Models.ESI.Universe.StructureInfo))
            SetProperty(_structures, value)
        End Set
        Get
            Return _structures
        End Get
    End Property
    Public ReadOnly Property StructuresView As ListCollectionView
        Get
            Return _structuresView
        End Get
    End Property


#End Region


#Region "Constructors"

    Public Sub New(id As Long, n As String, x As Double, y As Double, selected As Boolean, w As Double, h As Double)
        ' Connection point 0 is registered only after Width and Height are set, because
        ' GetMidPoint depends on them.
        MyBase.New(id, x, y, 5, n, True, selected, True, True, False, True, True, False, True)


        Me.Width = w
        Me.Height = h

        ' Connection point 0 sits at the item's centre and starts with no connected items.
        _connectedItems.Add(0, New Tuple(Of Point, List(Of WorkSpaceItem))(GetMidPoint(), New List(Of WorkSpaceItem)))

        Initialize()
    End Sub
    Public Sub New(id As Long, n As String, x As Double, y As Double, w As Double, h As Double, settings As TacticalSystemSettings)
        ' Passes Nothing for both connection lists, so the item starts with no cloned connections.
        Me.New(id, n, x, y, w, h, Nothing, Nothing, settings)
    End Sub
    Public Sub New(id As Long, n As String, settings As TacticalSystemSettings)
        ' Takes position and size from the settings object instead of separate arguments.
        Me.New(id, n, settings.X, settings.Y, settings.Width, settings.Height, Nothing, Nothing, settings)
    End Sub
    Public Sub New(id As Long, n As String, x As Double, y As Double, w As Double, h As Double, clonedConnections As List(Of ItemConnection), clonedDisconnects As List(Of ItemConnection), settings As TacticalSystemSettings)
        MyBase.New(id, x, y, 5, clonedConnections, clonedDisconnects, n,
                   True, False, True, True, False, True, True, False, True)

        Me.Width = w
        Me.Height = h


        _connectedItems.Add(0, New Tuple(Of Point, List(Of WorkSpaceItem))(GetMidPoint(), New List(Of WorkSpaceItem)))

        ' Stores the settings' Clone result, not the caller's object; going through the property
        ' also hooks the PropertyChanged handler.
        Me.Settings = settings.Clone

        Initialize()
    End Sub
    Private Sub Initialize()
        ' Queued on the UI dispatcher, so both views are created after the constructor returns;
        ' the OnPropertyChanged calls tell bindings the views now exist.
        Application.Current.Dispatcher.BeginInvoke(Sub()

                                                       _charactersView = New ListCollectionView(_characters)
                                                       ' The active listener sorts first, then names run
                                                       ' alphabetically.
                                                       _charactersView.SortDescriptions.Add(New SortDescription("IsActiveListener", ListSortDirection.Descending))
                                                       _charactersView.SortDescriptions.Add(New SortDescription("CharacterName", ListSortDirection.Ascending))
                                                       _charactersView.Filter = AddressOf Me.CharactersFilter
                                                       OnPropertyChanged("CharactersView")

                                                       _structuresView = New ListCollectionView(_structures)
                                                       ' Public structures sort ahead of private ones, then
                                                       ' by name.
                                                       _structuresView.SortDescriptions.Add(New SortDescription("IsPublic", ListSortDirection.Descending))
                                                       _structuresView.SortDescriptions.Add(New SortDescription("Name", ListSortDirection.Ascending))
                                                       OnPropertyChanged("StructuresView")

                                                   End Sub)

    End Sub

#End Region


#Region "Methods"

#Region "WorkSpace Item base overrides"

    Public Overrides Function Clone() As Object
        ' Copies position, size, connections and a clone of the settings; the disconnects list is
        ' passed as it is.
        Return New TacticalSystem(_id, _itemName, _x, _y, Me.Width, Me.Height, GetClonedConnections(), _clonedDisconnects, _settings.Clone)
    End Function
    Public Overrides Function IsContainedIn(selectionRectangle As Rectangle) As Boolean
        ' Turns the shape into a Rect using its Canvas.Left and Canvas.Top attached values plus
        ' its size.
        Return IsContainedIn(New Rect(Canvas.GetLeft(selectionRectangle), Canvas.GetTop(selectionRectangle), selectionRectangle.Width, selectionRectangle.Height))
    End Function
    Public Overrides Function IsContainedIn(selectionRectangle As Rect) As Boolean
        ' True only when the item's whole bounds lie inside the selection.
        Return selectionRectangle.Contains(New Rect(_x, _y, Me.Width, Me.Height))
    End Function
    Public Overrides Function IsPartiallyContainedIn(r As Rectangle) As Boolean
        Return IsPartiallyContainedIn(New Rect(Canvas.GetLeft(r), Canvas.GetTop(r), r.Width, r.Height))
    End Function
    Public Overrides Function IsPartiallyContainedIn(r As Rect) As Boolean
        ' True when the item's bounds overlap the selection at all.
        Return r.IntersectsWith(New Rect(_x, _y, Me.Width, Me.Height))
    End Function
    Public Overrides Function CheckContainment(r As Rectangle) As ContainmentTypes
        Return CheckContainment(New Rect(Canvas.GetLeft(r), Canvas.GetTop(r), r.Width, r.Height))
    End Function
    Public Overrides Function CheckContainment(r As Rect) As ContainmentTypes
        ' Full is tested first because a fully contained item also intersects. Example: an item at
        ' (10,10) sized 20x20 against the selection (0,0,25,25) is not contained but overlaps, so
        ' the result is Partial.
        If IsContainedIn(r) Then
            Return ContainmentTypes.Full
        ElseIf IsPartiallyContainedIn(r) Then
            Return ContainmentTypes.Partial
        Else
            Return ContainmentTypes.None
        End If
    End Function

    Public Overrides Function GetSaveData() As Object
        ' Width and Height are not passed separately; they travel inside the cloned settings.
        Return New TacticalSystemData(_id, _itemName, _x, _y, GetClonedConnections(), _settings.Clone)
    End Function
    Public Overrides Function GetMidPoint() As Windows.Point
        ' Example: x=100, y=40, width 60, height 20 gives (130, 50).
        Return New Point(_x + Me.Width / 2, _y + Me.Height / 2)
    End Function
    Public Overrides Sub UpdateConnectedItem(connectedItemSender As WorkSpaceItem, newConnectionPointPosition As Windows.Point)
        Throw New NotImplementedException
    End Sub

#End Region


    Public Sub AddCharacter(cp As CharacterPosition)
        ' When the incoming character is the active listener, every current entry loses that flag,
        ' so the new one is the only active listener among those present.
        If cp.IsActiveListener Then
            For Each c As CharacterPosition In _characters
                c.IsActiveListener = False
            Next
        End If


        If _characters.Contains(cp) Then
            ' Removal and addition are queued in this order on the dispatcher, so an equal
            ' existing entry is replaced by a clone of cp.
            Application.Current.Dispatcher.BeginInvoke(Sub() _characters.Remove(cp))
        End If
        Application.Current.Dispatcher.BeginInvoke(Sub() _characters.Add(cp.Clone))

        ' Also queued, so the view refresh runs after the queued add and remove.
        RefreshCharacterPositions()
    End Sub
    Public Sub RemoveCharacter(cp As CharacterPosition)
        Application.Current.Dispatcher.BeginInvoke(Sub() _characters.Remove(cp))

        RefreshCharacterPositions()
    End Sub
    ''' <summary>
    ''' Removes every entry with the given name, scanning from the end of the collection.
    ''' </summary>
    Public Sub RemoveCharacter(n As String)
        For i As Integer = _characters.Count - 1 To 0 Step -1
            If _characters(i).CharacterName = n Then
                Application.Current.Dispatcher.BeginInvoke(Sub() _characters.RemoveAt(i))
            End If
        Next

        RefreshCharacterPositions()
    End Sub

    Public Sub UpdateCharacter(cp As CharacterPosition)
        ' Same active-listener rule as AddCharacter: clearing the flag first leaves at most the
        ' incoming clone active.
        If cp.IsActiveListener Then
            For Each c In _characters
                c.IsActiveListener = False
            Next
        End If

        Application.Current.Dispatcher.BeginInvoke(Sub() _characters.Remove(cp))
        If _characters.Contains(cp) Then
            Application.Current.Dispatcher.BeginInvoke(Sub() _characters.Remove(cp))
        End If
        Application.Current.Dispatcher.BeginInvoke(Sub() _characters.Add(cp.Clone))

        RefreshCharacterPositions()
    End Sub
    Public Function CharactersFilter(item As CharacterPosition) As Boolean
        ' Orders the collection by CharacterPosition's own comparison and accepts an item only at
        ' positions 0 to 2, so the view shows at most three characters. Example: with five
        ' characters, the one at sorted index 3 is hidden; an item not in the collection gets
        ' index -1 and is also hidden.
        Dim index As Integer = _characters.OrderBy(Function(s) s).ToList.IndexOf(item)
        Return index >= 0 AndAlso index < 3
    End Function
    Private Sub RefreshCharacterPositions()
        ' Refresh re-runs the filter and sort. The two notifications are needed because those
        ' properties are computed and raise nothing on their own.
        Application.Current.Dispatcher.BeginInvoke(Sub()
                                                       _charactersView.Refresh()

                                                       OnPropertyChanged("ContainsActiveCharacter")
                                                       OnPropertyChanged("CharactersToolTip")
                                                   End Sub)
    End Sub


    Public Sub UpdateStructures(publicStructureInfos As IEnumerable(Of Near.Services.Core.Models.ESI.Universe.StructureInfo), privateStructureInfos As IEnumerable(Of Near.Services.Core.Models.ESI.Universe.StructureInfo))
        ' Does nothing unless both lists are supplied. Otherwise it rebuilds the collection from
        ' scratch: public structures first, then private ones, keeping only those whose
        ' SolarSystemName equals this item's name, each added as a clone.
        If publicStructureInfos IsNot Nothing AndAlso privateStructureInfos IsNot Nothing AndAlso _structures IsNot Nothing Then
            _structures.Clear()

            For Each si In publicStructureInfos
                If si.SolarSystemName = Me.ItemName Then
                    _structures.Add(si.Clone)
                End If
            Next

            For Each si In privateStructureInfos
                If si.SolarSystemName = Me.ItemName Then
                    _structures.Add(si.Clone)
                End If
            Next

            ' The view may not exist yet when Initialize's queued work has not run.
            If _structuresView IsNot Nothing Then
                _structuresView.Refresh()
            End If
        End If
    End Sub
    Public Sub AddStructure(si As Near.Services.Core.Models.ESI.Universe.StructureInfo)
        ' A partial match shares the system and structure name with si but is not equal to it.
        Dim [partial] As Near.Services.Core.Models.ESI.Universe.StructureInfo = GetPartial(si)

        If [partial] Is Nothing Then
            If Not _structures.Contains(si) Then
                ' Adds a clone only when no equal entry is present, so repeated calls with the
                ' same structure add it once.
                _structures.Add(si.Clone)
            End If
        Else
            ' Only a partial entry whose StructureId is 0 is replaced, and si itself is stored,
            ' not a clone; a partial entry with any other id is left unchanged and si is dropped.
            If [partial].StructureId = 0 Then
                _structures.Remove([partial])
                _structures.Add(si)
            End If
        End If


        If _structuresView IsNot Nothing Then
            _structuresView.Refresh()
        End If
    End Sub
    Public Sub RemoveStructure(si As Near.Services.Core.Models.ESI.Universe.StructureInfo)
        For Each s In _structures
            ' Matches on system name and structure name rather than equality, so a structure can
            ' be removed with a different instance that carries those two names.
            If s.SolarSystemName = si.SolarSystemName AndAlso s.StructureName = si.StructureName Then
                _structures.Remove(s)

                ' Leaves the loop right after the removal so enumeration does not continue over
                ' the changed collection; only the first match is removed.
                Exit For
            End If
        Next

        If _structuresView IsNot Nothing Then
            _structuresView.Refresh()
        End If
    End Sub
    Private Function GetPartial(si As Near.Services.Core.Models.ESI.Universe.StructureInfo) As Near.Services.Core.Models.ESI.Universe.StructureInfo
        ' An entry equal to si means there is no partial match, so Nothing is returned even if
        ' other entries share its names.
        If _structures.Contains(si) Then
            Return Nothing
        Else
            For Each s In _structures
                If s.SolarSystemName = si.SolarSystemName AndAlso s.StructureName = si.StructureName Then
                    Return s
                End If
            Next

            Return Nothing
        End If
    End Function
    Public Sub RemoveStructures()
        ' The structures view is not refreshed here.
        _structures.Clear()
    End Sub


    Public Sub UpdateStatistics(stat As Near.Models.Enums.TacticalSystemStatisticTypes, statRetention As Integer)
        ' The latest sample is the last list entry. The 24 variants average over all samples and
        ' append the sample count in parentheses when it differs from statRetention; zero or
        ' missing data yields an empty string.
        Select Case stat
            Case Near.Models.Enums.TacticalSystemStatisticTypes.None
                Me.CurrentSystemStatistic = String.Empty

            Case Near.Models.Enums.TacticalSystemStatisticTypes.Jumps
                If _systemStatistics.Jumps.Count > 0 Then
                    Dim jumpStat As TacticalSystemStatisticsJumps = _systemStatistics.Jumps(_systemStatistics.Jumps.Count - 1)

                    If jumpStat.Jumps > 0 Then
                        ' The numeric count is turned into the string property's value by implicit
                        ' conversion.
                        Me.CurrentSystemStatistic = jumpStat.Jumps
                    Else
                        Me.CurrentSystemStatistic = String.Empty
                    End If
                Else
                    Me.CurrentSystemStatistic = String.Empty
                End If

            Case Near.Models.Enums.TacticalSystemStatisticTypes.Jumps24
                If _systemStatistics.Jumps.Count > 0 Then
                    Dim jumpSum As Integer = 0
                    For Each j As TacticalSystemStatisticsJumps In _systemStatistics.Jumps
                        jumpSum += j.Jumps
                    Next

                    If jumpSum > 0 Then
                        ' Example: jumps 10, 20 and 25 with statRetention 24 sum to 55 and average
                        ' to 18.33, giving "18.33 (3)"; with 24 samples the suffix is omitted.
                        Me.CurrentSystemStatistic = Math.Round(jumpSum / _systemStatistics.Jumps.Count, 2) & IIf(_systemStatistics.Jumps.Count = statRetention, "", String.Format(" ({0})", _systemStatistics.Jumps.Count))
                    Else
                        Me.CurrentSystemStatistic = String.Empty
                    End If
                Else
                    Me.CurrentSystemStatistic = String.Empty
                End If

            Case Near.Models.Enums.TacticalSystemStatisticTypes.ShipAndPodKills
                If _systemStatistics.Kills.Count > 0 Then
                    Dim killStat As TacticalSystemStatisticsKills = _systemStatistics.Kills(_systemStatistics.Kills.Count - 1)
                    Dim podKill As Long = killStat.PodKills
                    Dim shipKill As Long = killStat.ShipKills

                    If podKill > 0 OrElse shipKill > 0 Then
                        ' Ship kills come first and pod kills second, e.g. "3 / 1".
                        Me.CurrentSystemStatistic = String.Format("{0} / {1}", shipKill, podKill)
                    Else
                        Me.CurrentSystemStatistic = String.Empty
                    End If
                Else
                    Me.CurrentSystemStatistic = String.Empty
                End If

            Case Near.Models.Enums.TacticalSystemStatisticTypes.ShipAndPodKills24
                If _systemStatistics.Kills.Count > 0 Then
                    Dim podK As Integer = 0
                    Dim shipK As Integer = 0
                    For Each k As TacticalSystemStatisticsKills In _systemStatistics.Kills
                        podK += k.PodKills
                        shipK += k.ShipKills
                    Next

                    If podK > 0 OrElse shipK > 0 Then
                        ' Each of the two averages is rounded separately, e.g. ship sums 5 and pod
                        ' sums 2 over 4 samples give "1.25 / 0.5 (4)" when retention is not 4.
                        Me.CurrentSystemStatistic = String.Format("{0} / {1}", Math.Round(shipK / _systemStatistics.Kills.Count, 2), Math.Round(podK / _systemStatistics.Kills.Count, 2)) & IIf(_systemStatistics.Kills.Count = statRetention, "", String.Format(" ({0})", _systemStatistics.Kills.Count))
                    Else
                        Me.CurrentSystemStatistic = String.Empty
                    End If
                Else
                    Me.CurrentSystemStatistic = String.Empty
                End If

            Case Near.Models.Enums.TacticalSystemStatisticTypes.NpcKills
                If _systemStatistics.Kills.Count > 0 Then
                    Dim npcKill As Long = _systemStatistics.Kills(_systemStatistics.Kills.Count - 1).NpcKills

                    If npcKill > 0 Then
                        Me.CurrentSystemStatistic = npcKill
                    Else
                        Me.CurrentSystemStatistic = String.Empty
                    End If
                Else
                    Me.CurrentSystemStatistic = String.Empty
                End If

            Case Near.Models.Enums.TacticalSystemStatisticTypes.NpcKills24
                If _systemStatistics.Kills.Count > 0 Then
                    Dim sum As Integer = 0
                    For Each k As TacticalSystemStatisticsKills In _systemStatistics.Kills
                        sum += k.NpcKills
                    Next

                    If sum > 0 Then
                        Me.CurrentSystemStatistic = Math.Round(sum / _systemStatistics.Kills.Count, 2) & IIf(_systemStatistics.Kills.Count = statRetention, "", String.Format(" ({0})", _systemStatistics.Kills.Count))
                    Else
                        Me.CurrentSystemStatistic = String.Empty
                    End If
                Else
                    Me.CurrentSystemStatistic = String.Empty
                End If

            Case Near.Models.Enums.TacticalSystemStatisticTypes.NpcKillsDelta
                ' Needs at least two samples; with fewer, the text is "Unknown".
                If _systemStatistics.Kills.Count > 1 Then
                    Dim k1 As TacticalSystemStatisticsKills = _systemStatistics.Kills(_systemStatistics.Kills.Count - 1)
                    Dim k2 As TacticalSystemStatisticsKills = _systemStatistics.Kills(_systemStatistics.Kills.Count - 2)

                    ' The last two samples must be under 75 minutes apart. Example: NPC kills of
                    ' 100 then 120 give "20"; the delta can also be negative; equal counts give an
                    ' empty string.
                    If k1.DataTime - k2.DataTime < TimeSpan.FromMinutes(75) Then
                        Dim npcDelta As Long = k1.NpcKills - k2.NpcKills

                        If npcDelta <> 0 Then
                            Me.CurrentSystemStatistic = npcDelta
                        Else
                            Me.CurrentSystemStatistic = String.Empty
                        End If
                    Else
                        Me.CurrentSystemStatistic = "Unknown"
                    End If
                Else
                    Me.CurrentSystemStatistic = "Unknown"
                End If

            Case Near.Models.Enums.TacticalSystemStatisticTypes.Sovereignty
                ' Sovereignty is copied as it is, with no formatting or empty check.
                Me.CurrentSystemStatistic = _systemStatistics.Sovereignty

        End Select
    End Sub


#End Region


#Region "Event Handlers"

    'Disabling Context Menu
    Private Sub TacticalSystem_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles Me.ContextMenuOpening
        ' Marks the event handled, which suppresses the menu, only while the map-editing setting
        ' is on.
        If Core.ViewModelLocator.TacticalMapViewModel.NearMngr.Settings.EnableTacticalMapEditing Then
            e.Handled = True
        End If
    End Sub

    Private Sub _settings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _settings.PropertyChanged
        ' Size changes are applied directly and need no loop guard, as this handler only watches
        ' this item's X and Y.
        If e.PropertyName = "Width" Then
            Me.Width = _settings.Width
        ElseIf e.PropertyName = "Height" Then
            Me.Height = _settings.Height
        End If

        If e.PropertyName = "X" AndAlso Not _deferXChange Then
            ' Displacement is the settings' new X minus the item's current X; e.g. 130 against 100
            ' moves connection points by (30, 0) before connected items update.
            Dim displacement As Point = New Point(_settings.X - Me.X, 0)

            Me.X = _settings.X

            UpdateConnectionPointLocations(displacement)
            UpdateConnectedItems()
        Else
            ' This Else also runs for any other property name, so a pending defer flag is cleared
            ' by the next settings event of any kind.
            _deferXChange = False
        End If

        If e.PropertyName = "Y" AndAlso Not _deferYChange Then
            Dim displacement As Point = New Point(0, _settings.Y - Me.Y)

            Me.Y = _settings.Y

            UpdateConnectionPointLocations(displacement)
            UpdateConnectedItems()
        Else
            _deferYChange = False
        End If


        ' Every settings change is reported as an edit of this item, whether or not it moved it.
        OnWorkSpaceItemPropertyEdited(Me, New WorkSpaceItemPropertyEditedEventArgs(e.PropertyName))
    End Sub
    Private Sub TacticalSystem_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles Me.PropertyChanged
        If e.PropertyName = "X" Then
            ' Set before writing settings, so the resulting settings event does not move the item
            ' a second time.
            _deferXChange = True

            _settings.X = Me.X
        End If

        If e.PropertyName = "Y" Then
            _deferYChange = True

            _settings.Y = Me.Y
        End If
    End Sub

#End Region


#Region "Shared Methods"

    Public Overrides Function ToString() As String
        ' Position and size are rounded to two decimals, e.g. "A: (10.5, 3) - 60 x 20".
        Return String.Format("{0}: ({1}, {2}) - {3} x {4}", _itemName, Math.Round(_x, 2), Math.Round(_y, 2), Math.Round(Me.Width, 2), Math.Round(Me.Height, 2))
    End Function

#End Region


End Class
End Namespace
