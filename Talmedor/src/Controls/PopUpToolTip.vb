' A WPF window that serves as a pop-up tooltip, placed beside a placement target element, with
' optional timed auto-close and an animated width expansion driven by routed commands. Setting
' PlacementTarget hooks the target's host window: that window becomes the Owner, its moves
' re-place the pop-up when AnchorToTarget is set, and its closing closes the pop-up. Becoming
' visible places the pop-up, either at TargetPoint or beside the target according to the target's
' screen quadrant, and starts the auto-close timer. A user drag records the new position as
' TargetPoint and raises TargetPointChanged. The width commands share one animation and the
' _isAnimating flag, and each completed animation flips IsExpanded.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Talmedor.Display
Imports Talmedor.Display.Enums
Imports Talmedor.Controls.EventArguments

Namespace Controls
    Public Class PopUpToolTip
        Inherits Window
        Implements INotifyPropertyChanged

#Region "INotifyPropertyChangedImp"

        'Standard INotifyPropertyChanged pattern
        Public Event PropertyChanged(ByVal obj As Object, ByVal propName As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' CallerMemberName fills propName with the calling member's name, so the IsExpanded setter
        ''' raises the change as "IsExpanded" without passing a string.
        ''' </summary>
        Protected Sub OnPropertyChangedInternal(<CallerMemberName> Optional ByVal propName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#End Region

#Region "Vars"

        ''' <summary>
        ''' The interval is read from TimeToClose while the instance is being built, which gives the
        ''' registered default of 10000 ms. Later values arrive through OnTimeToCloseChanged.
        ''' WithEvents is what lets the Handles clause on _autoCloseTimer_Tick attach the tick.
        ''' </summary>
        Private WithEvents _autoCloseTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, TimeToClose)}

        ''' <summary>
        ''' This is the host window of PlacementTarget, captured by SetWindowEventHandler. It is
        ''' used as Owner, for unhooking in Dispose, and as the reference window for
        ''' MonitorHelper.ScreenToWpf in PlacePopUp.
        ''' </summary>
        Private _win As Window
        ''' <summary>
        ''' This flag is set around the Left/Top assignments in PlacePopUp's target-point branch, so
        ''' PopUpToolTip_LocationChanged can tell those moves apart from user drags.
        ''' </summary>
        Private _internalLocationChange As Boolean = False
        Private _isDisposed As Boolean
        ''' <summary>
        ''' It blocks a second width animation while one is running. The three width methods set it,
        ''' and only WidthAnimationCompleted clears it.
        ''' </summary>
        Private _isAnimating As Boolean
        Private _isExpanded As Boolean = False
        ''' <summary>
        ''' One animation is shared by every width change, and it has no From value, so each run
        ''' starts at the current Width. To is assigned before each BeginAnimation.
        ''' </summary>
        Private ReadOnly _widthAnimation As New DoubleAnimation With {.Duration = TimeSpan.FromMilliseconds(250)}

        ''' <summary>
        ''' Both template parts stay Nothing when the template lacks them, and every use checks for
        ''' that.
        ''' </summary>
        Private _contentPresenter As ContentPresenter
        Private _arrowButton As AnimateButton

#End Region

#Region "Props"

        ''' <summary>
        ''' Only WidthAnimationCompleted changes this property. PropertyChanged fires only when the
        ''' value actually differs.
        ''' </summary>
        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Private Set(value As Boolean)
                If _isExpanded <> value Then
                    _isExpanded = value
                    OnPropertyChangedInternal()
                End If
            End Set
        End Property

#End Region

#Region "Events"

        ''' <summary>
        ''' The event is raised from PopUpToolTip_LocationChanged with the previous and the new
        ''' TargetPoint.
        ''' </summary>
        Public Event TargetPointChanged(sender As Object, e As TargetPointChangedEventArgs)
        ''' <summary>
        ''' It relays each execution of CustomContentCommand to host code, passing along the
        ''' original arguments so handlers can read e.Parameter.
        ''' </summary>
        Public Event OnCustomContentCommandOccurred(sender As Object, e As ExecutedRoutedEventArgs)

#End Region

#Region "ICommands"

        ''' <summary>
        ''' The class bindings registered in the shared constructor handle these commands for any
        ''' PopUpToolTip they are routed to. That includes commands raised by elements inside the
        ''' pop-up, since they bubble up to the window.
        ''' </summary>
        Public Shared ReadOnly AnimateWidthCommand As ICommand = New RoutedUICommand("AnimateWidthCommand", "AnimateWidthCommand", GetType(PopUpToolTip))
        Public Shared ReadOnly ExpandWidthCommand As ICommand = New RoutedUICommand("ExpandWidthCommand", "ExpandWidthCommand", GetType(PopUpToolTip))
        Public Shared ReadOnly ShrinkWidthCommand As ICommand = New RoutedUICommand("ShrinkWidthCommand", "ShrinkWidthCommand", GetType(PopUpToolTip))
        Public Shared ReadOnly CustomContentCommand As ICommand = New RoutedUICommand("CustomContentCommand", "CustomContentCommand", GetType(PopUpToolTip))

        ''' <summary>
        ''' These instance properties return the shared commands, so bindings against an instance
        ''' can reach them.
        ''' </summary>
        Public ReadOnly Property AnimateWidth As RoutedUICommand
            Get
                Return AnimateWidthCommand
            End Get
        End Property

        Public ReadOnly Property ExpandWidth As RoutedUICommand
            Get
                Return ExpandWidthCommand
            End Get
        End Property

        Public ReadOnly Property ShrinkWidth As RoutedUICommand
            Get
                Return ShrinkWidthCommand
            End Get
        End Property

        Public ReadOnly Property ContentCommand As RoutedUICommand
            Get
                Return CustomContentCommand
            End Get
        End Property

        ''' <summary>
        ''' The class binding runs on the PopUpToolTip that handled the routed command, so sender is
        ''' that instance and the cast holds.
        ''' </summary>
        Private Shared Sub OnAnimateWidth(sender As Object, e As Input.ExecutedRoutedEventArgs)
            CType(sender, PopUpToolTip).AnimateWidthInternal()
        End Sub

        Private Shared Sub OnExpandWidth(sender As Object, e As Input.ExecutedRoutedEventArgs)
            CType(sender, PopUpToolTip).ExpandWidthInternal()
        End Sub

        Private Shared Sub OnShrinkWidth(sender As Object, e As Input.ExecutedRoutedEventArgs)
            CType(sender, PopUpToolTip).ShrinkWidthInternal()
        End Sub

        Private Shared Sub OnCustomContentCommand(sender As Object, e As Input.ExecutedRoutedEventArgs)
            ' The instance is passed on as sender together with the routed event args.
            CType(sender, PopUpToolTip).OnCustomContentCommandInternal(sender, e)
        End Sub

        Private Sub OnCustomContentCommandInternal(sender As Object, e As Input.ExecutedRoutedEventArgs)
            RaiseEvent OnCustomContentCommandOccurred(sender, e)
        End Sub

#End Region

#Region "DepProps"

        Public Shared ReadOnly PopUpTitleProperty As DependencyProperty = DependencyProperty.Register("PopUpTitle", GetType(String), GetType(PopUpToolTip), New FrameworkPropertyMetadata(""))
        Public Shared ReadOnly AutoCloseProperty As DependencyProperty = DependencyProperty.Register("AutoClose", GetType(Boolean), GetType(PopUpToolTip), New FrameworkPropertyMetadata(False, New PropertyChangedCallback(AddressOf OnAutoCloseChanged)))
        ''' <summary>
        ''' The value is in milliseconds, and the default of 10000 means 10 seconds. A negative
        ''' value turns AutoClose off through OnTimeToCloseChanged.
        ''' </summary>
        Public Shared ReadOnly TimeToCloseProperty As DependencyProperty = DependencyProperty.Register("TimeToClose", GetType(Integer), GetType(PopUpToolTip), New FrameworkPropertyMetadata(10000, New PropertyChangedCallback(AddressOf OnTimeToCloseChanged)))
        ''' <summary>
        ''' A change hooks the new target's host window in OnPlacementTargetChanged.
        ''' </summary>
        Public Shared ReadOnly PlacementTargetProperty As DependencyProperty = DependencyProperty.Register("PlacementTarget", GetType(UIElement), GetType(PopUpToolTip), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPlacementTargetChanged)))
        ''' <summary>
        ''' This is the horizontal gap between the target and the pop-up in PlacePopUp, 10 by
        ''' default. VerticalOffset defaults to 0.
        ''' </summary>
        Public Shared ReadOnly HorizontalOffsetProperty As DependencyProperty = DependencyProperty.Register("HorizontalOffset", GetType(Double), GetType(PopUpToolTip), New FrameworkPropertyMetadata(10.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender))
        Public Shared ReadOnly VerticalOffsetProperty As DependencyProperty = DependencyProperty.Register("VerticalOffset", GetType(Double), GetType(PopUpToolTip), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender))
        ''' <summary>
        ''' When True, each move of the host window re-places the pop-up beside the target.
        ''' </summary>
        Public Shared ReadOnly AnchorToTargetProperty As DependencyProperty = DependencyProperty.Register("AnchorToTarget", GetType(Boolean), GetType(PopUpToolTip), New FrameworkPropertyMetadata(False))
        ''' <summary>
        ''' It holds the Left/Top position used when UseTargetPoint is True, and it defaults to the
        ''' point (0,0).
        ''' </summary>
        Public Shared ReadOnly TargetPointProperty As DependencyProperty = DependencyProperty.Register("TargetPoint", GetType(Point), GetType(PopUpToolTip), New FrameworkPropertyMetadata(CType(Nothing, PropertyChangedCallback)))
        Public Shared ReadOnly UseTargetPointProperty As DependencyProperty = DependencyProperty.Register("UseTargetPoint", GetType(Boolean), GetType(PopUpToolTip), New FrameworkPropertyMetadata(False))
        ''' <summary>
        ''' This is the width added on expand and removed on shrink, 300 by default.
        ''' </summary>
        Public Shared ReadOnly WidthExpansionProperty As DependencyProperty = DependencyProperty.Register("WidthExpansion", GetType(Double), GetType(PopUpToolTip), New FrameworkPropertyMetadata(300.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsArrange Or FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnWidthExpansionChanged)))

        Public Property PopUpTitle As String
            Get
                Return DirectCast(GetValue(PopUpTitleProperty), String)
            End Get
            Set(ByVal value As String)
                SetValue(PopUpTitleProperty, value)
            End Set
        End Property

        Public Property AutoClose() As Boolean
            Get
                Return CType(GetValue(AutoCloseProperty), Boolean)
            End Get
            Set(ByVal value As Boolean)
                SetValue(AutoCloseProperty, value)
            End Set
        End Property

        Public Property TimeToClose() As Integer
            Get
                Return CInt(GetValue(TimeToCloseProperty))
            End Get
            Set(ByVal value As Integer)
                SetValue(TimeToCloseProperty, value)
            End Set
        End Property

        Public Property PlacementTarget() As UIElement
            Get
                Return CType(GetValue(PlacementTargetProperty), UIElement)
            End Get
            Set(ByVal value As UIElement)
                SetValue(PlacementTargetProperty, value)
            End Set
        End Property

        Public Property HorizontalOffset() As Double
            Get
                Return CDbl(GetValue(HorizontalOffsetProperty))
            End Get
            Set(ByVal value As Double)
                SetValue(HorizontalOffsetProperty, value)
            End Set
        End Property

        Public Property VerticalOffset() As Double
            Get
                Return CDbl(GetValue(VerticalOffsetProperty))
            End Get
            Set(ByVal value As Double)
                SetValue(VerticalOffsetProperty, value)
            End Set
        End Property

        Public Property AnchorToTarget As Boolean
            Get
                Return CBool(GetValue(AnchorToTargetProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(AnchorToTargetProperty, value)
            End Set
        End Property

        Public Property TargetPoint As Point
            Get
                Dim p = GetValue(TargetPointProperty)
                If p Is Nothing Then
                    Return Nothing
                Else
                    Return CType(p, Point)
                End If
            End Get
            Set(ByVal value As Point)
                SetValue(TargetPointProperty, value)
            End Set
        End Property

        Public Property UseTargetPoint As Boolean
            Get
                Return CBool(GetValue(UseTargetPointProperty))
            End Get
            Set(ByVal value As Boolean)
                SetValue(UseTargetPointProperty, value)
            End Set
        End Property

        Public Property WidthExpansion As Double
            Get
                Return CDbl(GetValue(WidthExpansionProperty))
            End Get
            Set(value As Double)
                SetValue(WidthExpansionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' If the pop-up is visible and the timer is running, setting AutoClose to False stops the
        ''' timer. If it is visible and the timer is idle, setting it True with a TimeToClose of
        ''' zero or more starts the timer. For example, with a shown pop-up and TimeToClose of
        ''' 10000, setting AutoClose True closes it ten seconds later. While hidden nothing happens,
        ''' because PopUpToolTip_IsVisibleChanged starts the timer on show.
        ''' </summary>
        Private Shared Sub OnAutoCloseChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            Dim ppt = CType(sender, PopUpToolTip)
            If Not ppt Is Nothing Then
                If ppt.Visibility = Visibility.Visible AndAlso ppt._autoCloseTimer.IsEnabled Then
                    If DirectCast(e.NewValue, Boolean) = False Then
                        ppt._autoCloseTimer.Stop()
                    End If
                Else
                    If ppt.Visibility = Visibility.Visible AndAlso Not ppt._autoCloseTimer.IsEnabled Then
                        If DirectCast(e.NewValue, Boolean) = True AndAlso ppt.TimeToClose >= 0 Then
                            ppt._autoCloseTimer.Start()
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' A negative value forces AutoClose to False, which also stops a running timer through
        ''' OnAutoCloseChanged, and zeroes the interval. Any other value becomes the interval in
        ''' milliseconds, so 5000 gives 5 seconds.
        ''' </summary>
        Private Shared Sub OnTimeToCloseChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            Dim ppt = CType(sender, PopUpToolTip)
            If Not ppt Is Nothing Then
                If DirectCast(e.NewValue, Integer) < 0 Then
                    ppt.AutoClose = False
                    ppt._autoCloseTimer.Interval = New TimeSpan(0, 0, 0, 0, 0)
                Else
                    ppt._autoCloseTimer.Interval = New TimeSpan(0, 0, 0, 0, CInt(e.NewValue))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only a target that is non-Nothing and already inside a window gets hooked. If
        ''' Window.GetWindow returns Nothing, no handlers are attached and _win stays unchanged.
        ''' </summary>
        Private Shared Sub OnPlacementTargetChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            Dim ppt = CType(sender, PopUpToolTip)
            If Not ppt Is Nothing AndAlso Not e.NewValue Is Nothing Then
                Dim w = Window.GetWindow(CType(e.NewValue, UIElement))
                If Not w Is Nothing Then ppt.SetWindowEventHandler(w)
            End If
        End Sub

        ''' <summary>
        ''' When the pop-up is expanded and idle, it keeps its expansion but takes the new size. The
        ''' finished width animation holds its end value over the local Width, so current is read
        ''' first and the animation is removed before Width is set. For example, Width 600 with
        ''' WidthExpansion changing from 300 to 400 gives 600 + 400 - 300 = 700.
        ''' </summary>
        Private Shared Sub OnWidthExpansionChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim ppt = CType(sender, PopUpToolTip)

            If Not ppt Is Nothing AndAlso Not e.NewValue Is Nothing Then
                ppt._widthAnimation.ClearValue(WidthProperty)
                If ppt._isExpanded AndAlso Not ppt._isAnimating Then
                    Dim current = ppt.Width
                    ppt.BeginAnimation(WidthProperty, Nothing)
                    ppt.Width = current + CDbl(e.NewValue) - CDbl(e.OldValue)
                End If
            End If
        End Sub

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Overriding DefaultStyleKey makes the control use a default style keyed by its own type.
        ''' The four command bindings are registered once for the whole class.
        ''' </summary>
        Shared Sub New()

            DefaultStyleKeyProperty.OverrideMetadata(GetType(PopUpToolTip), New FrameworkPropertyMetadata(GetType(PopUpToolTip)))
            CommandManager.RegisterClassCommandBinding(GetType(PopUpToolTip), New CommandBinding(AnimateWidthCommand, New ExecutedRoutedEventHandler(AddressOf OnAnimateWidth)))
            CommandManager.RegisterClassCommandBinding(GetType(PopUpToolTip), New CommandBinding(ExpandWidthCommand, New ExecutedRoutedEventHandler(AddressOf OnExpandWidth)))
            CommandManager.RegisterClassCommandBinding(GetType(PopUpToolTip), New CommandBinding(ShrinkWidthCommand, New ExecutedRoutedEventHandler(AddressOf OnShrinkWidth)))
            CommandManager.RegisterClassCommandBinding(GetType(PopUpToolTip), New CommandBinding(CustomContentCommand, New ExecutedRoutedEventHandler(AddressOf OnCustomContentCommand)))
        End Sub

        Public Sub New()
            Debug.Print("ppt created")
        End Sub

#End Region

#Region "Methods"
        ''''Public Methods'''''

        Public Overrides Sub OnApplyTemplate()
            ' Each template part is looked up by name and wired only if present, so a template may
            ' leave out any of them.
            MyBase.OnApplyTemplate()
            Debug.Print("Templating")

            ' The close action hangs on PreviewMouseLeftButtonUp, so it fires when the left button
            ' is released over the button, before the button's own handling.
            Dim p = TryCast(GetTemplateChild("Part_CloseButton"), Button)
            If Not p Is Nothing Then
                AddHandler p.PreviewMouseLeftButtonUp, AddressOf Part_CloseButton_Click
            End If

            Dim b = TryCast(GetTemplateChild("Part_Border"), Border)
            If Not b Is Nothing Then
                ' Pressing the border drags the whole window.
                AddHandler b.MouseLeftButtonDown, AddressOf Part_Border_MouseLeftButtonDown
            End If

            ' This ties the end of every width animation back to WidthAnimationCompleted, which is
            ' what clears _isAnimating.
            AddHandler _widthAnimation.Completed, AddressOf WidthAnimationCompleted

            _contentPresenter = TryCast(GetTemplateChild("Part_ContentPresenter"), ContentPresenter)

            _arrowButton = TryCast(GetTemplateChild("Part_AnimateButton"), AnimateButton)
        End Sub

        ''' <summary>
        ''' The direction comes from _isExpanded. A collapsed Width of 250 with an expansion of 300
        ''' animates to 550, and an expanded 550 animates back to 250. Width must be an explicit
        ''' number for To to be meaningful. The content is hidden so it isn't laid out at every
        ''' intermediate width.
        ''' </summary>
        Private Sub AnimateWidthInternal()

            If Not _isAnimating Then
                _isAnimating = True

                If _isExpanded Then
                    _widthAnimation.To = Me.Width - WidthExpansion
                Else
                    _widthAnimation.To = Me.Width + WidthExpansion
                End If

                If Not _contentPresenter Is Nothing Then _contentPresenter.Visibility = Visibility.Hidden
                Me.BeginAnimation(WidthProperty, _widthAnimation)
            End If
        End Sub

        ''' <summary>
        ''' IsExpanded is flipped rather than computed from the width. This stays correct because
        ''' each starter picks its direction from the current state. The arrow is set to Left when
        ''' expanded and Right when collapsed. _isAnimating is cleared last, so a new command is
        ''' accepted only after the state is updated.
        ''' </summary>
        Private Sub WidthAnimationCompleted(sender As Object, e As EventArgs)
            If Not _contentPresenter Is Nothing Then _contentPresenter.Visibility = Visibility.Visible
            IsExpanded = Not _isExpanded

            If Not _arrowButton Is Nothing Then
                If IsExpanded Then
                    _arrowButton.ArrowDirection = Enums.ArrowDirections.Left
                Else
                    _arrowButton.ArrowDirection = Enums.ArrowDirections.Right
                End If
            End If

            _isAnimating = False
        End Sub

        ''' <summary>
        ''' It acts only when the pop-up is idle and collapsed, so repeated Expand commands never
        ''' add the width twice.
        ''' </summary>
        Private Sub ExpandWidthInternal()

            If Not _isAnimating Then
                If Not _isExpanded Then

                    _isAnimating = True
                    _widthAnimation.To = Me.Width + WidthExpansion

                    If Not _contentPresenter Is Nothing Then _contentPresenter.Visibility = Visibility.Hidden
                    Me.BeginAnimation(WidthProperty, _widthAnimation)


                End If
            End If
        End Sub

        ''' <summary>
        ''' This mirrors ExpandWidthInternal: it acts only when the pop-up is idle and expanded, and
        ''' animates to Width minus WidthExpansion.
        ''' </summary>
        Private Sub ShrinkWidthInternal()

            If Not _isAnimating Then
                If _isExpanded Then

                    _isAnimating = True
                    _widthAnimation.To = Me.Width - WidthExpansion

                    If Not _contentPresenter Is Nothing Then _contentPresenter.Visibility = Visibility.Hidden
                    Me.BeginAnimation(WidthProperty, _widthAnimation)


                End If
            End If
        End Sub

        ''' <summary>
        ''' It unhooks the host window's events and clears PlacementTarget. Clearing the target
        ''' reaches OnPlacementTargetChanged, which ignores Nothing. _isDisposed makes repeat calls
        ''' do nothing.
        ''' </summary>
        Public Sub Dispose()
            If Not _isDisposed Then
                If Not _win Is Nothing Then
                    RemoveHandler _win.LocationChanged, AddressOf WindowLocationChanged
                    RemoveHandler _win.Closing, AddressOf ParentWindowClosing
                End If
                _win = Nothing
                PlacementTarget = Nothing

                _isDisposed = True
                Debug.Print("ppt disposed")
            End If
        End Sub

        ''' <summary>
        ''' The close button, the timer tick and the host window's Closing all end here. The
        ''' sequence detaches from the host, stops the timer, then closes this window.
        ''' </summary>
        Public Sub ClosePopUp()
            Debug.Print("ppt closed")
            Dispose()
            _autoCloseTimer.Stop()
            Me.Close()
        End Sub

        ''' <summary>
        ''' Only the timer is stopped and AutoClose stays True, so hiding and showing the pop-up
        ''' again restarts the countdown through PopUpToolTip_IsVisibleChanged.
        ''' </summary>
        Public Sub CancelAutoClose()
            Debug.Print("ppt paused")
            _autoCloseTimer.Stop()
        End Sub

        Private Sub SetWindowEventHandler(ByVal win As Window)
            _win = win
            ' Making the host the Owner keeps the pop-up above it and minimizes it along with it.
            Me.Owner = win
            AddHandler win.LocationChanged, AddressOf WindowLocationChanged
            AddHandler win.Closing, AddressOf ParentWindowClosing
        End Sub

        Private Sub ParentWindowClosing(sender As Object, e As ComponentModel.CancelEventArgs)
            Debug.Print("host window closing")
            ClosePopUp()
        End Sub

        Private Sub WindowLocationChanged(sender As Object, e As EventArgs)
            Debug.Print("win loc changed")

            If Me.AnchorToTarget AndAlso Me.Visibility = Visibility.Visible Then
                ' Passing True skips the TargetPoint branch, so an anchored pop-up follows the
                ' target beside it even when UseTargetPoint is set.
                PlacePopUp(True)
            End If

        End Sub

        ''' <summary>
        ''' Without a target, the pop-up goes to the screen origin. With UseTargetPoint and a
        ''' non-default TargetPoint, it goes to that point. Otherwise it is placed beside the target
        ''' according to the quadrant of the target's centre.
        ''' </summary>
        Private Sub PlacePopUp(Optional isAnchored As Boolean = False)
            If Not PlacementTarget Is Nothing Then

                ' The comparison is against the default Point, so a TargetPoint of exactly (0,0)
                ' counts as unset and falls through to quadrant placement.
                If Not isAnchored AndAlso UseTargetPoint AndAlso TargetPoint <> Nothing Then
                    _internalLocationChange = True
                    Left = TargetPoint.X
                    ' Setting Left can raise LocationChanged, whose handler clears the flag, so it
                    ' is set again before Top. It is reset afterwards in case no event fired.
                    _internalLocationChange = True
                    Top = TargetPoint.Y
                    _internalLocationChange = False
                Else
                    ' The centre of the target, converted to screen coordinates, decides the
                    ' quadrant.
                    Dim quad = MonitorHelper.ScreenToQuadrant(PlacementTarget.PointToScreen(New Point(PlacementTarget.RenderSize.Width / 2, PlacementTarget.RenderSize.Height / 2)))
                    Dim adjustedScreenPoint As Point
                    Select Case quad
                        Case QuadrantPosition.Q1
                            ' Here the pop-up goes to the left of the target, top edges aligned
                            ' plus VerticalOffset. With Width 250 and HorizontalOffset 10, x is
                            ' -260 in target coordinates, leaving a 10 px gap before the target's
                            ' left edge.
                            adjustedScreenPoint = MonitorHelper.ScreenToWpf(_win, PlacementTarget.PointToScreen(New Point(0 - HorizontalOffset - Width, VerticalOffset)))
                        Case QuadrantPosition.Q2
                            ' Here the pop-up goes to the right of the target, HorizontalOffset
                            ' past its right edge.
                            adjustedScreenPoint = MonitorHelper.ScreenToWpf(_win, PlacementTarget.PointToScreen(New Point(PlacementTarget.RenderSize.Width + HorizontalOffset, 0 + VerticalOffset)))
                        Case QuadrantPosition.Q3
                            ' Here the pop-up goes to the right of the target and above it, its
                            ' bottom edge VerticalOffset above the target's top. This uses Height,
                            ' so Height must be explicit.
                            adjustedScreenPoint = MonitorHelper.ScreenToWpf(_win, PlacementTarget.PointToScreen(New Point(PlacementTarget.RenderSize.Width + HorizontalOffset, 0 - VerticalOffset - Height)))
                        Case QuadrantPosition.Q4
                            ' Here the pop-up goes to the left of the target and above it, using
                            ' both Width and Height.
                            adjustedScreenPoint = MonitorHelper.ScreenToWpf(_win, PlacementTarget.PointToScreen(New Point(0 - HorizontalOffset - Width, 0 - VerticalOffset - Height)))
                        Case Else
                            ' Any other quadrant value places the pop-up at the mouse position.
                            adjustedScreenPoint = MonitorHelper.ScreenToWpf(_win, MonitorHelper.GetMouseCoords())
                    End Select

                    Left = adjustedScreenPoint.X
                    Top = adjustedScreenPoint.Y
                End If
            Else
                Left = 0
                Top = 0
            End If
        End Sub

        Private Sub Part_Border_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
            ' The drag fires LocationChanged, which records the new position as TargetPoint when
            ' UseTargetPoint is True.
            DragMove()
        End Sub

        Private Sub Part_CloseButton_Click(sender As Object, e As RoutedEventArgs)
            ClosePopUp()
        End Sub

        Private Sub _autoCloseTimer_Tick(sender As Object, e As EventArgs) _
        Handles _autoCloseTimer.Tick
            ' ClosePopUp stops the timer, so the tick fires at most once per showing.
            ClosePopUp()

        End Sub

#End Region

#Region "EventHandlers"

        ''' <summary>
        ''' Placement runs on every visibility change that has a target, hiding included. The timer
        ''' starts only on show, and only with AutoClose True and a non-negative TimeToClose. Hiding
        ''' stops a running timer.
        ''' </summary>
        Private Sub PopUpToolTip_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
            Debug.Print("ppt viz changed")

            If Not PlacementTarget Is Nothing Then
                PlacePopUp()
            End If

            If DirectCast(e.NewValue, Boolean) = True AndAlso AutoClose = True AndAlso TimeToClose >= 0 Then
                _autoCloseTimer.Start()
            ElseIf DirectCast(e.NewValue, Boolean) = False AndAlso _autoCloseTimer.IsEnabled Then
                _autoCloseTimer.Stop()
            End If
        End Sub

        Private Sub PopUpToolTip_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
            ' A move not made by PlacePopUp is stored as the new TargetPoint, so a later showing
            ' returns to the dragged spot. Listeners receive the old and new points.
            If UseTargetPoint AndAlso Not _internalLocationChange Then
                Dim prv = TargetPoint
                TargetPoint = New Point(Left, Top)
                RaiseEvent TargetPointChanged(Me, New TargetPointChangedEventArgs(prv, TargetPoint))
            Else
                ' An internal move only clears the flag, and so does every move while
                ' UseTargetPoint is False.
                _internalLocationChange = False
            End If
        End Sub

#End Region

    End Class

End Namespace
