' Places a styled text label on the radar as a WPF TextBlock rather than a shape, so it is built
' through CreateObject instead of CreateShape. The label's top-left corner sits at the outline's
' location, and its Name is the component id. The Text and Shape setters only change stored
' values; a TextBlock that already exists keeps its text and position.
Imports System.Drawing
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Media.Animation
Imports Near.Core.Entities.EventArguments

Namespace Core.Entities.RadarComponents
''' <summary>
''' Defines a text label placed on the radar.
''' </summary>
Public Class RadarText
    Inherits RadarComponent

#Region "Fields"
    Private _currentText As TextBlock
    Private _text As String
    ''' <summary>
    ''' Only Location is read, and its X and Y give the label's top-left corner, unlike the centred
    ''' ellipses.
    ''' </summary>
    Private _shape As RectangleF
#End Region

#Region "Properties"
    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            If Not _text = value Then
                Me._text = value
            End If
        End Set
    End Property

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


#End Region

#Region "Construction"

    Public Sub New(ByVal id As String, ByVal key As String, txt As String, ByVal shapeOutline As RectangleF)
        MyBase.New(id, key)
        Me._shape = shapeOutline
        Me._text = txt
    End Sub

#End Region

#Region "Methods"

    Public Overrides Function CreateObject() As Object

        ' The id must be a valid WPF element name, because the Name assignment validates it and
        ' throws otherwise.
        Me._currentText = New TextBlock() With {
            .Name = Me._Id,
            .Text = Me._text,
            .Style = application.Current.FindResource(Me._StyleKey)
        }

        Canvas.SetLeft(_currentText, _shape.Location.X)
        Canvas.SetTop(_currentText, _shape.Location.Y)
        ' Z-index 1 puts labels on the same layer as connections, under visualizers and systems.
        controls.Panel.SetZIndex(_currentText, 1)
        Return Me._currentText
    End Function

    Public Overrides Function Dispose() As Boolean
        Return True
    End Function

    Public Overrides Function CreateShape() As Shapes.Shape
        Throw New NotImplementedException()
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
