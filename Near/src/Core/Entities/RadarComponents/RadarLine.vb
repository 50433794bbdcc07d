' Draws a plain styled Line between two points, like the gate connection but without opacity
' control, and names the Line after the component id. CreateShape builds a fresh Line from the
' stored points on each call. Setting a point afterwards changes only the stored value used by the
' next call.
Imports Near.Core.Entities.EventArguments
Imports System.Drawing
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Media.Animation
Namespace Core.Entities.RadarComponents
''' <summary>
''' Defines a line between 2 gates.
''' </summary>
Public Class RadarLine
    Inherits RadarComponent

#Region "Fields"
    ''' <summary>
    ''' Set by CreateShape and Nothing before the first call.
    ''' </summary>
    Private _currentLine As Line
    Private _startingPoint As PointF
    Private _endPoint As PointF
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
#End Region

#Region "Construction"

    Public Sub New(ByVal id As String, ByVal key As String, ByVal startPoint As PointF, ByVal endPoint As PointF)
        MyBase.New(id, key)
        Me._startingPoint = startPoint
        Me._endPoint = endPoint

    End Sub

#End Region

#Region "Methods"

    Public Overrides Function CreateShape() As Shapes.Shape
        ' The id must be a valid WPF element name (letters, digits and underscores, not starting
        ' with a digit), because assigning Name validates it and throws otherwise.
        Me._currentLine = New Line() With {
            .Name = Me._Id,
            .X1 = Me._startingPoint.X,
            .Y1 = Me._startingPoint.Y,
            .X2 = Me._endPoint.X,
            .Y2 = Me._endPoint.Y,
            .Style = application.Current.FindResource(Me._StyleKey)
        }
        ' Z-index 1 shares the connection layer, below visualizers (2) and systems (3).
        Controls.Panel.SetZIndex(Me._currentLine, 1)
        Return Me._currentLine
    End Function

    ''' <summary>
    ''' Returns the same Line that CreateShape builds, typed as Object for callers that also handle
    ''' non-shape components such as text labels.
    ''' </summary>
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
