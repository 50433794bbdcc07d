Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Talmedor.DragDropExtended.Enums
Imports System.Windows.Media.Animation
Namespace DragDropExtended
''' <summary>
''' Attached properties configure each drag source and its drop targets. One shared instance holds
''' the state of the current drag across press, move and release, so only one drag is tracked at a
''' time.
''' </summary>
Public Class DragDropExt

#Region " Constant Data Members"
    ''' <summary>
    ''' Both offsets are subtracted from the pointer position to place the preview's top-left. They
    ''' also become part of _delta and so of the move-back distance.
    ''' </summary>
    Private Const _verticalOffset As Double = 15
    Private Const _horizontalOffset As Double = 20

    'design-time issue with relative resource keys
    Private Const _defaultPreviewControlStyle As String = "../Resources/Styling/ControlStyles/DefaultDragDropPreviewControl.xaml"
#End Region

#Region " Data Members "
    ''' <summary>The top window of any drag drop operation (the window that is the root of the visual tree)</summary>
    Private _topWindow As Window
    ''' <summary>Determines if the drop animates to the drop target or just drops immediately</summary>
    Private _animateDrop As Boolean
    ''' <summary>The UIElement (DependencyObject) that represents the source of the drag</summary>
    Private _dragSource As UIElement
    ''' <summary>The initial mouse position, related to the top window of the drag drop operation</summary>
    Private _initialMousePosition As Point
    ''' <summary>The most recent delta (vector) that the mouse traveled while the mouse button is down</summary>
    Private _delta As Point
    ''' <summary>The container where the DragDropPreviewControl will be added</summary>
    Private _dragDropPreviewControlContainer As Canvas
    ''' <summary>The DropTargeCollection that represents the drop targets for the drag source</summary>
    Private _dropTargets As DropTargetCollection
    ''' <summary>The DropTarget that is currently being dragged over</summary>
    Private _overCurrentDropTarget As DropTarget
    ''' <summary>The command that is passed DragAnimationInfo in order for it to be animated</summary>
    Private _dragAnimationCommand As ICommand
    ''' <summary>
    ''' True from the moment capture succeeds until release. While it is True, the source's move
    ''' handler does nothing.
    ''' </summary>
    Private _mouseCaptured As Boolean
    Private _dragDropPreviewControl As DragDropPreviewControl
    Private _dragDropPreviewControlDataContext As Object
    Private _dragContentDataTemplate As Object
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Handlers are wired only to the shared Instance, so an object created through this
    ''' constructor never receives drag events.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region " Singleton "
    ''' <summary>
    ''' Handles initializing the <see cref="DragDropExt"/>
    ''' </summary>
    Private Shared ReadOnly _instance As Lazy(Of DragDropExt) = _
  New Lazy(Of DragDropExt)(Function() New DragDropExt())

    ''' <summary>
    ''' Gets an instance of the <see cref="DragDropExt"/>
    ''' </summary>
    ''' <value>An instance of the <see cref="DragDropExt"/></value>
    ''' <remarks>
    ''' This ensures we don't have to manually create it
    ''' and also limits it to one true instance.
    ''' </remarks>
    Private Shared ReadOnly Property Instance As DragDropExt
        Get
            Return _instance.Value
        End Get
    End Property
#End Region

#Region "IsMouseUp data"
    ''' <summary>
    ''' These are read from the system settings once, when the type is first used, so later changes
    ''' to the system setting are not picked up.
    ''' </summary>
    Private Shared _MinimumHorizontalDragDistance As Double = System.Windows.SystemParameters.MinimumHorizontalDragDistance
    Private Shared _MinimumVerticalDragDistance As Double = System.Windows.SystemParameters.MinimumVerticalDragDistance
#End Region

