' Copies one edited display setting from a single tactical map item to every item of the same kind
' on the map, and records it as the map-wide setting. The event handler reads the edited
' property's name from e.Parameter and takes the new value from the sender item. System settings
' go to each TacticalSystem's Settings and to the map's _settings. Line thickness goes to jump
' bridges or routes, and dash pattern goes to routes; both land on the map's own LineThickness and
' DashArray properties. A property name matched by no branch leaves everything unchanged.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Runtime.CompilerServices
Imports Near.ESI
Imports Near.ESI.IESI
Imports Near.Models.ESI.Map
Imports Near.Models.ESI.Search
Imports Near.Services.Core.IServices
Imports Talmedor.Collections
Imports Talmedor.Controls.ControlHelpers.CollectionHelpers
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers
Imports Talmedor.Util
Namespace Models.TacticalMap
    Partial Public Class TacticalMap
        Inherits NotifyPropertyChangedExtObject

        ''' <summary>
        ''' Handles a WorkSpaceItemPropertyEdited notification. Each branch follows the same
        ''' pattern: it walks _tacticalMapItems, skips items that are not the right kind by using
        ''' TryCast, and assigns the sender's current value. For example, if Width is set to 120 on
        ''' one system and the map holds three systems, all three Settings.Width values become 120,
        ''' and _settings.Width becomes 120.
        ''' </summary>
        Private Sub UpdateForAllInternal(sender As Object, e As WorkSpaceItemPropertyEditedEventArgs)
            ' The parameter carries the name of the property that was edited, and it is matched
            ' against literal strings below. Renaming a settings property without updating its
            ' string here makes edits to it stop spreading, with no error.
            Dim propertyName = e.Parameter
            If propertyName = "Width" Then
                ' Items that are not TacticalSystem, such as bridges and routes, fail the TryCast
                ' and are skipped. Only systems receive system settings.
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        ' The value is read from the sender's Settings, not from e, so sender must
                        ' be a TacticalSystem for every system-setting branch. CType throws
                        ' InvalidCastException otherwise, but only once a system has been found in
                        ' the list.
                        mapSystem.Settings.Width = CType(sender, TacticalSystem).Settings.Width
                        ' _settings is assigned inside the loop, so the map-wide value is written
                        ' once per system, each time with the same value. It is not updated at all
                        ' when the map holds no TacticalSystem.
                        _settings.Width = CType(sender, TacticalSystem).Settings.Width
                    End If
                Next
            ElseIf propertyName = "Height" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.Height = CType(sender, TacticalSystem).Settings.Height
                        _settings.Height = CType(sender, TacticalSystem).Settings.Height
                    End If
                Next
            ElseIf propertyName = "ShowRegionName" Then
                ' Boolean settings such as ShowRegionName, RectangularForm and UseAlternateColor
                ' spread in the same way as the numeric sizes. An item's own earlier choice is
                ' overwritten, not merged.
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.ShowRegionName = CType(sender, TacticalSystem).Settings.ShowRegionName
                        _settings.ShowRegionName = CType(sender, TacticalSystem).Settings.ShowRegionName
                    End If
                Next
            ElseIf propertyName = "RectangularForm" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.RectangularForm = CType(sender, TacticalSystem).Settings.RectangularForm
                        _settings.RectangularForm = CType(sender, TacticalSystem).Settings.RectangularForm
                    End If
                Next
            ElseIf propertyName = "UseAlternateColor" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.UseAlternateColor = CType(sender, TacticalSystem).Settings.UseAlternateColor
                        _settings.UseAlternateColor = CType(sender, TacticalSystem).Settings.UseAlternateColor
                    End If
                Next
            ElseIf propertyName = "AlternateColorId" Then
                ' AlternateColorId is copied as a plain value. Nothing here checks that the id is
                ' valid for the other systems.
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.AlternateColorId = CType(sender, TacticalSystem).Settings.AlternateColorId
                        _settings.AlternateColorId = CType(sender, TacticalSystem).Settings.AlternateColorId
                    End If
                Next
            ElseIf propertyName = "CornerRadius" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.CornerRadius = CType(sender, TacticalSystem).Settings.CornerRadius
                        _settings.CornerRadius = CType(sender, TacticalSystem).Settings.CornerRadius
                    End If
                Next
            ElseIf propertyName = "SystemNameFontSize" Then
                ' The font size branches from SystemNameFontSize down to FriendlyCountFontSize
                ' differ only in the property they copy. A new setting needs its own ElseIf with
                ' the same body, including the _settings assignment.
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.SystemNameFontSize = CType(sender, TacticalSystem).Settings.SystemNameFontSize
                        _settings.SystemNameFontSize = CType(sender, TacticalSystem).Settings.SystemNameFontSize
                    End If
                Next
            ElseIf propertyName = "RegionNameFontSize" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.RegionNameFontSize = CType(sender, TacticalSystem).Settings.RegionNameFontSize
                        _settings.RegionNameFontSize = CType(sender, TacticalSystem).Settings.RegionNameFontSize
                    End If
                Next
            ElseIf propertyName = "StatisticsFontSize" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.StatisticsFontSize = CType(sender, TacticalSystem).Settings.StatisticsFontSize
                        _settings.StatisticsFontSize = CType(sender, TacticalSystem).Settings.StatisticsFontSize
                    End If
                Next
            ElseIf propertyName = "CharacterNameFontSize" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.CharacterNameFontSize = CType(sender, TacticalSystem).Settings.CharacterNameFontSize
                        _settings.CharacterNameFontSize = CType(sender, TacticalSystem).Settings.CharacterNameFontSize
                    End If
                Next
            ElseIf propertyName = "HostileCountFontSize" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.HostileCountFontSize = CType(sender, TacticalSystem).Settings.HostileCountFontSize
                        _settings.HostileCountFontSize = CType(sender, TacticalSystem).Settings.HostileCountFontSize
                    End If
                Next
            ElseIf propertyName = "StructureCountFontSize" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.StructureCountFontSize = CType(sender, TacticalSystem).Settings.StructureCountFontSize
                        _settings.StructureCountFontSize = CType(sender, TacticalSystem).Settings.StructureCountFontSize
                    End If
                Next
            ElseIf propertyName = "FriendlyCountFontSize" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.FriendlyCountFontSize = CType(sender, TacticalSystem).Settings.FriendlyCountFontSize
                        _settings.FriendlyCountFontSize = CType(sender, TacticalSystem).Settings.FriendlyCountFontSize
                    End If
                Next
            ElseIf propertyName = "CharacterListOffset" Then
                ' The offset branches copy the sender's value unchanged. No per-system adjustment
                ' is made, so all systems end up with the same offset.
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.CharacterListOffset = CType(sender, TacticalSystem).Settings.CharacterListOffset
                        _settings.CharacterListOffset = CType(sender, TacticalSystem).Settings.CharacterListOffset
                    End If
                Next
            ElseIf propertyName = "HostileCountOffset" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.HostileCountOffset = CType(sender, TacticalSystem).Settings.HostileCountOffset
                        _settings.HostileCountOffset = CType(sender, TacticalSystem).Settings.HostileCountOffset
                    End If
                Next
            ElseIf propertyName = "FriendlyCountOffset" Then
                For Each mapItem In _tacticalMapItems
                    Dim mapSystem = TryCast(mapItem, TacticalSystem)
                    If mapSystem IsNot Nothing Then
                        mapSystem.Settings.FriendlyCountOffset = CType(sender, TacticalSystem).Settings.FriendlyCountOffset
                        _settings.FriendlyCountOffset = CType(sender, TacticalSystem).Settings.FriendlyCountOffset
                    End If
                Next
            ElseIf propertyName = "LineThickness" Then
                ' LineThickness is shared by two item kinds. The sender's type picks which kind is
                ' updated, so an edit on a jump bridge reaches only other jump bridges and never
                ' routes.
                Dim jumpBridge = TryCast(sender, TacticalJumpBridge)
                If jumpBridge IsNot Nothing Then
                    For Each mapItem In _tacticalMapItems
                        Dim bridge = TryCast(mapItem, TacticalJumpBridge)
                        If bridge IsNot Nothing Then
                            bridge.LineThickness = jumpBridge.LineThickness
                            ' Me.LineThickness is only written when the map contains at least one
                            ' jump bridge, and it is written once per bridge with the same value.
                            Me.LineThickness = jumpBridge.LineThickness
                        End If
                    Next
                End If
                ' This check is separate from the bridge check above rather than an ElseIf. Which
                ' block runs depends only on whether sender casts to TacticalRoute, and a sender
                ' of neither type changes nothing.
                Dim route = TryCast(sender, TacticalRoute)
                If route IsNot Nothing Then
                    For Each mapItem In _tacticalMapItems
                        Dim ro = TryCast(mapItem, TacticalRoute)
                        If ro IsNot Nothing Then
                            ro.LineThickness = route.LineThickness
                            ' Routes and bridges write to the same Me.LineThickness. The map-wide
                            ' value therefore reflects whichever kind was edited last.
                            Me.LineThickness = route.LineThickness
                        End If
                    Next
                End If
            ElseIf propertyName = "DashArray" Then
                ' Only routes carry a dash pattern here. A DashArray edit raised by any other
                ' sender type is ignored.
                Dim route = TryCast(sender, TacticalRoute)
                If route IsNot Nothing Then
                    For Each mapItem In _tacticalMapItems
                        Dim ro = TryCast(mapItem, TacticalRoute)
                        If ro IsNot Nothing Then
                            ro.DashArray = route.DashArray
                            ' The sender's DashArray value is assigned to each route and to the
                            ' map as is. Whether they then share one instance depends on the
                            ' property's type.
                            Me.DashArray = route.DashArray
                        End If
                    Next
                End If
            End If
        End Sub

    End Class
End Namespace
