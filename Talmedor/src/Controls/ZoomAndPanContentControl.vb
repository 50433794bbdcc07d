Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Namespace Controls
    ''' <summary>
    ''' A ContentControl that shows its content scaled by ContentScale and shifted by
    ''' ContentOffsetX/Y (in unscaled content units). Hosted in a ScrollViewer with
    ''' CanContentScroll=True it does the scrolling itself through IScrollInfo.
    ''' </summary>
    Public Class ZoomAndPanContentControl
        Inherits ContentControl
        Implements IScrollInfo

#Region "Fields"
        ''' <summary>
        ''' The element that receives the scale and translate transforms; OnApplyTemplate fills it,
        ''' and MakeVisible uses it to map child coordinates into content units.
        ''' </summary>
        Private _content As FrameworkElement
        ''' <summary>
        ''' Shared by every zoom step: OnContentScaleChanged writes ScaleX and ScaleY here and never
        ''' replaces the object, so the TransformGroup built in OnApplyTemplate stays valid.
        ''' </summary>
        Private ReadOnly _scaleTransform As New ScaleTransform(1, 1)
        Private ReadOnly _translateTransform As New TranslateTransform()
        ''' <summary>
        ''' The child's natural size from the last measure, in content units; stays Size.Empty until
        ''' the first measure, and every getter that divides by or subtracts it checks IsEmpty
        ''' first.
        ''' </summary>
        Private _unscaledExtent As Size = Size.Empty
        ''' <summary>
        ''' The arranged size in pixels, recorded by ArrangeOverride and reported to the
        ''' ScrollViewer as the viewport.
        ''' </summary>
        Private _viewport As Size = Size.Empty
        ''' <summary>
        ''' Pixels scrolled by LineUp/Down/Left/Right.
        ''' </summary>
        Private Const _lineSize As Double = 20
        ''' <summary>
        ''' Length of AnimatedZoomToCentered's animation, in seconds.
        ''' </summary>
        Private Const _animationDuration As Double = 0.3
        ''' <summary>
        ''' Lower and upper bounds that CoerceContentScale clamps every ContentScale value into.
        ''' </summary>
        Private Const _minContentScale As Double = 0.01
        Private Const _maxContentScale As Double = 10.0
#End Region

#Region "Dependency Properties"
        ''' <summary>
        ''' Binds two-way by default, so a bound view model sees zoom changes made here; coercion
        ''' runs before the change callback, so OnContentScaleChanged only ever sees a scale from
        ''' 0.01 to 10.
        ''' </summary>
        Public Shared ReadOnly ContentScaleProperty As DependencyProperty = DependencyProperty.Register("ContentScale", GetType(Double), GetType(ZoomAndPanContentControl), New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnContentScaleChanged), New CoerceValueCallback(AddressOf CoerceContentScale)))
        ''' <summary>
        ''' Both offsets are coerced into the range 0 to extent minus viewport, in content units,
        ''' and share one change callback that moves the content.
        ''' </summary>
        Public Shared ReadOnly ContentOffsetXProperty As DependencyProperty = DependencyProperty.Register("ContentOffsetX", GetType(Double), GetType(ZoomAndPanContentControl), New FrameworkPropertyMetadata(0.0, New PropertyChangedCallback(AddressOf OnContentOffsetChanged), New CoerceValueCallback(AddressOf CoerceContentOffsetX)))
        Public Shared ReadOnly ContentOffsetYProperty As DependencyProperty = DependencyProperty.Register("ContentOffsetY", GetType(Double), GetType(ZoomAndPanContentControl), New FrameworkPropertyMetadata(0.0, New PropertyChangedCallback(AddressOf OnContentOffsetChanged), New CoerceValueCallback(AddressOf CoerceContentOffsetY)))

        Public Property ContentScale As Double
            Get
                Return CDbl(GetValue(ContentScaleProperty))
            End Get
            Set(value As Double)
                SetValue(ContentScaleProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The content X coordinate shown at the left edge of the viewport.
        ''' </summary>
        Public Property ContentOffsetX As Double
            Get
                Return CDbl(GetValue(ContentOffsetXProperty))
            End Get
            Set(value As Double)
                SetValue(ContentOffsetXProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The content Y coordinate shown at the top edge of the viewport.
        ''' </summary>
        Public Property ContentOffsetY As Double
            Get
                Return CDbl(GetValue(ContentOffsetYProperty))
            End Get
            Set(value As Double)
                SetValue(ContentOffsetYProperty, value)
            End Set
        End Property
#End Region

#Region "Properties"
        ''' <summary>
        ''' The viewport width in content units.
        ''' </summary>
        Public ReadOnly Property ContentViewportWidth As Double
            Get
                ' Pixels divided by scale, e.g. 800 px wide at scale 2 shows 400 content units.
                Return ActualWidth / ContentScale
            End Get
        End Property

        ''' <summary>
        ''' The viewport height in content units.
        ''' </summary>
        Public ReadOnly Property ContentViewportHeight As Double
            Get
                Return ActualHeight / ContentScale
            End Get
        End Property

        ''' <summary>
        ''' The scale at which the whole content fits into the viewport.
        ''' </summary>
        Public ReadOnly Property ScaleToFitScreen As Double
            Get
                ' With no measured content or a zero-sized control the ratio would divide by zero,
                ' so the current scale is returned unchanged.
                If _unscaledExtent.IsEmpty OrElse _unscaledExtent.Width = 0 OrElse _unscaledExtent.Height = 0 OrElse ActualWidth = 0 OrElse ActualHeight = 0 Then Return ContentScale
                ' E.g. an 800x600 viewport and 1600x600 content give min(0.5, 1) = 0.5.
                Return ViewportHelper.ScaleToFitScreen(ActualWidth, ActualHeight, _unscaledExtent.Width, _unscaledExtent.Height)
            End Get
        End Property
#End Region

#Region "Zooming"
        ''' <summary>
        ''' Zooms to <paramref name="newScale"/> in a short animation, keeping the content centred in the viewport.
        ''' </summary>
        Public Sub AnimatedZoomToCentered(newScale As Double)
            ' Clamped before animating so the animation's end value and the value set on
            ' completion agree.
            newScale = CDbl(CoerceContentScale(Me, newScale))
            Dim animation As New DoubleAnimation(ContentScale, newScale, New Duration(TimeSpan.FromSeconds(_animationDuration))) With {.EasingFunction = New CubicEase()}
            ' When the animation ends it still holds ContentScale at its final value, so it is
            ' removed first; only then does the local assignment take effect.
            AddHandler animation.Completed,
                Sub()
                    BeginAnimation(ContentScaleProperty, Nothing)
                    ContentScale = newScale
                    ' Centring runs after the final scale is set because
                    ' ContentViewportWidth/Height depend on it.
                    CentreContent()
                End Sub
            ' Each animation tick changes ContentScale, so OnContentScaleChanged re-coerces the
            ' offsets and updates the transforms throughout the zoom.
            BeginAnimation(ContentScaleProperty, animation)
        End Sub

        ''' <summary>
        ''' Scrolls so the centre of the content is in the centre of the viewport.
        ''' </summary>
        Private Sub CentreContent()
            ' Nothing to centre before the first measure.
            If _unscaledExtent.IsEmpty Then Return
            ' E.g. extent width 1000 and viewport width 400 content units give offset 300; when
            ' content is smaller than the viewport the negative result is clamped to 0 by
            ' coercion.
            ContentOffsetX = (_unscaledExtent.Width - ContentViewportWidth) / 2
            ContentOffsetY = (_unscaledExtent.Height - ContentViewportHeight) / 2
        End Sub

        Private Shared Function CoerceContentScale(d As DependencyObject, value As Object) As Object
            ' E.g. 25 becomes 10 and 0 becomes 0.01.
            Return System.Math.Min(System.Math.Max(CDbl(value), _minContentScale), _maxContentScale)
        End Function

        Private Shared Sub OnContentScaleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim c = DirectCast(d, ZoomAndPanContentControl)
            c._scaleTransform.ScaleX = c.ContentScale
            c._scaleTransform.ScaleY = c.ContentScale
            ' A new scale changes the viewport size in content units and so the largest allowed
            ' offset; offsets are re-clamped before the translation is computed from them.
            c.CoerceValue(ContentOffsetXProperty)
            c.CoerceValue(ContentOffsetYProperty)
            c.UpdateTranslation()
            c.InvalidateScrollInfo()
        End Sub
#End Region

#Region "Panning"
        Private Shared Function CoerceContentOffsetX(d As DependencyObject, value As Object) As Object
            Dim c = DirectCast(d, ZoomAndPanContentControl)
            ' E.g. extent width 1000, 800 px viewport: at scale 1 the maximum is 200, at scale 2
            ' the viewport covers 400 units and the maximum is 600; no extent or content narrower
            ' than the viewport gives 0.
            Dim max = If(c._unscaledExtent.IsEmpty, 0.0, System.Math.Max(0.0, c._unscaledExtent.Width - c.ContentViewportWidth))
            Return System.Math.Min(System.Math.Max(CDbl(value), 0.0), max)
        End Function

        ''' <summary>
        ''' Same rule as CoerceContentOffsetX, applied to heights.
        ''' </summary>
        Private Shared Function CoerceContentOffsetY(d As DependencyObject, value As Object) As Object
            Dim c = DirectCast(d, ZoomAndPanContentControl)
            Dim max = If(c._unscaledExtent.IsEmpty, 0.0, System.Math.Max(0.0, c._unscaledExtent.Height - c.ContentViewportHeight))
            Return System.Math.Min(System.Math.Max(CDbl(value), 0.0), max)
        End Function

        Private Shared Sub OnContentOffsetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim c = DirectCast(d, ZoomAndPanContentControl)
            ' Keeps the rendered position and the ScrollViewer's scrollbars in step with the new
            ' offset.
            c.UpdateTranslation()
            c.InvalidateScrollInfo()
        End Sub

        Private Sub UpdateTranslation()
            ' The translate comes after the scale in the group, so it is in pixels: offset 100 at
            ' scale 2 shifts the content by -200.
            _translateTransform.X = -ContentOffsetX * ContentScale
            _translateTransform.Y = -ContentOffsetY * ContentScale
        End Sub

        Private Sub InvalidateScrollInfo()
            ' ScrollOwner is set only when a ScrollViewer hosts this control as its scrolling
            ' info; otherwise there is nothing to notify.
            If ScrollOwner IsNot Nothing Then ScrollOwner.InvalidateScrollInfo()
        End Sub
#End Region

#Region "Layout"
        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            ' A template part named PART_Content is preferred; without it the first visual child
            ' is used.
            _content = TryCast(GetTemplateChild("PART_Content"), FrameworkElement)
            If _content Is Nothing AndAlso VisualTreeHelper.GetChildrenCount(Me) > 0 Then
                _content = TryCast(VisualTreeHelper.GetChild(Me, 0), FrameworkElement)
            End If
            If _content IsNot Nothing Then
                Dim transforms As New TransformGroup()
                transforms.Children.Add(_scaleTransform)
                transforms.Children.Add(_translateTransform)
                ' Origin at the top-left so scaling grows right and down, matching the offset
                ' arithmetic that treats content coordinate 0 as the left edge.
                _content.RenderTransformOrigin = New Point(0, 0)
                _content.RenderTransform = transforms
            End If
        End Sub

        ''' <summary>
        ''' The content is measured at its own size; the control takes the space it is given.
        ''' </summary>
        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            ' Measuring with infinite room makes the child report its natural size, which becomes
            ' the unscaled extent.
            Dim infinite As New Size(Double.PositiveInfinity, Double.PositiveInfinity)
            Dim childSize As New Size(0, 0)
            If VisualChildrenCount > 0 Then
                Dim child = TryCast(GetVisualChild(0), UIElement)
                If child IsNot Nothing Then
                    child.Measure(infinite)
                    childSize = child.DesiredSize
                End If
            End If
            _unscaledExtent = childSize
            ' Under an infinite constraint the control takes the child's size instead of returning
            ' infinity, which layout does not allow.
            Dim w = If(Double.IsInfinity(constraint.Width), childSize.Width, constraint.Width)
            Dim h = If(Double.IsInfinity(constraint.Height), childSize.Height, constraint.Height)
            Return New Size(w, h)
        End Function

        Protected Overrides Function ArrangeOverride(arrangeBounds As Size) As Size
            If VisualChildrenCount > 0 Then
                Dim child = TryCast(GetVisualChild(0), UIElement)
                ' The child sits at its own size at the origin; the render transforms alone place
                ' and scale it.
                If child IsNot Nothing Then child.Arrange(New Rect(child.DesiredSize))
            End If
            _viewport = arrangeBounds
            ' A new arranged size changes the viewport and so the allowed offset range, so offsets
            ' are re-clamped before the translation is refreshed.
            CoerceValue(ContentOffsetXProperty)
            CoerceValue(ContentOffsetYProperty)
            UpdateTranslation()
            InvalidateScrollInfo()
            Return arrangeBounds
        End Function
#End Region

#Region "IScrollInfo"
        ''' <summary>
        ''' These three are set by the hosting ScrollViewer.
        ''' </summary>
        Public Property CanVerticallyScroll As Boolean Implements IScrollInfo.CanVerticallyScroll
        Public Property CanHorizontallyScroll As Boolean Implements IScrollInfo.CanHorizontallyScroll
        Public Property ScrollOwner As ScrollViewer Implements IScrollInfo.ScrollOwner

        Public ReadOnly Property ExtentWidth As Double Implements IScrollInfo.ExtentWidth
            Get
                ' Extent reported to the ScrollViewer in pixels, i.e. content size times scale.
                Return If(_unscaledExtent.IsEmpty, 0.0, _unscaledExtent.Width * ContentScale)
            End Get
        End Property

        Public ReadOnly Property ExtentHeight As Double Implements IScrollInfo.ExtentHeight
            Get
                Return If(_unscaledExtent.IsEmpty, 0.0, _unscaledExtent.Height * ContentScale)
            End Get
        End Property

        Public ReadOnly Property ViewportWidth As Double Implements IScrollInfo.ViewportWidth
            Get
                Return If(_viewport.IsEmpty, 0.0, _viewport.Width)
            End Get
        End Property

        Public ReadOnly Property ViewportHeight As Double Implements IScrollInfo.ViewportHeight
            Get
                Return If(_viewport.IsEmpty, 0.0, _viewport.Height)
            End Get
        End Property

        Public ReadOnly Property HorizontalOffset As Double Implements IScrollInfo.HorizontalOffset
            Get
                ' Offsets reported in pixels, the same units as the extent.
                Return ContentOffsetX * ContentScale
            End Get
        End Property

        Public ReadOnly Property VerticalOffset As Double Implements IScrollInfo.VerticalOffset
            Get
                Return ContentOffsetY * ContentScale
            End Get
        End Property

        Public Sub SetHorizontalOffset(offset As Double) Implements IScrollInfo.SetHorizontalOffset
            ' The ScrollViewer gives pixels; dividing by the scale stores content units, e.g. 300
            ' px at scale 1.5 gives 200.
            ContentOffsetX = offset / ContentScale
        End Sub

        Public Sub SetVerticalOffset(offset As Double) Implements IScrollInfo.SetVerticalOffset
            ContentOffsetY = offset / ContentScale
        End Sub

        Public Sub LineUp() Implements IScrollInfo.LineUp
            ' A line is 20 screen pixels at any zoom, e.g. 10 content units at scale 2.
            ContentOffsetY -= _lineSize / ContentScale
        End Sub

        Public Sub LineDown() Implements IScrollInfo.LineDown
            ContentOffsetY += _lineSize / ContentScale
        End Sub

        Public Sub LineLeft() Implements IScrollInfo.LineLeft
            ContentOffsetX -= _lineSize / ContentScale
        End Sub

        Public Sub LineRight() Implements IScrollInfo.LineRight
            ContentOffsetX += _lineSize / ContentScale
        End Sub

        Public Sub PageUp() Implements IScrollInfo.PageUp
            ' A page is one viewport in content units, which is one viewport of pixels on screen.
            ContentOffsetY -= ContentViewportHeight
        End Sub

        Public Sub PageDown() Implements IScrollInfo.PageDown
            ContentOffsetY += ContentViewportHeight
        End Sub

        Public Sub PageLeft() Implements IScrollInfo.PageLeft
            ContentOffsetX -= ContentViewportWidth
        End Sub

        Public Sub PageRight() Implements IScrollInfo.PageRight
            ContentOffsetX += ContentViewportWidth
        End Sub

        Public Sub MouseWheelUp() Implements IScrollInfo.MouseWheelUp
            ' Wheel scrolling moves by the same amount as one line step.
            LineUp()
        End Sub

        Public Sub MouseWheelDown() Implements IScrollInfo.MouseWheelDown
            LineDown()
        End Sub

        Public Sub MouseWheelLeft() Implements IScrollInfo.MouseWheelLeft
            LineLeft()
        End Sub

        Public Sub MouseWheelRight() Implements IScrollInfo.MouseWheelRight
            LineRight()
        End Sub

        ''' <summary>
        ''' Scrolls the smallest distance that brings <paramref name="rectangle"/> of <paramref name="visual"/> into view.
        ''' </summary>
        Public Function MakeVisible(visual As Visual, rectangle As Rect) As Rect Implements IScrollInfo.MakeVisible
            ' Visuals outside the content are left alone and their rectangle returned as given.
            If _content Is Nothing OrElse Not _content.IsAncestorOf(visual) Then Return rectangle
            ' Converted into the content element's own coordinates, which exclude its render
            ' transform, so the result is in content units comparable to the offsets.
            Dim r = visual.TransformToAncestor(_content).TransformBounds(rectangle)
            ' Left edge is checked first, so a rectangle wider than the viewport ends up with its
            ' left edge visible; e.g. offset 100, viewport width 400 and r.Right 600 move the
            ' offset to 200.
            If r.Left < ContentOffsetX Then
                ContentOffsetX = r.Left
            ElseIf r.Right > ContentOffsetX + ContentViewportWidth Then
                ContentOffsetX = r.Right - ContentViewportWidth
            End If
            ' Vertical uses the same rule, with the top edge winning for rectangles taller than
            ' the viewport.
            If r.Top < ContentOffsetY Then
                ContentOffsetY = r.Top
            ElseIf r.Bottom > ContentOffsetY + ContentViewportHeight Then
                ContentOffsetY = r.Bottom - ContentViewportHeight
            End If
            ' The caller gets back the rectangle it passed in, not its transformed bounds.
            Return rectangle
        End Function
#End Region

    End Class
End Namespace