#Region "MinimumHorizontalDragDistance"
    ''' <summary>
    ''' IsMovementBigEnough reads this shared value, not the attached property of the same name. A
    ''' change here applies to every drag source at once.
    ''' </summary>
    Public Shared Property MinimumHorizontalDragDistance() As Double
        Get
            Return _MinimumHorizontalDragDistance
        End Get
        Set(ByVal value As Double)
            _MinimumHorizontalDragDistance = value
        End Set
    End Property

    ''' <summary>Identifies the MinimumHorizontalDragDistance Dependency Property</summary>
    Public Shared ReadOnly MinimumHorizontalDragDistanceProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("MinimumHorizontalDragDistance", GetType(Double), GetType(DragDropExt),
    New PropertyMetadata(System.Windows.SystemParameters.MinimumHorizontalDragDistance))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetMinimumHorizontalDragDistance(element As DependencyObject, value As Double)
        element.SetValue(MinimumHorizontalDragDistanceProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetMinimumHorizontalDragDistance(element As DependencyObject) As Double
        Return CDbl(element.GetValue(MinimumHorizontalDragDistanceProperty))
    End Function
#End Region

#Region "MinimumVerticalDragDistance"
    Public Shared Property MinimumVerticalDragDistance() As Double
        Get
            Return _MinimumVerticalDragDistance
        End Get
        Set(ByVal value As Double)
            _MinimumVerticalDragDistance = value
        End Set
    End Property

    ''' <summary>Identifies the MinimumVerticalDragDistance Dependency Property</summary>
    Public Shared ReadOnly MinimumVerticalDragDistanceProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("MinimumVerticalDragDistance", GetType(Double), GetType(DragDropExt),
    New PropertyMetadata(System.Windows.SystemParameters.MinimumVerticalDragDistance))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetMinimumVerticalDragDistance(element As DependencyObject, value As Double)
        element.SetValue(MinimumVerticalDragDistanceProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetMinimumVerticalDragDistance(element As DependencyObject) As Double
        Return CDbl(element.GetValue(MinimumVerticalDragDistanceProperty))
    End Function
#End Region

#Region "DependencyProperties"

#Region "DropStateVisual"
    ''' <summary>
    ''' Identifies the <see cref="DropStateVisual"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly DropStateVisualProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("DropStateVisual",
                                                                    GetType(DropStateVisuals),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(DropStateVisuals.Border))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetDropStateVisual(element As DependencyObject, value As DropStateVisuals)
        element.SetValue(DropStateVisualProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetDropStateVisual(element As DependencyObject) As DropStateVisuals
        Return CType(element.GetValue(DropStateVisualProperty), DropStateVisuals)
    End Function
#End Region

#Region "CanDropImage"
    ''' <summary>
    ''' Identifies the <see cref="CanDropImage"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly CanDropImageProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("CanDropImage",
                                                                    GetType(ImageSource),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetCanDropImage(element As DependencyObject, value As ImageSource)
        element.SetValue(CanDropImageProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetCanDropImage(element As DependencyObject) As ImageSource
        Return DirectCast(element.GetValue(CanDropImageProperty), ImageSource)
    End Function
#End Region

#Region "CannotDropImage"
    ''' <summary>
    ''' Identifies the <see cref="CannotDropImage"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly CannotDropImageProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("CannotDropImage",
                                                                    GetType(ImageSource),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetCannotDropImage(element As DependencyObject, value As ImageSource)
        element.SetValue(CannotDropImageProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetCannotDropImage(element As DependencyObject) As ImageSource
        Return DirectCast(element.GetValue(CannotDropImageProperty), ImageSource)
    End Function
#End Region

#Region "AnimateDrop"
    Public Shared ReadOnly AnimateDropProperty As DependencyProperty =
DependencyProperty.RegisterAttached("AnimateDrop", GetType(Boolean),
GetType(DragDropExt), New PropertyMetadata(True))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetAnimateDrop(element As DependencyObject, value As Boolean)
        element.SetValue(AnimateDropProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetAnimateDrop(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(AnimateDropProperty))
    End Function
#End Region

#Region "IsDragSource"
    ''' <summary>
    ''' Identifies the <see cref="IsDragSource"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly IsDragSourceProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("IsDragSource",
                                                                    GetType(Boolean),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(False, AddressOf OnIsDragSourceChanged))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetIsDragSource(element As DependencyObject, value As Boolean)
        element.SetValue(IsDragSourceProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetIsDragSource(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(IsDragSourceProperty))
    End Function

    ''' <summary>
    ''' Handles when the <see cref="IsDragSourceProperty"/> is changed.
    ''' </summary>
    ''' <param name="element"><see cref="DependencyObject"/> the event
    ''' is occurring on.</param>
    ''' <param name="e">Information regarding the event</param>
    ''' <remarks>When IsDragSource is set, we wire up the events. If
    ''' it's cleared, we remove the events</remarks>
    Private Shared Sub OnIsDragSourceChanged(element As DependencyObject,
                                                     e As DependencyPropertyChangedEventArgs)

        ' Get the UIElement we are attached to.
        Dim dragElement As UIElement = TryCast(element, UIElement)

        ' Make sure assigned DependencyObject is an UIElement
        If dragElement IsNot Nothing Then

            ' If we can enable drag/drop...
            If Equals(e.NewValue, True) Then
                ' Wire-up the events

                AddHandler dragElement.PreviewMouseLeftButtonDown, AddressOf Instance.DragSource_PreviewMouseLeftButtonDown
                ' The changed callback runs only when the value actually changes, so setting True
                ' twice does not add the handlers twice. RemoveHandler matches these because the
                ' delegates have the same target (the shared instance) and the same method.
                AddHandler dragElement.PreviewMouseLeftButtonUp, AddressOf Instance.DragSource_PreviewMouseLeftButtonUp
                AddHandler dragElement.PreviewMouseMove, AddressOf Instance.DragSource_PreviewMouseMove
            Else
                ' If the new value is false, remove the events.
                RemoveHandler dragElement.PreviewMouseLeftButtonDown, AddressOf Instance.DragSource_PreviewMouseLeftButtonDown
                RemoveHandler dragElement.PreviewMouseLeftButtonUp, AddressOf Instance.DragSource_PreviewMouseLeftButtonUp
                RemoveHandler dragElement.PreviewMouseMove, AddressOf Instance.DragSource_PreviewMouseMove
            End If
        End If
    End Sub
#End Region

#Region "DragSource PreviewMouse"

    ''' <summary>
    ''' Only records the source and its settings. The drag itself starts in the move handler once
    ''' the pointer has moved far enough.
    ''' </summary>
    Private Sub DragSource_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' An exception in any step is written to the console and swallowed. Fields assigned before
        ' it keep their new values, and the rest keep the values from the previous press.
        Try
            'Define the drag source as the UIElement that the PreviewMouseLeftButtonDown event was raised for
            _dragSource = DirectCast(TryCast(sender, DependencyObject), UIElement)

            If (_dragSource Is Nothing) Then
                Return
            End If

            Dim originalSource As Visual = TryCast(e.OriginalSource, Visual)

            'Find the top window - used in order to assign the mouse cursor
            _topWindow = FindAncestor(Of Window)(originalSource)

            ' The attached property is typed Panel, but the preview is positioned with
            ' Canvas.SetLeft and SetTop. The container must therefore be a Canvas; any other Panel
            ' makes this cast throw and lands in the Catch below.
            _dragDropPreviewControlContainer = DirectCast(DragDropExt.GetDragDropContainer(_dragSource), Canvas)

            'Get the intial mouse position, to use it when the drag-drop ends
            _initialMousePosition = e.GetPosition(_topWindow)

            ' GetDropTargets creates and stores an empty collection when none is set, so
            ' _dropTargets is never Nothing after this line.
            _dropTargets = DragDropExt.GetDropTargets(_dragSource)


            'Get the command for getting the animation data needed for the source drag animation and drop target 'pop' animation
            _dragAnimationCommand = DragDropExt.GetDragAnimationCommand(_dragSource)

            'Get the drag source's content data template (if one was assigned)
            _dragContentDataTemplate = DragDropExt.GetDragPreviewContentDataTemplate(_dragSource)

            'Determines if the Drag Drop operation will animate, or just drop immediately
            _animateDrop = DragDropExt.GetAnimateDrop(_dragSource)

            'Get the drag source's explicitly set drag drop data context
            _dragDropPreviewControlDataContext = DragDropExt.GetDragDropPreviewControlDataContext(TryCast(sender, DependencyObject))
        Catch ex As Exception
            ' Logs the inner exception when there is one, otherwise the exception itself.
            Console.WriteLine("Exception in DragDropExt: " & If(ex.InnerException, ex).ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Clears what the press recorded, so a click without a drag leaves no state behind for the
    ''' next move.
    ''' </summary>
    Private Sub DragSource_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        _topWindow = Nothing
        _dragAnimationCommand = Nothing
        _dragDropPreviewControlDataContext = Nothing
        _dragContentDataTemplate = Nothing
        ' Nothing on a value type gives its default: False for the flags and (0,0) for the points.
        _mouseCaptured = Nothing
        _initialMousePosition = Nothing
        _delta = Nothing
        _dragSource = Nothing
        _animateDrop = Nothing
        _overCurrentDropTarget = Nothing

        'Release mouse capture if drag animation did not take care of it
        If _dragDropPreviewControl IsNot Nothing Then
            _dragDropPreviewControl.ReleaseMouseCapture()
        End If
    End Sub

    Private Sub DragSource_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        'Never initiate drag/drop if mouse is already captured
        If _mouseCaptured Then
            Return
        End If

        'Has the user even pressed their mouse button down?
        If (_initialMousePosition = Nothing) Then
            Return
        Else
            'If movement is small enough, disregard this mouse move event
            If Not IsMovementBigEnough(_initialMousePosition, e.GetPosition(_topWindow)) Then
                Return
            End If
        End If

        Dim previewControlHeight, previewControlWidth As Double

        'Animate the drag source
        If (_dragAnimationCommand IsNot Nothing) Then
            Dim dragAnimationObject As DragAnimationInfo

            dragAnimationObject = New DragAnimationInfo(_dragSource, _dropTargets, DragPhases.Start)

            If _dragAnimationCommand.CanExecute(dragAnimationObject) Then
                _dragAnimationCommand.Execute(dragAnimationObject)
            End If
        End If


        'If a DragDropPreviewControl was not previously assigned, use the default DragDropExtended preview control
        _dragDropPreviewControl = DragDropExt.GetDragDropPreviewControl(_dragSource)
        If _dragDropPreviewControl Is Nothing Then
            _dragDropPreviewControl = New DragDropPreviewControl()
            ' The loaded XAML is indexed by key through late binding, so its root must be a
            ' ResourceDictionary holding a style under this key. This line sits outside any Try,
            ' so a failure here leaves the handler. A new default control is built on every drag,
            ' while a control set on the source is reused.
            _dragDropPreviewControl.Style = Application.LoadComponent(New Uri(_defaultPreviewControlStyle, UriKind.Relative))("DefaultDragDropPreviewControlStyle")
        End If

        'If the user explicitly passes a drag drop preview control data context, assign it
        If _dragDropPreviewControlDataContext IsNot Nothing Then
            ' When no data context is given, the preview keeps the DataContext it already has or
            ' inherits. For a reused control that can be one left from an earlier drag.
            _dragDropPreviewControl.DataContext = _dragDropPreviewControlDataContext
        End If

        'Assign the drag content
        _dragDropPreviewControl.DragContent = DragDropExt.GetDragContent(_dragSource)

        'Override the drag preview control's data template if one was assinged
        If _dragContentDataTemplate IsNot Nothing Then
            _dragDropPreviewControl.ItemTemplate = _dragContentDataTemplate
        End If

        'Copy the drop state visual (border, image, etc) to the preview control
        _dragDropPreviewControl.DropStateVisual = DragDropExt.GetDropStateVisual(_dragSource)

        'Assign other drop state images
        _dragDropPreviewControl.CanDropImage = DragDropExt.GetCanDropImage(_dragSource)
        _dragDropPreviewControl.CannotDropImage = DragDropExt.GetCannotDropImage(_dragSource)

        'If the user has explicitly set custom height and/or width on the drag source, apply them to the control we will show while dragging
        previewControlWidth = DragDropExt.GetPreviewControlWidth(_dragSource)

        ' The default is NaN, and NaN > 0 is False. An unset size, zero or a negative value
        ' therefore leaves the control's own size in place.
        If previewControlWidth > 0 Then _dragDropPreviewControl.Width = previewControlWidth

        previewControlHeight = DragDropExt.GetPreviewControlHeight(_dragSource)

        If previewControlHeight > 0 Then _dragDropPreviewControl.Height = previewControlHeight

        ' Without a container no preview is shown, the mouse is not captured and no container
        ' handlers are added. _mouseCaptured stays False, so every further move past the threshold
        ' repeats the steps above, including the Start command.
        If _dragDropPreviewControlContainer Is Nothing Then
            _dragDropPreviewControl = Nothing
            Exit Sub
        End If

        'Add the DragDropPreviewControl to a Canvas orientated to the top-level,
        'topmost window in the current tree, so the Drop Preview control can 
        'be drawn above ALL other visual elements in the root tree
        _dragDropPreviewControlContainer.Children.Add(_dragDropPreviewControl)

        'Attempt to capture the mouse
        _mouseCaptured = Mouse.Capture(_dragDropPreviewControl)

        'Set the cursor to Hand
        Mouse.OverrideCursor = Cursors.Hand

        'Set the DragDropPreviewControl's initial position
        Canvas.SetLeft(_dragDropPreviewControl, _initialMousePosition.X - _horizontalOffset)
        Canvas.SetTop(_dragDropPreviewControl, _initialMousePosition.Y - _verticalOffset)

        ' These handlers are added for each drag and removed in FinalizePreviewControlMouseUp, so
        ' that method must run once per drag.
        AddHandler _dragDropPreviewControlContainer.PreviewMouseMove,
                AddressOf DragDropPreviewControlContainer_PreviewMouseMove

        AddHandler _dragDropPreviewControlContainer.PreviewMouseUp,
                AddressOf DragDropPreviewControlContainer_PreviewMouseUp
    End Sub

    Private Sub DragDropPreviewControlContainer_PreviewMouseMove(sender As Object, e As MouseEventArgs)


        Dim currentMousePosition As Point

        currentMousePosition = e.GetPosition(_topWindow)

        '* OVERRIDES CHILD WINDOW CURSOR *
        'Set the cursor to Hand
        Mouse.OverrideCursor = Cursors.Hand

        'What is the current mouse position (relative to the top window)?
        currentMousePosition.X = currentMousePosition.X - _horizontalOffset
        currentMousePosition.Y = currentMousePosition.Y - _verticalOffset

        'Calculate the current drag delta, for drag source animation
        _delta = New Point(_initialMousePosition.X - currentMousePosition.X, _initialMousePosition.Y - currentMousePosition.Y)

        'Calculate the new location of the DragDropPreviewControl
        Dim newLocation As Point

        ' Subtracting _delta from the press point gives back the offset-adjusted pointer. The
        ' preview's top-left therefore always sits _horizontalOffset left of the pointer and
        ' _verticalOffset above it.
        newLocation = New Point(_initialMousePosition.X - _delta.X, _initialMousePosition.Y - _delta.Y)

        Canvas.SetLeft(_dragDropPreviewControl, newLocation.X)
        Canvas.SetTop(_dragDropPreviewControl, newLocation.Y)

        ' With no drop targets the drop state is never set during this drag, though the preview
        ' still follows the pointer.
        If _dropTargets.Count = 0 Then
            Exit Sub
        End If

        ' The first target that contains the pointer and whose command can execute wins and ends
        ' the loop. Every target checked before it sets CannotDrop. After the loop the state is
        ' CanDrop only when some target matched on this move.
        For Each currentDropTarget As DropTarget In _dropTargets
            Dim currentDropTargetBounds As Rect

            'relative to parent control
            currentDropTargetBounds = currentDropTarget.
                                      Target.
                                      TransformToVisual(_dragDropPreviewControlContainer).
                                      TransformBounds(New Rect(0, 0,
                                      currentDropTarget.Target.RenderSize.Width,
                                      currentDropTarget.Target.RenderSize.Height))

            'First check if the mouse point is within the drop target and if it's possible to call a DropCommand
            If e.GetPosition(_dragDropPreviewControlContainer).X > currentDropTargetBounds.Left AndAlso e.GetPosition(_dragDropPreviewControlContainer).X < currentDropTargetBounds.Right AndAlso e.GetPosition(_dragDropPreviewControlContainer).Y > currentDropTargetBounds.Top AndAlso e.GetPosition(_dragDropPreviewControlContainer).Y < currentDropTargetBounds.Bottom AndAlso currentDropTarget.DropCommand IsNot Nothing AndAlso currentDropTarget.DropCommand.CanExecute(New DropInfo(currentDropTarget, _dragSource, _dragDropPreviewControlDataContext, _dragDropPreviewControl.DragContent)) Then
                _dragDropPreviewControl.DropState = DropStates.CanDrop

                ' This field is set only on the same pass that sets CanDrop. Whenever the state is
                ' CanDrop on release, it names the target that passed CanExecute. It is not
                ' cleared when the pointer leaves a target, and the release handler reads it only
                ' in the CanDrop case.
                _overCurrentDropTarget = currentDropTarget

                Exit For
            End If

            _dragDropPreviewControl.DropState = DropStates.CannotDrop
        Next
    End Sub

    Private Shared Function CreateDoubleAnimation(ByVal [to] As Double) As DoubleAnimation
        ' No From value is set, so each animation starts from the property's current value. Of the
        ' 250 ms, the first 25 ms accelerate and the last 225 ms decelerate.
        Return New DoubleAnimation() With {.[To] = [to], .Duration = TimeSpan.FromMilliseconds(250), .AccelerationRatio = 0.1, .DecelerationRatio = 0.9}
    End Function

    ''' <summary>
    ''' Plays the drop or move-back animation, then sends the End phase, then clears the press
    ''' state.
    ''' </summary>
    Private Sub DragDropPreviewControlContainer_PreviewMouseUp(sender As Object, e As MouseEventArgs)


        Select Case _dragDropPreviewControl.DropState
            Case DropStates.CanDrop
                Try
                    If _animateDrop Then
                        Dim scaleXDoubleAnimation As DoubleAnimation
                        Dim scaleYDoubleAnimation As DoubleAnimation
                        Dim fadeOutDoubleAnimation As DoubleAnimation
                        Dim moveUpStoryboard As Storyboard

                        'Scale X from 1 to 0
                        scaleXDoubleAnimation = CreateDoubleAnimation(0)
                        ' The scale paths need the preview's RenderTransform to be a
                        ' TransformGroup whose child at index 0 is a ScaleTransform. The move-back
                        ' paths further down need a TranslateTransform at index 3. The preview
                        ' control's style or template has to provide this layout.
                        Storyboard.SetTargetProperty(scaleXDoubleAnimation, New PropertyPath("(UIElement.RenderTransform).(TransformGroup.Children)[0].(ScaleTransform.ScaleX)"))

                        'Scale Y from 1 to 0
                        scaleYDoubleAnimation = CreateDoubleAnimation(0)
                        Storyboard.SetTargetProperty(scaleYDoubleAnimation, New PropertyPath("(UIElement.RenderTransform).(TransformGroup.Children)[0].(ScaleTransform.ScaleY)"))

                        'Fade Opacity out from 1 to 0
                        fadeOutDoubleAnimation = CreateDoubleAnimation(0)
                        Storyboard.SetTargetProperty(fadeOutDoubleAnimation, New PropertyPath("(UIElement.Opacity)"))

                        'Create NEW storyboard
                        moveUpStoryboard = New Storyboard() With {.FillBehavior = FillBehavior.Stop}
                        moveUpStoryboard.Children.Add(scaleXDoubleAnimation)
                        moveUpStoryboard.Children.Add(scaleYDoubleAnimation)
                        moveUpStoryboard.Children.Add(fadeOutDoubleAnimation)
                        ' Cleanup is deferred until the storyboard completes. It relies on
                        ' _dragDropPreviewControl and _dragDropPreviewControlContainer still being
                        ' set at that point, and the resets at the end of this handler leave those
                        ' two fields alone.
                        AddHandler moveUpStoryboard.Completed, Sub(s, args)
                                                                   FinalizePreviewControlMouseUp()
                                                               End Sub
                        ' The drop command below runs only if Begin returns normally. It runs at
                        ' once, while the shrink animation is still playing, not when the
                        ' animation ends.
                        moveUpStoryboard.Begin(_dragDropPreviewControl)

                        If (_overCurrentDropTarget IsNot Nothing) AndAlso _overCurrentDropTarget.DropCommand IsNot Nothing Then
                            _overCurrentDropTarget.DropCommand.Execute(New DropInfo(_overCurrentDropTarget, _dragSource, _dragDropPreviewControlDataContext, _dragDropPreviewControl.DragContent))
                        End If
                    Else
                        If (_overCurrentDropTarget IsNot Nothing) AndAlso _overCurrentDropTarget.DropCommand IsNot Nothing Then
                            _overCurrentDropTarget.DropCommand.Execute(New DropInfo(_overCurrentDropTarget, _dragSource, _dragDropPreviewControlDataContext, _dragDropPreviewControl.DragContent))
                        End If

                        FinalizePreviewControlMouseUp()
                    End If
                Catch ex As Exception
                    FinalizePreviewControlMouseUp()
                End Try
            Case DropStates.CannotDrop
                Try
                    Dim moveOverX, moveOverY As DoubleAnimation


                    If _animateDrop Then
                        Dim fadeOutDoubleAnimation As DoubleAnimation
                        Dim moveOverStoryboard As Storyboard

                        'Translate X to _delta.X pixels
                        moveOverX = CreateDoubleAnimation(_delta.X)
                        Storyboard.SetTargetProperty(moveOverX, New PropertyPath("(UIElement.RenderTransform).(TransformGroup.Children)[3].(TranslateTransform.X)"))

                        'Translate Y to _delta.Y pixels
                        moveOverY = CreateDoubleAnimation(_delta.Y)
                        Storyboard.SetTargetProperty(moveOverY, New PropertyPath("(UIElement.RenderTransform).(TransformGroup.Children)[3].(TranslateTransform.Y)"))

                        'Fade Opacity out from 1 to 0
                        fadeOutDoubleAnimation = CreateDoubleAnimation(0)
                        ' The fade starts at 150 ms and lasts 250 ms. The storyboard, and its
                        ' Completed event, therefore ends at 400 ms, after the 250 ms moves have
                        ' finished.
                        fadeOutDoubleAnimation.BeginTime = TimeSpan.FromMilliseconds(150)
                        Storyboard.SetTargetProperty(fadeOutDoubleAnimation, New PropertyPath("(UIElement.Opacity)"))

                        'Create NEW storyboard
                        moveOverStoryboard = New Storyboard With {.FillBehavior = FillBehavior.Stop}
                        moveOverStoryboard.Children.Add(moveOverX)
                        moveOverStoryboard.Children.Add(moveOverY)
                        moveOverStoryboard.Children.Add(fadeOutDoubleAnimation)
                        AddHandler moveOverStoryboard.Completed, Sub(s, args)
                                                                     FinalizePreviewControlMouseUp()
                                                                 End Sub
                        moveOverStoryboard.Begin(_dragDropPreviewControl)
                    Else
                        FinalizePreviewControlMouseUp()
                    End If
                Catch ex As Exception
                    FinalizePreviewControlMouseUp()
                End Try
        End Select

        ' End is sent right away, while the drop or move-back animation is still playing.
        If (_dragAnimationCommand IsNot Nothing) Then
            Dim dragAnimationObject As DragAnimationInfo

            dragAnimationObject = New DragAnimationInfo(_dragSource, _dropTargets, DragPhases.End)

            If _dragAnimationCommand.CanExecute(dragAnimationObject) Then
                _dragAnimationCommand.Execute(dragAnimationObject)
            End If
        End If

        '* IMPORTANT * 
        _overCurrentDropTarget = Nothing
        ' Resetting the press position and _mouseCaptured makes the source's move handler ignore
        ' moves until the next press records a new position.
        _dragDropPreviewControlDataContext = Nothing
        _initialMousePosition = Nothing
        _mouseCaptured = Nothing
    End Sub

    ''' <summary>
    ''' Runs once per drag, either directly or from a storyboard's Completed event. The guard makes
    ''' a later call, after both fields are cleared, do nothing.
    ''' </summary>
    Private Sub FinalizePreviewControlMouseUp()
        If (_dragDropPreviewControl IsNot Nothing) AndAlso (_dragDropPreviewControlContainer IsNot Nothing) Then
            _dragDropPreviewControlContainer.Children.Remove(_dragDropPreviewControl)

            RemoveHandler _dragDropPreviewControlContainer.PreviewMouseMove, AddressOf DragDropPreviewControlContainer_PreviewMouseMove
            RemoveHandler _dragDropPreviewControlContainer.PreviewMouseUp, AddressOf DragDropPreviewControlContainer_PreviewMouseUp

            'Release mouse capture if drag animation did not take care of it
            If _dragDropPreviewControl IsNot Nothing Then
                ' ReleaseMouseCapture has no effect when the preview does not hold capture.
                _dragDropPreviewControl.ReleaseMouseCapture()
            End If

            _dragDropPreviewControl = Nothing
            ' Cleared so that the next press reads the container again from its source.
            _dragDropPreviewControlContainer = Nothing
            Mouse.OverrideCursor = Nothing
        End If
    End Sub
#End Region

#Region "DragAnimationCommand"
    ''' <summary>
    ''' Identifies the <see cref="DragAnimationCommand"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly DragAnimationCommandProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("DragAnimationCommand",
                                                                    GetType(ICommand),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetDragAnimationCommand(element As DependencyObject, value As ICommand)
        element.SetValue(DragAnimationCommandProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetDragAnimationCommand(element As DependencyObject) As ICommand
        Return DirectCast(element.GetValue(DragAnimationCommandProperty), ICommand)
    End Function
#End Region

#Region "DragContent"
    ''' <summary>
    ''' Identifies the <see cref="DragContent"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly DragContentProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("DragContent",
                                                                    GetType([Object]),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetDragContent(element As DependencyObject, value As [Object])
        element.SetValue(DragContentProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetDragContent(element As DependencyObject) As [Object]
        Return element.GetValue(DragContentProperty)
    End Function
#End Region

#Region "DropTargets"
    ''' <summary>
    ''' Identifies the <see cref="DropTargets"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly DropTargetsProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("DropTargetsInternal",
                                                                    GetType(DropTargetCollection),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Sets the <see cref="DropTargetCollection" /> associated to the passed <see cref="DependencyObject" /> drop target
    ''' </summary>
    ''' <param name="element">The dependency object the Attached Property is being queried on</param>
    ''' <param name="value">The drop target collection</param>
    Public Shared Sub SetDropTargets(element As DependencyObject, value As DropTargetCollection)
        element.SetValue(DropTargetsProperty, value)
    End Sub

    ''' <summary>
    ''' Gets or sets the <see cref="DropTargetCollection" /> associated to the passed <see cref="DependencyObject" /> drop target.
    ''' If no collection is currently associated with the drop target, an empty <see cref="DropTargetCollection" /> is created
    ''' </summary>
    ''' <param name="element">The DependencyObject the Attached Property is being queried on</param>
    ''' <returns>The drop target collection</returns>
    Public Shared Function GetDropTargets(element As DependencyObject) As DropTargetCollection
        ' The collection is created on first read and stored on the element, so items added
        ' through XAML or code go into that element's own instance. Because this writes to the
        ' element, it must run on the element's thread.
        Dim dropTargetCollection As DropTargetCollection

        'Get the prospective DropTargetCollection (may be null)
        dropTargetCollection = TryCast(element.GetValue(DropTargetsProperty), DropTargetCollection)

        'If it's null, assign an empty DropTargetCollection
        If (dropTargetCollection Is Nothing) Then
            dropTargetCollection = New DropTargetCollection()
            element.SetValue(DropTargetsProperty, dropTargetCollection)
        End If

        Return dropTargetCollection
    End Function
#End Region

#Region "DragDropPreviewControlDataContext"
    ''' <summary>
    ''' Identifies the <see cref="DragDropPreviewControlDataContext"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly DragDropPreviewControlDataContextProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("DragDropPreviewControlDataContext",
                                                                    GetType([Object]),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetDragDropPreviewControlDataContext(element As DependencyObject, value As [Object])
        element.SetValue(DragDropPreviewControlDataContextProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetDragDropPreviewControlDataContext(element As DependencyObject) As [Object]
        Return element.GetValue(DragDropPreviewControlDataContextProperty)
    End Function
#End Region

#Region "DragPreviewContentDataTemplate"
    ''' <summary>
    ''' Identifies the <see cref="DragPreviewContentDataTemplate"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly DragPreviewContentDataTemplateProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("DragPreviewContentDataTemplate",
                                                                    GetType(DataTemplate),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetDragPreviewContentDataTemplate(element As DependencyObject, value As DataTemplate)
        element.SetValue(DragPreviewContentDataTemplateProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetDragPreviewContentDataTemplate(element As DependencyObject) As DataTemplate
        Return DirectCast(element.GetValue(DragPreviewContentDataTemplateProperty), DataTemplate)
    End Function
#End Region

#Region "DragDropPreviewControl"
    ''' <summary>
    ''' Identifies the <see cref="DragDropPreviewControl"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly DragDropPreviewControlProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("DragDropPreviewControl",
                                                                    GetType(DragDropPreviewControl),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetDragDropPreviewControl(element As DependencyObject, value As DragDropPreviewControl)
        element.SetValue(DragDropPreviewControlProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetDragDropPreviewControl(element As DependencyObject) As DragDropPreviewControl
        Return DirectCast(element.GetValue(DragDropPreviewControlProperty), DragDropPreviewControl)
    End Function
#End Region

#Region "PreviewControlHeight"
    ''' <summary>
    ''' Identifies the <see cref="PreviewControlHeight"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly PreviewControlHeightProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("PreviewControlHeight",
                                                                    GetType(Double),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Double.NaN))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetPreviewControlHeight(element As DependencyObject, value As Double)
        element.SetValue(PreviewControlHeightProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetPreviewControlHeight(element As DependencyObject) As Double
        Return CDbl(element.GetValue(PreviewControlHeightProperty))
    End Function
#End Region

#Region "PreviewControlWidth"
    ''' <summary>
    ''' Identifies the <see cref="PreviewControlWidth"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly PreviewControlWidthProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("PreviewControlWidth",
                                                                    GetType(Double),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Double.NaN))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetPreviewControlWidth(element As DependencyObject, value As Double)
        element.SetValue(PreviewControlWidthProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetPreviewControlWidth(element As DependencyObject) As Double
        Return CType(element.GetValue(PreviewControlWidthProperty), Double)
    End Function
#End Region

#Region "DragDropContainer"
    ''' <summary>
    ''' Identifies the <see cref="DragDropContainer"/> Dependency Property
    ''' </summary>
    Public Shared ReadOnly DragDropContainerProperty As DependencyProperty =
                                DependencyProperty.RegisterAttached("DragDropContainer",
                                                                    GetType(Panel),
                                                                    GetType(DragDropExt),
                                                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Sets the associated display property for the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <param name="value">Value for the associated display property</param>
    Public Shared Sub SetDragDropContainer(element As DependencyObject, value As Panel)
        element.SetValue(DragDropContainerProperty, value)
    End Sub

    ''' <summary>
    ''' Gets the associated display property from the attached DependencyObject
    ''' </summary>
    ''' <param name="element">Target DependencyObject</param>
    ''' <returns>Value of the associated display property for the attached DependencyObject</returns>
    Public Shared Function GetDragDropContainer(element As DependencyObject) As Panel
        Return DirectCast(element.GetValue(DragDropContainerProperty), Panel)
    End Function
#End Region

#End Region

#Region "Private Utility Method Functions"
    ''' <summary>
    ''' Checks current itself first, then walks up the visual parents. Returns Nothing when no
    ''' ancestor is a T.
    ''' </summary>
    Private Shared Function FindAncestor(Of T As DependencyObject)(current As DependencyObject) As T
        Do
            If TypeOf current Is T Then
                Return DirectCast(current, T)
            End If
            current = VisualTreeHelper.GetParent(current)
        Loop Until current Is Nothing

        Return Nothing
    End Function

    ''' <summary>
    ''' Determines if the end-user performed a mouse drag movement
    ''' </summary>
    ''' <param name="initialMousePosition"></param>
    ''' <param name="currentPosition"></param>
    ''' <returns>True if the mouse movement was fairly substantial</returns>
    Private Shared Function IsMovementBigEnough(initialMousePosition As Point, currentPosition As Point) As Boolean
        ' The comparisons are inclusive, so moving exactly the minimum distance counts as a drag.
        Return _
         System.Math.Abs(currentPosition.X - initialMousePosition.X) >= MinimumHorizontalDragDistance OrElse _
         System.Math.Abs(currentPosition.Y - initialMousePosition.Y) >= MinimumVerticalDragDistance
    End Function

#End Region
End Class
End Namespace
