' Shows a styled ellipse around a system and runs a path-visualization storyboard on it.
' CreateShape builds the ellipse centred on the outline's location. StartVisualizingPath must come
' after CreateShape: it stops any storyboard it started before, then begins a new one on that
' ellipse, built from the system intel's elapsed visualization time.
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.EventArguments

Namespace Core.Entities.RadarComponents
''' <summary>
''' Defines a circle that visualizes a path through a system.
''' </summary>
Public Class RadarPathVisualizer
    Inherits RadarComponent

#Region "Fields"
    ''' <summary>
    ''' Location is the centre point; Width and Height give the ellipse size.
    ''' </summary>
    Private _shape As RectangleF
    Private WithEvents _currentEllipse As Ellipse
    Private _animation As Storyboard
    Private ReadOnly _isoLevel As UInteger
#End Region

#Region "Properties"
    Public Property Shape As RectangleF
        Get
            Return Me._shape
        End Get
        Set(ByVal value As RectangleF)
            If _shape <> value Then
                Me._shape = value

            End If
        End Set
    End Property

    Public ReadOnly Property IsoLevel As UInteger
        Get
            Return Me._isoLevel
        End Get
    End Property

#End Region

#Region "Construction"

    Public Sub New(ByVal id As String, ByVal key As String, ByVal shapeOutline As RectangleF, ByVal iso As UInteger)
        MyBase.New(id, key)
        Me._shape = shapeOutline
        Me._isoLevel = iso
    End Sub

#End Region

#Region "Methods"

    Public Overrides Function CreateShape() As System.Windows.Shapes.Shape
        Me._currentEllipse = New Ellipse With {
            .Width = _shape.Width,
            .Height = _shape.Height,
            .Style = application.Current.FindResource(Me._StyleKey)
        }

        ' Subtracting half the size centres the ellipse on Location. For example, location
        ' (100,60) and size 20×20 give left 90 and top 50.
        Controls.Canvas.SetLeft(_currentEllipse, _shape.Location.X - (_shape.Width / 2))
        Controls.Canvas.SetTop(_currentEllipse, _shape.Location.Y - (_shape.Height / 2))
        ' Z-index 2 keeps the visualizer above connections and text (1) but below system circles
        ' (3).
        controls.Panel.SetZIndex(_currentEllipse, 2)

        Return Me._currentEllipse
    End Function

    Public Overrides Function CreateObject() As Object
        Return Me.CreateShape
    End Function

    Public Sub StartVisualizingPath(ByVal systemInfo As SystemIntel)
        ' Stopping the earlier storyboard on the same ellipse keeps repeated calls from leaving
        ' two visualizations running together.
        If Not Me._animation Is Nothing Then
            Me._animation.Stop(Me._currentEllipse)
        End If

        ' systemInfo must not be Nothing, because its elapsed visualization time is read here and
        ' passed to the storyboard factory.
        Me._animation = ApplicationConstants.GetPathVisualizationAnimation(systemInfo.ElapsedPathVisualizationTime)

        ' Begin is controllable (True) so a later call can Stop it. Any exception from Begin is
        ' discarded, so one failed animation doesn't stop the re-render of the other systems.
        Try
            Me._animation.Begin(Me._currentEllipse, True)
        Catch ex As Exception

        End Try
    End Sub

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

    ''' <summary>
    ''' The id serves as the display text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Me._Id}"
    End Function
#End Region

End Class
End Namespace
