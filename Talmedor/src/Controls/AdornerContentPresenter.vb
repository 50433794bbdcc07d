' Shows one piece of content in the adorner layer next to an element, placed at a corner of that
' element and pushed out to one side of it. The content sits in a single ContentPresenter that is
' both the only visual child and the only logical child. Placement comes from a Position object
' mirrored by three dependency properties, Corner, Quadrant and OffSet. Two-way bindings tie each
' property to the matching member of AdornerPosition, and each change callback also writes that
' member back and requests a new arrange. Content and ContentVisibility forward to the presenter
' and to the adorner's own Visibility.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Media
Imports Talmedor.Controls.Enums
Imports Talmedor.Controls.ControlHelpers

Namespace Controls
    Public Class AdornerContentPresenter
        Inherits Adorner
        ''' <summary>
        ''' Owns the presenter as this adorner's visual child; GetVisualChild and
        ''' VisualChildrenCount read from it, so it is what the layout and render passes see.
        ''' </summary>
        Private ReadOnly _visuals As VisualCollection = Nothing
        Private ReadOnly _contentPresenter As ContentPresenter = Nothing
        Private _adornerPosition As New Position

#Region " Constructor "


        Public Sub New(adornedElement As UIElement)
            MyBase.New(adornedElement)
            _visuals = New VisualCollection(Me)
            _contentPresenter = New ContentPresenter()
            _visuals.Add(_contentPresenter)
            ' Registered as a logical child too, which matches what LogicalChildren returns.
            Me.AddLogicalChild(_contentPresenter)
            ' ContentVisibility starts Collapsed, so the adorner starts hidden. ContentVisibility copies
            ' its value here only when that property changes.
            Me.ContentVisibility = Visibility.Collapsed
            ' Binds Corner, Quadrant and OffSet to the default Position; the chained constructors
            ' below may then replace it.
            SetPositionBindings()
        End Sub

        Public Sub New(adornedElement As UIElement, adorningElements As Visual)
            Me.New(adornedElement)
            Me.Content = adorningElements
        End Sub

        Public Sub New(adornedElement As UIElement, contentToAdd As Visual,
                       adornedPosition As Position)
            Me.New(adornedElement)
            Me.Content = contentToAdd
            Me.AdornerPosition = adornedPosition
        End Sub


#End Region

#Region " BaseClass Methods "

        ''' <summary>
        ''' Built fresh on each call with just the presenter, so it stays in line with the
        ''' AddLogicalChild call in the constructor.
        ''' </summary>
        Protected Overrides ReadOnly Property LogicalChildren As IEnumerator
            Get
                Dim children As New ArrayList
                children.Add(_contentPresenter)
                Return children.GetEnumerator()
            End Get
        End Property

        ''' <summary>
        ''' The adorner asks for exactly the presenter's desired size, so finalSize in
        ''' ArrangeOverride is normally that size.
        ''' </summary>
        Protected Overrides Function MeasureOverride(constraint As Size) _
                                                      As Size

            _contentPresenter.Measure(constraint)
            Return _contentPresenter.DesiredSize
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) _
                                                      As Size
            ' GetContentBounds covers only what the element draws itself. An element that draws
            ' nothing, such as a panel, returns an empty rect, and then its full RenderSize is
            ' used as the box to anchor to.
            Dim adornedElementRect As Rect =
                VisualTreeHelper.GetContentBounds(Me.AdornedElement)
            If adornedElementRect.IsEmpty Then
                adornedElementRect = New Rect(Me.AdornedElement.RenderSize)
            End If

            Dim desiredLocation As Point = New Point()

            ' Quadrant chooses where the content lies relative to the anchor point: Q1 up and
            ' left, Q2 up and right, Q3 down and right, Q4 down and left, each then shifted by
            ' OffSet. A value outside these four leaves the location at (0,0) and ignores OffSet.
            Select Case Quadrant
                Case QuadrantPosition.Q1
                    desiredLocation =
                        New Point(-finalSize.Width + Me.OffSet.X,
                                  -finalSize.Height + Me.OffSet.Y)

                Case QuadrantPosition.Q2
                    desiredLocation =
                        New Point(0.0 + Me.OffSet.X,
                                  -finalSize.Height + Me.OffSet.Y)

                Case QuadrantPosition.Q3
                    desiredLocation =
                        New Point(0.0 + Me.OffSet.X, 0.0 + Me.OffSet.Y)

                Case QuadrantPosition.Q4
                    desiredLocation =
                        New Point(-finalSize.Width + Me.OffSet.X, 0.0 + Me.OffSet.Y)
            End Select


            ' Corner picks the anchor point on the adorned box and adds the quadrant location to
            ' it. Example: with a box of 200 by 50, content of 80 by 20, BottomRight, Q1 and
            ' OffSet (5,5), the location is (-75,-15). The content is then arranged at (125,35),
            ' so its bottom-right corner lands at (205,55), five units out from the box's corner.
            ' An unknown corner falls back to the TopLeft case.
            Select Case Corner
                Case CornerPosition.TopLeft
                    _contentPresenter.Arrange _
                        (New Rect(desiredLocation, finalSize))

                Case CornerPosition.TopRight
                    _contentPresenter.Arrange _
                        (New Rect(adornedElementRect.Width + desiredLocation.X,
                                  0.0 + desiredLocation.Y, finalSize.Width, _
                                  finalSize.Height))

                Case CornerPosition.BottomRight
                    _contentPresenter.Arrange _
                    (New Rect(adornedElementRect.Width + desiredLocation.X,
                              adornedElementRect.Height + desiredLocation.Y,
                              finalSize.Width, finalSize.Height))

                Case CornerPosition.BottomLeft
                    _contentPresenter.Arrange _
                    (New Rect(0.0 + desiredLocation.X,
                              adornedElementRect.Height + desiredLocation.Y,
                              finalSize.Width, finalSize.Height))

                Case Else
                    _contentPresenter.Arrange _
                           (New Rect(desiredLocation, finalSize))
            End Select

            ' Reports the presenter's rendered size, not finalSize, as the adorner's arranged
            ' size.
            Return _contentPresenter.RenderSize
        End Function

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return _visuals(index)
        End Function

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return _visuals.Count
            End Get
        End Property

