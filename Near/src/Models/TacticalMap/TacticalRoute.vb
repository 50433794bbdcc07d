' A route is a gate line that also carries a dash pattern, and TacticalRouteData is its saved
' form. The line's target is held relative to its start, so Clone and GetSaveData add _x and _y to
' _x2 and _y2 to rebuild the absolute target point. Every PropertyChanged on a route is re-raised
' as a workspace edit event carrying the same property name.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers

Namespace Models.TacticalMap
    Public Class TacticalRoute
        Inherits TacticalGate

        Protected _dashArray As DoubleCollection


        Public Property DashArray As DoubleCollection
            Set
                SetProperty(_dashArray, Value)
            End Set
            Get
                Return _dashArray
            End Get
        End Property

        Public Sub New(id As Long, n As String, startPoint As Point, targetPoint As Point, lineThickness As Double, dashArray As DoubleCollection)
            ' Without cloned lists, Nothing is passed for both the connections and the
            ' disconnects.
            Me.New(id, n, startPoint, targetPoint, lineThickness, dashArray, Nothing, Nothing)
        End Sub

        Public Sub New(id As Long, n As String, startPoint As Point, targetPoint As Point, lineThickness As Double, dashArray As DoubleCollection,
                       clonedConnections As List(Of ItemConnection), clonedDisconnects As List(Of ItemConnection))
            MyBase.New(id, n, startPoint, targetPoint, lineThickness, clonedConnections, clonedDisconnects)

            ' Seeds the field with the default pattern {4, 4}, the same default a loaded map gives
            ' a route saved without one, before the setter applies the argument.
            _dashArray = New DoubleCollection() From {4, 4}
            ' Turned on after the base constructor has run, so routes can be selected and show a
            ' selection outline.
            CanBeSelected = True
            CanShowSelection = True
            DashArray = dashArray
        End Sub

        Public Overrides Function Clone() As Object
            ' Example: a start at (100, 50) with _x2 = 30 and _y2 = -10 gives an absolute target
            ' of (130, 40).
            Return New TacticalRoute(_id, _itemName, New Point(_x, _y), New Point(_x2 + _x, _y2 + _y), _lineThickness, _dashArray, GetClonedConnections, _clonedDisconnects)
        End Function

        Public Overrides Function GetSaveData() As Object
            ' The saved data holds both ends as absolute coordinates plus the cloned connections.
            Return New TacticalRouteData(_id, _itemName, _x, _y, _x2 + _x, _y2 + _y, _lineThickness, _dashArray, GetClonedConnections)
        End Function

        Private Sub TacticalRoute_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles Me.PropertyChanged
            OnWorkSpaceItemPropertyEdited(Me, New WorkSpaceItemPropertyEditedEventArgs(e.PropertyName))
        End Sub
    End Class

    Public Class TacticalRouteData
        Inherits TacticalGateData

        Protected _dashArray As DoubleCollection


        Public Property DashArray As DoubleCollection
            Set
                SetProperty(_dashArray, Value)
            End Set
            Get
                Return _dashArray
            End Get
        End Property

        ''' <summary>
        ''' Public parameterless constructor so the serializer can create instances while reading.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(id As Long, n As String, x As Double, y As Double, x2 As Double, y2 As Double,
                      lineThickness As Double, dashArray As DoubleCollection, connections As List(Of ItemConnection))
            MyBase.New(id, n, x, y, x2, y2, lineThickness, connections)

            ' Assigns the field directly, bypassing the setter's SetProperty call.
            _dashArray = dashArray
        End Sub

        ''' <summary>
        ''' Example: {4, 4} returns False and is left out. {6, 2} has two entries but a non-4 value,
        ''' so it returns True.
        ''' </summary>
        Public Overloads Function ShouldSerializeDashArray() As Boolean
            ' The pattern is written only if it differs from the {4, 4} default, so an empty
            ' (solid) pattern or one of another length is kept.
            Return _dashArray.Count <> 2 OrElse _dashArray.Where(Function(a) a <> 4.0).Any
        End Function
    End Class
End Namespace
