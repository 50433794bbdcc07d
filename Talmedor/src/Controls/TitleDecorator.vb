' A decorator that draws a four-sided plate behind its child, with optional horizontal "wings"
' running out from the top corners. The top edge runs from LeftWingLength to ActualWidth -
' RightWingLength. The bottom edge is pulled in further by the two support lengths, so the sides
' slant inward. OnRender draws the filled background first, then the outline and wings, and each
' layer has its own opacity. Every property affects both measure and render, and coercion keeps
' lengths non-negative and opacities within 0 to 1. MeasureOverride adds all four lengths to the
' child's desired width.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.ComponentModel

Namespace Controls
    Public Class TitleDecorator
        Inherits Decorator

        Public Sub New()

        End Sub


        Public Property LeftWingLength As Double
            Get
                Return CType(GetValue(LeftWingLengthProperty), Double)
            End Get
            Set(value As Double)
                SetValue(LeftWingLengthProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Sets the length of the top-left wing line and the x offset of the plate's top-left
        ''' vertex.
        ''' </summary>
        Public Shared ReadOnly LeftWingLengthProperty As DependencyProperty = DependencyProperty.Register("LeftWingLength", GetType(Double), GetType(TitleDecorator), New FrameworkPropertyMetadata(CType(0, Double), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, New CoerceValueCallback(AddressOf CoerceLeftWingLength)))
        ''' <summary>
        ''' Negative values become 0. The coercion callbacks for the other three lengths follow the
        ''' same rule. A NaN value passes through unchanged, because NaN &lt; 0 is false.
        ''' </summary>
        Private Shared Function CoerceLeftWingLength(d As DependencyObject, basevalue As Object) As Object
            Dim c As Double = CType(basevalue, Double)
            If c < 0 Then
                Return 0.0
            Else
                Return c
            End If
        End Function

        Public Property LeftWingSupportLength As Double
            Get
                Return CType(GetValue(LeftWingSupportLengthProperty), Double)
            End Get
            Set(value As Double)
                SetValue(LeftWingSupportLengthProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Sets how much further right than LeftWingLength the bottom-left vertex sits, which gives
        ''' the left side its slant.
        ''' </summary>
        Public Shared ReadOnly LeftWingSupportLengthProperty As DependencyProperty = DependencyProperty.Register("LeftWingSupportLength", GetType(Double), GetType(TitleDecorator), New FrameworkPropertyMetadata(CType(0, Double), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, New CoerceValueCallback(AddressOf CoerceLeftWingSupportLength)))
        Private Shared Function CoerceLeftWingSupportLength(d As DependencyObject, basevalue As Object) As Object
            Dim c As Double = CType(basevalue, Double)
            If c < 0 Then
                Return 0.0
            Else
                Return c
            End If
        End Function

        Public Property RightWingLength As Double
            Get
                Return CType(GetValue(RightWingLengthProperty), Double)
            End Get
            Set(value As Double)
                SetValue(RightWingLengthProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Mirrors LeftWingLength: the length of the top-right wing and the inset of the top-right
        ''' vertex from the right edge.
        ''' </summary>
        Public Shared ReadOnly RightWingLengthProperty As DependencyProperty = DependencyProperty.Register("RightWingLength", GetType(Double), GetType(TitleDecorator), New FrameworkPropertyMetadata(CType(0, Double), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, New CoerceValueCallback(AddressOf CoerceRightWingLength)))
        Private Shared Function CoerceRightWingLength(d As DependencyObject, basevalue As Object) As Object
            Dim c As Double = CType(basevalue, Double)
            If c < 0 Then
                Return 0.0
            Else
                Return c
            End If
        End Function

        Public Property RightWingSupportLength As Double
            Get
                Return CType(GetValue(RightWingSupportLengthProperty), Double)
            End Get
            Set(value As Double)
                SetValue(RightWingSupportLengthProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Mirrors LeftWingSupportLength: the extra inset of the bottom-right vertex beyond
        ''' RightWingLength.
        ''' </summary>
        Public Shared ReadOnly RightWingSupportLengthProperty As DependencyProperty = DependencyProperty.Register("RightWingSupportLength", GetType(Double), GetType(TitleDecorator), New FrameworkPropertyMetadata(CType(0, Double), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, New CoerceValueCallback(AddressOf CoerceRightWingSupportLength)))
        Private Shared Function CoerceRightWingSupportLength(d As DependencyObject, basevalue As Object) As Object
            Dim c As Double = CType(basevalue, Double)
            If c < 0 Then
                Return 0.0
            Else
                Return c
            End If
        End Function


        <Category("Border")>
        Public Property BorderThickness As Double
            Get
                Return CType(GetValue(BorderThicknessProperty), Double)
            End Get
            Set(value As Double)
                SetValue(BorderThicknessProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Sets the pen thickness used for both the outline and the wings. The default is 2.
        ''' </summary>
        Public Shared ReadOnly BorderThicknessProperty As DependencyProperty = DependencyProperty.Register("BorderThickness", GetType(Double), GetType(TitleDecorator), New FrameworkPropertyMetadata(CType(2, Double), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, New CoerceValueCallback(AddressOf CoerceBorderThickness)))
        ''' <summary>
        ''' Limits the thickness to half of the smaller actual dimension once both dimensions are
        ''' non-zero. For a 100x30 decorator, a value of 20 becomes 15. Before the first layout both
        ''' sizes are 0, so only the negative check applies. Coercion runs when the value is set or
        ''' explicitly re-coerced, not when the size changes.
        ''' </summary>
        Private Shared Function CoerceBorderThickness(d As DependencyObject, basevalue As Object) As Object
            Dim tDeco As TitleDecorator = CType(d, TitleDecorator)
            Dim c As Double = CType(basevalue, Double)
            If c < 0 Then
                Return 0.0
            ElseIf (c > IIf(tDeco.ActualWidth > tDeco.ActualHeight, tDeco.ActualHeight / 2, tDeco.ActualWidth / 2)) AndAlso (tDeco.ActualHeight <> 0 And tDeco.ActualWidth <> 0) Then
                Return IIf(tDeco.ActualWidth > tDeco.ActualHeight, tDeco.ActualHeight / 2, tDeco.ActualWidth / 2)
            Else
                Return c
            End If
        End Function

        <Category("Border")>
        Public Property BorderOpacity As Double
            Get
                Return CType(GetValue(BorderOpacityProperty), Double)
            End Get
            Set(value As Double)
                SetValue(BorderOpacityProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Applies only to the outline and wings, through the PushOpacity call in OnRender.
        ''' </summary>
        Public Shared ReadOnly BorderOpacityProperty As DependencyProperty = DependencyProperty.Register("BorderOpacity", GetType(Double), GetType(TitleDecorator), New FrameworkPropertyMetadata(CType(1, Double), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, New CoerceValueCallback(AddressOf CoerceBorderOpacity)))
        ''' <summary>
        ''' Clamps to the range 0 to 1. For example, 1.4 becomes 1.0 and -0.2 becomes 0.0.
        ''' </summary>
        Private Shared Function CoerceBorderOpacity(d As DependencyObject, basevalue As Object) As Object
            Dim c As Double = CType(basevalue, Double)
            If c < 0 Then
                Return 0.0
            ElseIf c > 1 Then
                Return 1.0
            Else
                Return c
            End If
        End Function

        <Category("Border")>
        Public Property BorderBrush As Brush
            Get
                Return CType(GetValue(BorderBrushProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(BorderBrushProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The outline and wing brush. The default is an opaque solid colour.
        ''' </summary>
        Public Shared ReadOnly BorderBrushProperty As DependencyProperty = DependencyProperty.Register("BorderBrush", GetType(Brush), GetType(TitleDecorator), New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromArgb(255, 72, 75, 131)), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, Nothing))

        <Category("Background")>
        Public Property BackgroundOpacity As Double
            Get
                Return CType(GetValue(BackgroundOpacityProperty), Double)
            End Get
            Set(value As Double)
                SetValue(BackgroundOpacityProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Applies only to the background fill, through the PushOpacity call in DrawBackground.
        ''' </summary>
        Public Shared ReadOnly BackgroundOpacityProperty As DependencyProperty = DependencyProperty.Register("BackgroundOpacity", GetType(Double), GetType(TitleDecorator), New FrameworkPropertyMetadata(CType(1, Double), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, New CoerceValueCallback(AddressOf CoerceBackgroundOpacity)))
        ''' <summary>
        ''' Clamps to the range 0 to 1, in the same way as CoerceBorderOpacity.
        ''' </summary>
        Private Shared Function CoerceBackgroundOpacity(d As DependencyObject, basevalue As Object) As Object
            Dim c As Double = CType(basevalue, Double)
            If c < 0 Then
                Return 0.0
            ElseIf c > 1 Then
                Return 1.0
            Else
                Return c
            End If
        End Function

        <Category("Background")>
        Public Property BackgroundBrush As Brush
            Get
                Return CType(GetValue(BackgroundBrushProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(BackgroundBrushProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The fill brush for the plate. The default is an opaque solid colour.
        ''' </summary>
        Public Shared ReadOnly BackgroundBrushProperty As DependencyProperty = DependencyProperty.Register("BackgroundBrush", GetType(Brush), GetType(TitleDecorator), New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromArgb(255, 160, 197, 252)), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, Nothing))


        ' Overriden methods 
        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            ' The background is drawn before any lines, so the outline renders on top of the fill.
            MyBase.OnRender(drawingContext)
            Dim borderRect As New Rect(0, 0, ActualWidth, ActualHeight)
            DrawBackground(drawingContext)
            ' Everything drawn until the matching Pop uses BorderOpacity.
            drawingContext.PushOpacity(BorderOpacity)
            Dim p As New Pen
            p.Brush = BorderBrush
            p.Thickness = BorderThickness
            ' Round caps make the separate line segments appear joined at the corners.
            p.EndLineCap = PenLineCap.Round
            p.StartLineCap = PenLineCap.Round
            ' A Double in an If condition is true when it is non-zero. Because the length is
            ' coerced non-negative, the wing is drawn only when its length is positive.
            If LeftWingLength Then
                drawingContext.DrawLine(p, New Point(borderRect.TopLeft.X, borderRect.TopLeft.Y), New Point(borderRect.TopLeft.X + LeftWingLength, borderRect.TopLeft.Y))
            End If
            If RightWingLength Then
                drawingContext.DrawLine(p, New Point(borderRect.TopRight.X - RightWingLength, borderRect.TopRight.Y), New Point(borderRect.TopRight.X, borderRect.TopRight.Y))
            End If
            ' Draws the top edge between the inner ends of the wings. With ActualWidth 200,
            ' LeftWingLength 20 and RightWingLength 30, it runs from x=20 to x=170.
            drawingContext.DrawLine(p,
                                    New Point(borderRect.TopLeft.X + LeftWingLength, borderRect.TopLeft.Y),
                                    New Point(borderRect.TopRight.X - RightWingLength, borderRect.TopRight.Y))
            ' Draws the right side down to the bottom-right vertex. Continuing the example with
            ' RightWingSupportLength 10, it runs from (170,0) to (160,ActualHeight).
            drawingContext.DrawLine(p,
                                    New Point(borderRect.TopRight.X - RightWingLength, borderRect.TopRight.Y),
                                    New Point(borderRect.BottomRight.X - RightWingLength - RightWingSupportLength, borderRect.BottomRight.Y))
            ' Draws the bottom edge between the two support-inset vertices.
            drawingContext.DrawLine(p,
                                    New Point(borderRect.BottomRight.X - RightWingLength - RightWingSupportLength, borderRect.BottomRight.Y),
                                    New Point(borderRect.BottomLeft.X + LeftWingLength + LeftWingSupportLength, borderRect.BottomLeft.Y))
            ' Draws the left side back up to the top-left vertex, which closes the outline.
            drawingContext.DrawLine(p,
                                    New Point(borderRect.BottomLeft.X + LeftWingLength + LeftWingSupportLength, borderRect.BottomLeft.Y),
                                    New Point(borderRect.TopLeft.X + LeftWingLength, borderRect.TopLeft.Y))
            drawingContext.Pop()
        End Sub

        ''' <summary>
        ''' Fills the same four vertices as the outline, using no pen. The wings lie outside this
        ''' shape and receive no fill.
        ''' </summary>
        Private Sub DrawBackground(drawingContext As DrawingContext)
            Dim uiRect As New Rect(0, 0, ActualWidth, ActualHeight)

            Dim startPoint As New Point(uiRect.TopLeft.X + LeftWingLength, 0)

            Dim pathsegcol As New PathSegmentCollection
            pathsegcol.Add(New LineSegment(New Point(uiRect.TopRight.X - RightWingLength, 0), True))
            pathsegcol.Add(New LineSegment(New Point(uiRect.BottomRight.X - RightWingLength - RightWingSupportLength, uiRect.BottomRight.Y), True))
            pathsegcol.Add(New LineSegment(New Point(uiRect.BottomLeft.X + LeftWingLength + LeftWingSupportLength, uiRect.BottomLeft.Y), True))

            ' Passing True closes the figure, so the fill region joins the last vertex back to
            ' startPoint.
            Dim pathfig As New PathFigure(startPoint, pathsegcol, True)
            Dim pathfigcol As New PathFigureCollection
            pathfigcol.Add(pathfig)
            Dim backgroundGeometry As New PathGeometry(pathfigcol)

            drawingContext.PushOpacity(BackgroundOpacity)
            drawingContext.DrawGeometry(BackgroundBrush, Nothing, backgroundGeometry)
            drawingContext.Pop()
        End Sub

        ''' <summary>
        ''' The child is measured against the full constraint, and the result's width is widened by
        ''' all four lengths while its height stays the child's. For example, a 100-wide child with
        ''' lengths 20, 10, 20 and 10 asks for a width of 160. With no child, the desired size is
        ''' 0x0.
        ''' </summary>
        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            Dim c As UIElement = Child
            If Not c Is Nothing Then
                c.Measure(constraint)
                Return New Size With {.Height = c.DesiredSize.Height,
                                      .Width = c.DesiredSize.Width + LeftWingLength + LeftWingSupportLength + RightWingLength + RightWingSupportLength}
            End If
            Return New Size
        End Function
    End Class
End Namespace