#End Region

#Region " Position Implementation "

        Private Sub SetPositionBindings()

            ' Source is the adorner itself, so the path walks through the AdornerPosition property
            ' to the member of the current Position object. Two-way mode sends a changed Corner
            ' back into that member, and the callback writes it as well, so both paths agree.
            Dim cornerBinding As New Binding("AdornerPosition.Corner")
            cornerBinding.Mode = BindingMode.TwoWay
            cornerBinding.Source = Me
            Me.SetBinding(CornerProperty, cornerBinding)

            Dim quadrantBinding As New Binding("AdornerPosition.Quadrant")
            quadrantBinding.Mode = BindingMode.TwoWay
            quadrantBinding.Source = Me
            Me.SetBinding(QuadrantProperty, quadrantBinding)

            Dim offsetBinding As New Binding("AdornerPosition.OffSet")
            offsetBinding.Mode = BindingMode.TwoWay
            offsetBinding.Source = Me
            Me.SetBinding(OffSetProperty, offsetBinding)
        End Sub

        Public Property AdornerPosition As Position
            Get
                Return _adornerPosition
            End Get
            Set
                ' Compared with Position's own <> operator, and nothing happens when the two are
                ' equal. On a change, the three parts are pushed into the dependency properties
                ' here; each callback then writes them back into the new object and invalidates
                ' the arrange.
                If _adornerPosition <> Value Then
                    _adornerPosition = Value
                    Me.Corner = _adornerPosition.Corner
                    Me.Quadrant = _adornerPosition.Quadrant
                    Me.OffSet = _adornerPosition.OffSet
                End If
            End Set
        End Property

#Region "Corner"

        ''' <summary>
        ''' Defaults to TopLeft with Quadrant Q3, so with no position given the content starts at
        ''' the element's top-left corner and extends down and right over it.
        ''' </summary>
        Public Shared ReadOnly CornerProperty As _
          DependencyProperty = DependencyProperty.Register("Corner",
            GetType(CornerPosition), GetType(AdornerContentPresenter),
            New PropertyMetadata(CornerPosition.TopLeft, _
                                 AddressOf OnCornerChanged))

        Public Property Corner As CornerPosition
            Get
                Return DirectCast(GetValue(CornerProperty), CornerPosition)
            End Get
            Set
                SetValue(CornerProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Keeps the Position object in step with the property and asks for a new arrange. Measure
        ''' is not invalidated, because the corner does not change the size.
        ''' </summary>
        Private Shared Sub OnCornerChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim c As AdornerContentPresenter = sender
            Dim value As CornerPosition = DirectCast(e.NewValue, CornerPosition)
            c.AdornerPosition.Corner = value
            c.InvalidateArrange()
        End Sub

#End Region

#Region "Quadrant"

        Public Shared ReadOnly QuadrantProperty As _
           DependencyProperty = DependencyProperty.Register("Quadrant",
            GetType(QuadrantPosition), GetType(AdornerContentPresenter), _
            New PropertyMetadata(QuadrantPosition.Q3, _
                                 AddressOf OnQuadrantChanged))

        Public Property Quadrant As QuadrantPosition
            Get
                Return DirectCast(GetValue(QuadrantProperty), QuadrantPosition)
            End Get
            Set
                SetValue(QuadrantProperty, Value)
            End Set
        End Property

        Private Shared Sub OnQuadrantChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim c As AdornerContentPresenter = sender
            Dim value As QuadrantPosition = DirectCast(e.NewValue, QuadrantPosition)
            c.AdornerPosition.Quadrant = value
            c.InvalidateArrange()
        End Sub

#End Region

#Region "Offset"

        ''' <summary>
        ''' The offset is added to both coordinates of the quadrant location in ArrangeOverride, in
        ''' the adorner's coordinate space.
        ''' </summary>
        Public Shared ReadOnly OffSetProperty As _
           DependencyProperty = DependencyProperty.Register("OffSet",
            GetType(Point), GetType(AdornerContentPresenter),
            New PropertyMetadata(New Point(0.0, 0.0), AddressOf OnOffSetChanged))

        Public Property OffSet As Point
            Get
                Return GetValue(OffSetProperty)
            End Get
            Set
                SetValue(OffSetProperty, Value)
            End Set
        End Property

        Private Shared Sub OnOffSetChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim c As AdornerContentPresenter = sender
            Dim value As Point = e.NewValue
            c.AdornerPosition.OffSet = value
            c.InvalidateArrange()
        End Sub

#End Region

#End Region

#Region " Content Implementation "

#Region " Visibility "

        ''' <summary>
        ''' Registered with AffectsMeasure, AffectsArrange and AffectsRender, so a change also
        ''' queues a full layout pass on the adorner.
        ''' </summary>
        Public Shared ReadOnly ContentVisibilityProperty As _
           DependencyProperty = DependencyProperty.Register("ContentVisibility",
            GetType(Visibility), GetType(AdornerContentPresenter),
            New FrameworkPropertyMetadata(Visibility.Visible,
            FrameworkPropertyMetadataOptions.AffectsMeasure Or _
            FrameworkPropertyMetadataOptions.AffectsArrange Or
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf OnContentVisibilityChanged)))


        Public Property ContentVisibility As Visibility
            Get
                Return GetValue(ContentVisibilityProperty)
            End Get
            Set
                SetValue(ContentVisibilityProperty, Value)
            End Set
        End Property

        Private Shared Sub OnContentVisibilityChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim c As AdornerContentPresenter = sender
            Dim value As Visibility = DirectCast(e.NewValue, Visibility)
            ' Copies to the adorner's own Visibility, which hides or shows the presenter along
            ' with it.
            c.Visibility = value
        End Sub

