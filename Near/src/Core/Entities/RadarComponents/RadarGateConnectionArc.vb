' Draws a curved connection between two points as a WPF Path that holds one elliptical arc
' segment. The constructor stores the endpoints, a height and an opacity. CreateShape turns these
' into a PathGeometry, styles the Path through the inherited style key and keeps it, so that
' Opacity changes reach it. Endpoint and height changes are only picked up by the next CreateShape
' call.
Imports Near.Core.Entities.EventArguments
Imports System.Drawing
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Media

Namespace Core.Entities.RadarComponents
''' <summary>
''' Defines an arc between 2 gates.
''' </summary>
Public Class RadarGateConnectionArc
    Inherits RadarComponent

#Region "Fields"
    Private _currentArc As Shapes.Path
    Private _startingPoint As PointF
    Private _endPoint As PointF
    ''' <summary>
    ''' Vertical radius of the ellipse the arc is cut from, in the same units as the points.
    ''' </summary>
    Private _height As Double
    Private _opacity As Double
#End Region

#Region "Properties"
    Public Property StartingPoint As PointF
        Get
            Return Me._startingPoint
        End Get
        Set(value As PointF)
            If Not Me._startingPoint = value Then
                Me._startingPoint = value
            End If
        End Set
    End Property

    Public Property EndPoint As PointF
        Get
            Return Me._endPoint
        End Get
        Set(value As PointF)
            If Not Me._endPoint = value Then
                Me._endPoint = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter is private, so outside code sets the height only through the constructor.
    ''' </summary>
    Public Property Height As Double
        Get
            Return Me._height
        End Get
        Private Set(value As Double)
            If Not Me._opacity = value Then
                Me._height = value
            End If
        End Set
    End Property

    Public Property Opacity As Double
        Get
            Return Me._opacity
        End Get
        Set(value As Double)
            If Not Me._opacity = value Then
                Me._opacity = value
                If Not Me._currentArc Is Nothing Then
                    Me._currentArc.Opacity = Me._opacity
                End If
            End If
        End Set
    End Property
#End Region

#Region "Construction"


    Public Sub New(ByVal id As String, ByVal key As String, ByVal startPoint As PointF, ByVal endPoint As PointF, ByVal height As Double, ByVal opacity As Double)
        MyBase.New(id, key)
        Me._startingPoint = startPoint
        Me._endPoint = endPoint
        Me._opacity = opacity
        Me._height = height
    End Sub

#End Region

#Region "Methods"

    Public Overrides Function CreateShape() As Shapes.Shape
        Dim arcFigure As New PathFigure(),
            arcSegment As New ArcSegment(),
            segments As New PathSegmentCollection(),
            figures As New PathFigureCollection(),
            geo As PathGeometry = New PathGeometry()

        arcFigure.StartPoint = New windows.Point(Me._startingPoint.X, Me._startingPoint.Y)

        arcSegment.Point = New windows.Point(Me._endPoint.X, Me._endPoint.Y)
        ' The X radius is half the horizontal gap, so for points at one height the chord is the
        ' ellipse's full width and the arc is a half ellipse. Example: (10,50) to (110,50) with
        ' height 20 gives radii 50 and 20, and the arc peaks 20 units from the chord. WPF enlarges
        ' radii that are too small to reach both points.
        arcSegment.Size = New windows.Size(Math.Abs(Me._startingPoint.X - Me._endPoint.X) / 2, Me._height)
        arcSegment.IsLargeArc = False
        ' With the start point on the left, a clockwise sweep in screen coordinates (Y grows
        ' downward) bends the arc above the chord; with the points swapped it bends below.
        arcSegment.SweepDirection = SweepDirection.Clockwise
        arcSegment.RotationAngle = 0


        ' The segment goes into the figure and the figure into the geometry; the figure's
        ' StartPoint and the segment's Point are the two ends of the arc.
        segments.Add(arcSegment)
        arcFigure.Segments = segments
        figures.Add(arcFigure)
        geo.Figures = figures
        ' StrokeThickness is set locally, so a Setter for it in the looked-up style does not
        ' override it, because local values take precedence over style values.
        Me._currentArc = New Shapes.Path() With {
            .Data = geo,
            .StrokeThickness = 1,
            .Opacity = Me._opacity,
            .Style = application.Current.FindResource(Me._StyleKey)
        }

        ' Uses the same z-index 1 as straight connections, below visualizers and systems.
        Controls.Panel.SetZIndex(Me._currentArc, 1)
        Return Me._currentArc
    End Function

    Public Overrides Function CreateObject() As Object
        Return Me.CreateShape()
    End Function

    Public Overrides Function Dispose() As Boolean
        Return True
    End Function

    Public Overrides Function TrySetState(ByVal stateChanges As SystemStateChangedEventArgs, Optional ByVal stateObj As Object = Nothing) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function TrySetStyle(ByVal newStyle As Style, Optional ByVal key As String = Nothing) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function TryStartAnimation(ByVal anim As Storyboard) As Boolean
        Throw New NotImplementedException()
    End Function

#End Region

End Class
End Namespace
