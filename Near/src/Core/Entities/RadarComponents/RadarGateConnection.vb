' Draws a straight WPF Line between two points as a radar component. The constructor stores both
' points and an opacity, and CreateShape builds the Line from them with the style found under the
' inherited style key, keeping a reference to it. After that, only Opacity reaches the live Line;
' changed endpoints take effect on the next CreateShape call. CreateObject makes the same call and
' returns the result as Object.
Imports Near.Core.Entities.EventArguments
Imports System.Drawing
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Media.Animation

Namespace Core.Entities.RadarComponents
''' <summary>
''' Defines a line between 2 gates.
''' </summary>
Public Class RadarGateConnection
    Inherits RadarComponent


#Region "Fields"
    ''' <summary>
    ''' Holds the latest Line built by CreateShape and stays Nothing until the first call.
    ''' </summary>
    Private _currentLine As Line
    Private _startingPoint As PointF
    Private _endPoint As PointF
    Private _opacity As Double
#End Region

#Region "Properties"
    ''' <summary>
    ''' Changing a point only updates the stored value; a Line that already exists keeps its old
    ''' coordinates.
    ''' </summary>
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

    Public Property Opacity As Double
        Get
            Return Me._opacity
        End Get
        Set(value As Double)
            If Not Me._opacity = value Then
                Me._opacity = value
                ' The check lets Opacity be set before any shape exists; the stored value is then
                ' applied when CreateShape runs.
                If Not Me._currentLine Is Nothing Then
                    Me._currentLine.Opacity = Me._opacity
                End If
            End If
        End Set
    End Property
#End Region

#Region "Construction"

    Public Sub New(ByVal id As String, ByVal key As String, ByVal startPoint As PointF, ByVal endPoint As PointF, ByVal opacity As Double)
        MyBase.New(id, key)
        Me._startingPoint = startPoint
        Me._endPoint = endPoint
        Me._opacity = opacity
    End Sub

#End Region

#Region "Methods"

    Public Overrides Function CreateShape() As Shapes.Shape
        ' Each call makes a new Line and replaces the stored reference, so later Opacity changes
        ' affect only the newest one. FindResource throws if no resource matches the style key.
        Me._currentLine = New Line() With {
            .X1 = Me._startingPoint.X,
            .Y1 = Me._startingPoint.Y,
            .X2 = Me._endPoint.X,
            .Y2 = Me._endPoint.Y,
            .Opacity = Me._opacity,
            .Style = Application.Current.FindResource(Me._StyleKey)
        }
        ' Z-index 1 puts connections below path visualizers (2) and systems (3) in the same panel.
        Controls.Panel.SetZIndex(Me._currentLine, 1)
        Return Me._currentLine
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