#End Region

#Region " Content "

        Public Shared ReadOnly ContentProperty As _
           DependencyProperty = DependencyProperty.Register("Content",
            GetType(Object), GetType(AdornerContentPresenter),
            New FrameworkPropertyMetadata(Nothing,
            FrameworkPropertyMetadataOptions.AffectsMeasure Or _
            FrameworkPropertyMetadataOptions.AffectsArrange Or
            FrameworkPropertyMetadataOptions.AffectsRender,
            New PropertyChangedCallback(AddressOf OnContentChanged)))


        Public Property Content As Object
            Get
                Return Me.GetValue(ContentProperty)
            End Get
            Set
                Me.SetValue(ContentProperty, Value)
            End Set
        End Property

        Private Shared Sub OnContentChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim c As AdornerContentPresenter = sender
            If c._contentPresenter IsNot Nothing Then
                ' Hands the value to the presenter, which displays a Visual as itself and shows
                ' other objects through templates or ToString.
                c._contentPresenter.Content = e.NewValue
            End If
        End Sub

#End Region

#End Region

#Region "Adorner Width"

        ''' <summary>
        ''' Defaults to 100, but the default is never pushed to the content: the callback runs only
        ''' when AdornerWidth changes, and setting Content later does not reapply it.
        ''' </summary>
        Public Shared ReadOnly AdornerWidthProperty As _
           DependencyProperty = DependencyProperty.Register("AdornerWidth",
            GetType(Double), GetType(AdornerContentPresenter),
            New PropertyMetadata(100.0, AddressOf OnAdornerWidthChanged))

        Public Property AdornerWidth As Double
            Get
                Return GetValue(AdornerWidthProperty)
            End Get
            Set
                SetValue(AdornerWidthProperty, Value)
            End Set
        End Property

        Private Shared Sub OnAdornerWidthChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim c As AdornerContentPresenter = sender
            Dim value As Double = DirectCast(e.NewValue, Double)
            If c.Content IsNot Nothing Then
                ' Content is typed Object, so Width is resolved late, at run time; content with no
                ' settable Width raises an error here instead of at compile time.
                c.Content.Width = value
            End If
        End Sub

#End Region

#Region "Adorner Height"

        Public Shared ReadOnly AdornerHeightProperty As _
           DependencyProperty = DependencyProperty.Register("AdornerHeight",
            GetType(Double), GetType(AdornerContentPresenter),
            New PropertyMetadata(100.0, AddressOf OnAdornerHeightChanged))

        Public Property AdornerHeight As Double
            Get
                Return GetValue(AdornerHeightProperty)
            End Get
            Set
                SetValue(AdornerHeightProperty, Value)
            End Set
        End Property

        Private Shared Sub OnAdornerHeightChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim c As AdornerContentPresenter = sender
            Dim value As Double = DirectCast(e.NewValue, Double)
            If c.Content IsNot Nothing Then
                ' Works like the width callback: it is resolved at run time and applied only when
                ' AdornerHeight changes, not when Content is replaced.
                c.Content.Height = value
            End If
        End Sub

#End Region

    End Class
End Namespace
