' Holds state records for workspace view changes: WsResize keeps a resize kind, its expand and
' shrink operation maps, an optional shift vector and the affected items handed to WsAction;
' WsScrollInfo stores scroll offsets and content scale; ZoomAction stores a view rectangle with a
' zoom level. Each class receives its state through its constructor and exposes it through
' properties. Each overrides ToString to give a short summary string. ZoomAction also overrides
' Equals so two snapshots can be compared by rectangle and near-equal zoom.
Imports System.Windows
Imports Talmedor.Controls.Enums
Imports Talmedor.Util

Namespace Controls.ControlHelpers.WorkSpaceHelpers
    ''' <summary>
    ''' This class is responsible for the states of resizing operations.
    ''' </summary>
    Public Class WsResize
        Inherits WsAction

        ''' <summary>
        ''' Left as the zero vector by the first constructor, since Vector is a structure; only the
        ''' second constructor sets it.
        ''' </summary>
        Private ReadOnly _delta As Vector
        Private ReadOnly _resizeType As ResizeTypes
        ''' <summary>
        ''' Maps each expansion area to an unsigned amount; neither map is Nothing after
        ''' construction, because each constructor substitutes an empty dictionary for a missing
        ''' one.
        ''' </summary>
        Private ReadOnly _expandOperations As IDictionary(Of ExpansionAreas, UInteger)
        Private ReadOnly _shrinkOperations As IDictionary(Of ExpansionAreas, UInteger)

        Public ReadOnly Property Delta As Vector
            Get
                Return _delta
            End Get
        End Property

        Public ReadOnly Property ResizeType() As ResizeTypes
            Get
                Return _resizeType
            End Get
        End Property

        Public ReadOnly Property ExpandOperations() As IDictionary(Of ExpansionAreas, UInteger)
            Get
                Return _expandOperations
            End Get
        End Property

        Public ReadOnly Property ShrinkOperations() As IDictionary(Of ExpansionAreas, UInteger)
            Get
                Return _shrinkOperations
            End Get
        End Property

        ''' <summary>
        ''' This constructor is for AddExpand and MoveExpand resizing operations.
        ''' </summary>
        Public Sub New(expandOperations As IDictionary(Of ExpansionAreas, UInteger), shrinkOperations As IDictionary(Of ExpansionAreas, UInteger), t As ResizeTypes, Optional items As IList(Of WorkSpaceItem) = Nothing)
            ' The items go to WsAction, which supplies the _targetItems that ToString counts.
            MyBase.New(items)
            _resizeType = t
            _expandOperations = expandOperations
            ' Substituting an empty dictionary lets ToString and callers read Count without a null
            ' check.
            If _expandOperations Is Nothing Then
                _expandOperations = New Dictionary(Of ExpansionAreas, UInteger)
            End If

            _shrinkOperations = shrinkOperations
            If _shrinkOperations Is Nothing Then
                _shrinkOperations = New Dictionary(Of ExpansionAreas, UInteger)
            End If
        End Sub

        ''' <summary>
        ''' This constructor is for MoveShrink and RemoveShrink resizing operations.
        ''' </summary>
        Public Sub New(expandOperations As IDictionary(Of ExpansionAreas, UInteger), shrinkOperations As IDictionary(Of ExpansionAreas, UInteger), t As ResizeTypes, delta As Vector, Optional items As IList(Of WorkSpaceItem) = Nothing)
            MyBase.New(items)
            _resizeType = t
            _expandOperations = expandOperations
            If _expandOperations Is Nothing Then
                _expandOperations = New Dictionary(Of ExpansionAreas, UInteger)
            End If

            _shrinkOperations = shrinkOperations
            If _shrinkOperations Is Nothing Then
                _shrinkOperations = New Dictionary(Of ExpansionAreas, UInteger)
            End If
            _delta = delta

        End Sub

        Public Overrides Function ToString() As String
            Dim res As String
            ' AddExpand and MoveExpand report only the expand map; for example, MoveExpand with
            ' two expand entries and three items gives "MoveExpand - Operations: 2 - Items: 3)".
            If _resizeType = ResizeTypes.AddExpand OrElse _resizeType = ResizeTypes.MoveExpand Then
                res = String.Format("{0} - Operations: {1} - Items: {2})", _resizeType.ToString(), _expandOperations.Count, _targetItems.Count)
            ElseIf _resizeType = ResizeTypes.MoveShrink OrElse _resizeType = ResizeTypes.RemoveShrink Then
                res = String.Format("{0} - Operations: {1} - Items: {2})", _resizeType.ToString(), _shrinkOperations.Count, _targetItems.Count)
            Else
                res = String.Format("{0} - Expand Operations: {1} - Shrink Operations: {2} - Items: {3})", _resizeType.ToString(), _expandOperations.Count, _shrinkOperations.Count, _targetItems.Count)
            End If
            Return res
        End Function
    End Class

    ''' <summary>
    ''' The Serializable attribute lets runtime serializers that honor it persist the three numbers.
    ''' </summary>
    <Serializable()>
    Public Class WsScrollInfo
        Public Property VerticalOffset() As Double
        Public Property HorizontalOffset() As Double
        Public Property ContentScale() As Double

        ''' <summary>
        ''' Takes the horizontal offset before the vertical one, the reverse of the property order,
        ''' so positional arguments must follow this order.
        ''' </summary>
        Public Sub New(hOffset As Double, vOffset As Double, cScale As Double)
            VerticalOffset = vOffset
            HorizontalOffset = hOffset
            ContentScale = cScale
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("ContentScale: {0} - hOffSet: {1} - vOffSet: {2}", ContentScale, HorizontalOffset, VerticalOffset)
        End Function
    End Class

    ''' <summary>
    ''' This class is a ZoomAction as part of the Undo and Redo functionality.
    ''' </summary>
    Public Class ZoomAction

        Private ReadOnly _rect As Rect
        ''' <summary>
        ''' The zoom state
        ''' </summary>
        Private ReadOnly _zoom As Double
        ''' <summary>
        ''' The rectangle.
        ''' </summary>
        Public ReadOnly Property Rect As Rect
            Get
                Return _rect
            End Get
        End Property

        Public ReadOnly Property Zoom As Double
            Get
                Return _zoom
            End Get
        End Property

        ''' <summary>
        ''' The constructor
        ''' </summary>
        Public Sub New(offsetX As Double, offsetY As Double, width As Double, height As Double, zoom As Double)
            _rect = New Rect(offsetX, offsetY, width, height)
            _zoom = zoom
        End Sub

        Public Overrides Function ToString() As String
            ' Only the rectangle's position appears; width and height are left out.
            Return String.Format("Rectangle: ({0}, {1}) - Zoom: {2}", Rect.X, Rect.Y, Zoom)
        End Function

        ''' <summary>
        ''' Equals with a given object.
        ''' </summary>
        Public Overrides Function Equals(obj As [Object]) As Boolean
            ' TryCast yields Nothing for any object that is not a ZoomAction, including Nothing
            ' itself, so such objects compare unequal.
            Dim other As ZoomAction = TryCast(obj, ZoomAction)
            If other Is Nothing Then
                Return False
            End If
            ' Zoom is compared with the tolerance test IsWithinOnePercent rather than exact
            ' equality, while the rectangle must then match exactly; matching zoom alone is not
            ' enough.
            If Zoom.IsWithinOnePercent(other.Zoom) Then
                Return Rect.Equals(other.Rect)
            End If
            Return False
        End Function

    End Class
End Namespace
