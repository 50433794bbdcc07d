' Provides a Button whose template Border and arrow Path are restyled in code from focus, mouse
' and click handlers. Gaining focus or the pointer applies the "To" opacities and the uniform
' BorderThicknessTo. Losing them restores the "From" opacities and the control's own
' BorderThickness and Background. A left press shows BackgroundTo, and a release or a drag past
' the edges restores Background. Each click flips ArrowDirection, and its change callback rotates
' the arrow Path about its center. OnApplyTemplate applies the same rotation once the parts exist,
' so a direction set before templating still takes effect.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows.Shapes
Imports Talmedor.Controls.Enums
Imports System.Windows.Input

Namespace Controls
    ''' <summary>
    ''' Implements an animated button. Its template should contain a Border and a Path element. The border
    ''' represents the outline and background of the button, and the Path represents the arrow.
    ''' </summary>
    <TemplatePart(Name:="PART_Border", Type:=GetType(Border))>
    <TemplatePart(Name:="PART_ArrowPath", Type:=GetType(Path))>
    Public Class AnimateButton
        Inherits Button

        '******************************************************************'
        '******************* DEPENDENCY PROPERTIES ************************'
        '******************************************************************'

        ''' <summary>
        ''' Identifies the <see cref="BorderThicknessTo"/> dependency property.
        ''' </summary>
        Public Shared ReadOnly BorderThicknessToProperty As DependencyProperty = _
            DependencyProperty.Register("BorderThicknessTo", GetType(Double), GetType(AnimateButton), _
            New FrameworkPropertyMetadata(Double.Parse("1"), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBorderThicknessTo))

        ''' <summary>
        ''' Identifies the <see cref="BorderOpacityTo"/> dependency property.
        ''' </summary>
        Public Shared ReadOnly BorderOpacityToProperty As DependencyProperty = _
            DependencyProperty.Register("BorderOpacityTo", GetType(Double), GetType(AnimateButton), _
            New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBorderOpacityTo))

        ''' <summary>
        ''' Identifies the <see cref="BorderOpacityFrom"/> dependency property.
        ''' </summary>
        Public Shared ReadOnly BorderOpacityFromProperty As DependencyProperty = _
            DependencyProperty.Register("BorderOpacityFrom", GetType(Double), GetType(AnimateButton), _
            New FrameworkPropertyMetadata(0.5, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBorderOpacityFrom))

        ''' <summary>
        ''' Identifies the <see cref="ArrowOpacityTo"/> dependency property.
        ''' </summary>
        Public Shared ReadOnly ArrowOpacityToProperty As DependencyProperty = _
            DependencyProperty.Register("ArrowOpacityTo", GetType(Double), GetType(AnimateButton), _
            New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceArrowOpacityTo))

        ''' <summary>
        ''' Identifies the <see cref="ArrowOpacityFrom"/> dependency property.
        ''' </summary>
        Public Shared ReadOnly ArrowOpacityFromProperty As DependencyProperty = _
            DependencyProperty.Register("ArrowOpacityFrom", GetType(Double), GetType(AnimateButton), _
            New FrameworkPropertyMetadata(0.5, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceArrowOpacityFrom))

        ''' <summary>
        ''' Identifies the <see cref="ArrowBrush"/> dependency property.
        ''' </summary>
        Public Shared ReadOnly ArrowBrushProperty As DependencyProperty = _
            DependencyProperty.Register("ArrowBrush", GetType(Brush), GetType(AnimateButton), _
            New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromArgb(255, 72, 75, 131)), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))

        ''' <summary>
        ''' Identifies the <see cref="StrokeThickness"/> dependency property.
        ''' </summary>
        Public Shared ReadOnly StrokeThicknessProperty As DependencyProperty = _
            DependencyProperty.Register("StrokeThickness", GetType(Double), GetType(AnimateButton), _
            New FrameworkPropertyMetadata(Double.Parse("2"), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceStrokeThickness))

        ''' <summary>
        ''' Identifies the <see cref="ArrowDirection"/> dependency property.
        ''' </summary>
        Public Shared ReadOnly ArrowDirectionProperty As DependencyProperty = _
            DependencyProperty.Register("ArrowDirection", GetType(Enums.ArrowDirections), GetType(AnimateButton), _
            New FrameworkPropertyMetadata(Enums.ArrowDirections.Right, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnArrowDirectionChanged)))

        ''' <summary>
        ''' Identifies the <see cref="BackgroundTo"/> dependency property.
        ''' </summary>
        Public Shared ReadOnly BackgroundToProperty As DependencyProperty = _
            DependencyProperty.Register("BackgroundTo", GetType(Brush), GetType(AnimateButton), _
            New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromArgb(255, 160, 197, 252)), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))


        '******************************************************************'
        '************* DEPENDENCY PROPERTIES DEFINITIONS ******************'
        '******************************************************************'

        Shared Sub New()
            ' Points the default style lookup at this type, so the theme style keyed by
            ' AnimateButton supplies the template holding PART_Border and PART_ArrowPath; without
            ' this the plain Button style would apply and the named parts would be missing.
            DefaultStyleKeyProperty.OverrideMetadata(GetType(AnimateButton), New FrameworkPropertyMetadata(GetType(AnimateButton)))
            ' Resting border thickness is 1 on every side; LostFocus and MouseLeave copy this
            ' value back onto PART_Border after the uniform BorderThicknessTo was applied.
            BorderThicknessProperty.OverrideMetadata(GetType(AnimateButton), New FrameworkPropertyMetadata(New Thickness(1), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))
            ' Default outline brush uses the same opaque color as the ArrowBrush default, so
            ' border and arrow match unless one of them is changed.
            BorderBrushProperty.OverrideMetadata(GetType(AnimateButton), New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromArgb(255, 72, 75, 131)), FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))
            ' Resting background is Transparent; the press, release, leave and move handlers
            ' switch PART_Border between BackgroundTo and this value.
            BackgroundProperty.OverrideMetadata(GetType(AnimateButton), New FrameworkPropertyMetadata(Brushes.Transparent, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))
        End Sub

        ''' <summary>
        ''' Border thickness shown while focused or hovered, applied as a Thickness with all four
        ''' sides equal; default 1, limited by CoerceBorderThicknessTo.
        ''' </summary>
        <Category("Border")> _
        Public Property BorderThicknessTo() As Double
            Get
                ' GetValue returns Object, and the implicit narrowing to Double relies on Option
                ' Strict being off, as do the other property getters in this class.
                Return GetValue(BorderThicknessToProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(BorderThicknessToProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Ensures the value of <see cref="BorderThicknessTo"/> is not more than half of the width/height of the control.
        ''' </summary>
        Private Shared Function CoerceBorderThicknessTo(ByVal d As DependencyObject, ByVal basevalue As Object) As Object
            ' The property is registered with AnimateButton as its owner, so the object being
            ' coerced is expected to be an AnimateButton whose size can be read.
            Dim b As AnimateButton = CType(d, AnimateButton)
            Dim ThicknessToDouble As Double = CType(basevalue, Double)

            ' Negative values become 0; otherwise the cap is half the smaller of ActualWidth and
            ' ActualHeight. At 100 by 40 the cap is 20, so 30 comes back as 20 and 15 is kept.
            ' While either size is 0, as before the first layout pass, no cap applies and the
            ' value is kept.
            If ThicknessToDouble < 0 Then
                Return Double.Parse("0")
            ElseIf (ThicknessToDouble > IIf(b.ActualWidth > b.ActualHeight, b.ActualHeight / 2, b.ActualWidth / 2)) AndAlso _
                (b.ActualHeight <> 0 And b.ActualWidth <> 0) Then
                ' IIf evaluates both halves and returns Object, which is handed back to the
                ' property system as the boxed coerced value. Coercion runs only when the value is
                ' set or re-coerced; nothing in this class calls CoerceValue after a resize, so an
                ' earlier result stays.
                Return IIf(b.ActualWidth > b.ActualHeight, b.ActualHeight / 2, b.ActualWidth / 2)
            Else
                Return ThicknessToDouble
            End If
        End Function

        ''' <summary>
        ''' Border opacity applied on focus and mouse enter; default 1.
        ''' </summary>
        <Category("Border")> _
        Public Property BorderOpacityTo() As Double
            Get
                Return GetValue(BorderOpacityToProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(BorderOpacityToProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Ensures the value of <see cref="BorderOpacityTo"/> is in [0; +1] interval.
        ''' </summary>
        Private Shared Function CoerceBorderOpacityTo(ByVal d As DependencyObject, ByVal basevalue As Object) As Object
            Dim value As Double = CType(basevalue, Double)

            ' Clamps to the 0 to 1 range of UIElement.Opacity: -0.2 becomes 0, 1.5 becomes 1 and
            ' 0.7 is kept.
            If value < 0 Then
                Return 0.0
            ElseIf value > 1 Then
                Return 1.0
            Else
                Return value
            End If
        End Function

        ''' <summary>
        ''' Border opacity restored on focus loss and mouse leave; default 0.5, so an idle button
        ''' shows a half-faded outline.
        ''' </summary>
        <Category("Border")> _
        Public Property BorderOpacityFrom() As Double
            Get
                Return GetValue(BorderOpacityFromProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(BorderOpacityFromProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Ensures the value of <see cref="BorderOpacityFrom"/> is in [0; +1] interval.
        ''' </summary>
        Private Shared Function CoerceBorderOpacityFrom(ByVal d As DependencyObject, ByVal basevalue As Object) As Object
            Dim value As Double = CType(basevalue, Double)

            ' NaN fails both comparisons and is returned unchanged; the same holds in the other
            ' opacity coercions.
            If value < 0 Then
                Return 0.0
            ElseIf value > 1 Then
                Return 1.0
            Else
                Return value
            End If
        End Function

        ''' <summary>
        ''' Arrow opacity applied on focus and mouse enter; default 1.
        ''' </summary>
        <Category("Arrow")> _
        Public Property ArrowOpacityTo() As Double
            Get
                Return GetValue(ArrowOpacityToProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(ArrowOpacityToProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Ensures the value of <see cref="ArrowOpacityTo"/> is in [0; +1] interval.
        ''' </summary>
        Private Shared Function CoerceArrowOpacityTo(ByVal d As DependencyObject, ByVal basevalue As Object) As Object
            Dim value As Double = CType(basevalue, Double)

            If value < 0 Then
                Return 0.0
            ElseIf value > 1 Then
                Return 1.0
            Else
                Return value
            End If
        End Function

        ''' <summary>
        ''' Arrow opacity restored on focus loss and mouse leave; default 0.5.
        ''' </summary>
        <Category("Arrow")> _
        Public Property ArrowOpacityFrom() As Double
            Get
                Return GetValue(ArrowOpacityFromProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(ArrowOpacityFromProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Ensures the value of <see cref="ArrowOpacityFrom"/> is in [0; +1] interval.
        ''' </summary>
        Private Shared Function CoerceArrowOpacityFrom(ByVal d As DependencyObject, ByVal basevalue As Object) As Object
            Dim value As Double = CType(basevalue, Double)

            If value < 0 Then
                Return 0.0
            ElseIf value > 1 Then
                Return 1.0
            Else
                Return value
            End If
        End Function

        ''' <summary>
        ''' Brush for the arrow; no code in this class reads it, so it reaches the Path only if the
        ''' template binds to it.
        ''' </summary>
        <Category("Arrow")> _
        Public Property ArrowBrush() As Brush
            Get
                Return GetValue(ArrowBrushProperty)
            End Get
            Set(ByVal value As Brush)
                SetValue(ArrowBrushProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Arrow stroke thickness, default 2, limited the same way as BorderThicknessTo; like
        ''' ArrowBrush, it is read only through the template and not by code here.
        ''' </summary>
        <Category("Arrow")> _
        Public Property StrokeThickness() As Double
            Get
                Return GetValue(StrokeThicknessProperty)
            End Get
            Set(ByVal value As Double)
                SetValue(StrokeThicknessProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Ensures the value of <see cref="StrokeThickness"/> is not more than half of the width/height of the control.
        ''' </summary>
        Private Shared Function CoerceStrokeThickness(ByVal d As DependencyObject, ByVal basevalue As Object) As Object
            Dim b As AnimateButton = CType(d, AnimateButton)
            Dim StrokeThicknessDouble As Double = CType(basevalue, Double)

            ' Same rule as CoerceBorderThicknessTo: at 60 by 80 the cap is 30, so a stroke of 35
            ' comes back as 30 and a negative stroke becomes 0; a zero size disables the cap.
            If StrokeThicknessDouble < 0 Then
                Return Double.Parse("0")
            ElseIf (StrokeThicknessDouble > IIf(b.ActualWidth > b.ActualHeight, b.ActualHeight / 2, b.ActualWidth / 2)) AndAlso _
                (b.ActualHeight <> 0 And b.ActualWidth <> 0) Then
                Return IIf(b.ActualWidth > b.ActualHeight, b.ActualHeight / 2, b.ActualWidth / 2)
            Else
                Return StrokeThicknessDouble
            End If
        End Function

        ''' <summary>
        ''' Direction the arrow points, default Right. Setting it rotates PART_ArrowPath through
        ''' OnArrowDirectionChanged, and each click flips it.
        ''' </summary>
        <Category("Arrow")> _
        Public Property ArrowDirection() As ArrowDirections
            Get
                Return GetValue(ArrowDirectionProperty)
            End Get
            Set(ByVal value As ArrowDirections)
                SetValue(ArrowDirectionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Change callback that rotates the arrow Path to match the new direction. It returns
        ''' without effect before a template is set, inside the designer, or when no Path named
        ''' PART_ArrowPath is found in the applied template; OnApplyTemplate covers the case where
        ''' the parts did not exist yet.
        ''' </summary>
        Private Shared Sub OnArrowDirectionChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Try
                Dim b As AnimateButton = CType(sender, AnimateButton)
                Dim direction As ArrowDirections = CType(e.NewValue, ArrowDirections)

                If b.Template Is Nothing Then Return
                If DesignerProperties.GetIsInDesignMode(b) Then Return

                ' FindName needs the templated control as its second argument to search that
                ' control's instantiated template tree; before the template is applied this yields
                ' Nothing and the next line returns.
                Dim path As Path = TryCast(b.Template.FindName("PART_ArrowPath", b), Path)
                If path Is Nothing Then Return

                ' Rotating about the center keeps the arrow in place instead of swinging it around
                ' its top-left corner.
                path.RenderTransformOrigin = New Point(0.5, 0.5)

                ' Right maps to 0 degrees, so the template geometry is taken as the right-pointing
                ' shape; WPF angles turn clockwise on screen, giving Down 90, Left 180 and Up 270.
                ' Each case replaces the whole RenderTransform, discarding any transform the
                ' template had set on the Path.
                Select Case direction
                    Case ArrowDirections.Right
                        path.RenderTransform = New TransformGroup With _
                            {
                                .Children = New TransformCollection From _
                                {
                                    New RotateTransform With {.Angle = 0}
                                }
                            }
                    Case ArrowDirections.Left
                        path.RenderTransform = New TransformGroup With _
                            {
                                .Children = New TransformCollection From _
                                {
                                    New RotateTransform With {.Angle = 180}
                                }
                            }
                    Case ArrowDirections.Up
                        path.RenderTransform = New TransformGroup With _
                            {
                                .Children = New TransformCollection From _
                                {
                                    New RotateTransform With {.Angle = 270}
                                }
                            }
                    Case ArrowDirections.Down
                        path.RenderTransform = New TransformGroup With _
                            {
                                .Children = New TransformCollection From _
                                {
                                    New RotateTransform With {.Angle = 90}
                                }
                            }
                End Select
            Catch ex As Exception
                ' The trace is built with file information so a line number can be read from its
                ' last frame; GetFileLineNumber returns 0 when no symbol information is available.
                Dim st As System.Diagnostics.StackTrace = New System.Diagnostics.StackTrace(ex, True)
                ' Errors are shown in a message box rather than propagated back into the property
                ' system that raised the callback.
                MessageBox.Show(String.Format("{0}, {1}Line: {2}", ex.Message, vbNewLine, st.GetFrame(st.FrameCount - 1).GetFileLineNumber.ToString))
            End Try
        End Sub

        ''' <summary>
        ''' Background shown on PART_Border while the left button is held over the control; default
        ''' is an opaque solid color.
        ''' </summary>
        <Category("Background")> _
        Public Property BackgroundTo() As Brush
            Get
                Return GetValue(BackgroundToProperty)
            End Get
            Set(ByVal value As Brush)
                SetValue(BackgroundToProperty, value)
            End Set
        End Property


        '******************************************************************'
        '******************* INSTANCE CONSTRUCTORS ************************'
        '******************************************************************'

        Public Sub New()
            MyBase.New()
        End Sub


        '******************************************************************'
        '******************* INSTANCE METHODS *****************************'
        '******************************************************************'

        ''' <summary>
        ''' Is called when the template of the control has been applied. Initializes the visual state of 
        ''' the animated button.
        ''' </summary>
        Public Overrides Sub OnApplyTemplate()
            ' The base call comes first so the template's named parts exist before
            ' SetInitialVisuals looks them up.
            MyBase.OnApplyTemplate()

            ' Right is skipped, leaving whatever transform the template gives the Path, which the
            ' change callback also treats as zero rotation. Other directions are applied here
            ' because the change callback may have run earlier and returned before the parts
            ' existed.
            If Not ArrowDirection = ArrowDirections.Right Then SetInitialVisuals()
        End Sub

        ''' <summary>
        ''' Sets each of the visual components of the animated button to their initial visual appearance
        ''' </summary>
        Private Sub SetInitialVisuals()
            ' Requires the applied template to contain a Path named PART_ArrowPath.
            Dim path As Path = TryCast(Me.GetTemplateChild("PART_ArrowPath"), Path)
            path.RenderTransformOrigin = New Point(0.5, 0.5)

            ' Uses the same angle table as OnArrowDirectionChanged; changing one mapping means
            ' making the same change in the other so clicks and initial display agree.
            Select Case ArrowDirection
                Case ArrowDirections.Right
                    path.RenderTransform = New TransformGroup With _
                            {
                                .Children = New TransformCollection From _
                                {
                                    New RotateTransform With {.Angle = 0}
                                }
                            }
                Case ArrowDirections.Left
                    path.RenderTransform = New TransformGroup With _
                            {
                                .Children = New TransformCollection From _
                                {
                                    New RotateTransform With {.Angle = 180}
                                }
                            }
                Case ArrowDirections.Up
                    path.RenderTransform = New TransformGroup With _
                            {
                                .Children = New TransformCollection From _
                                {
                                    New RotateTransform With {.Angle = 270}
                                }
                            }
                Case ArrowDirections.Down
                    path.RenderTransform = New TransformGroup With _
                            {
                                .Children = New TransformCollection From _
                                {
                                    New RotateTransform With {.Angle = 90}
                                }
                            }
            End Select
        End Sub

        ''' <summary>
        ''' Adds no drawing of its own; all visuals come from the template.
        ''' </summary>
        Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
            MyBase.OnRender(drawingContext)
        End Sub


        '******************************************************************'
        '******************* EVENT HANDLERS *******************************'
        '******************************************************************'

        Private Sub AnimateButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Click
            ' Toggles along the current axis: Right and Left swap, Up becomes Down, and Down,
            ' through the Else branch, becomes Up. Each assignment raises OnArrowDirectionChanged,
            ' so Right to Left turns the arrow from 0 to 180 degrees.
            If ArrowDirection = ArrowDirections.Right Then
                ArrowDirection = ArrowDirections.Left
            ElseIf ArrowDirection = ArrowDirections.Left Then
                ArrowDirection = ArrowDirections.Right
            ElseIf ArrowDirection = ArrowDirections.Up Then
                ArrowDirection = ArrowDirections.Down
            Else
                ArrowDirection = ArrowDirections.Up
            End If
        End Sub

        Private Sub AnimateButton_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
            ' Parts are looked up on every call, so this and the other handlers depend on the
            ' template having been applied with a Border named PART_Border and a Path named
            ' PART_ArrowPath.
            Dim border As Border = TryCast(Me.GetTemplateChild("PART_Border"), Border)
            Dim arrow As Path = TryCast(Me.GetTemplateChild("PART_ArrowPath"), Path)

            border.Opacity = BorderOpacityTo
            ' BorderThicknessTo becomes an equal thickness on all four sides, so 3 gives 3,3,3,3;
            ' the background is left untouched on focus.
            border.BorderThickness = New Thickness(BorderThicknessTo)
            arrow.Opacity = ArrowOpacityTo
        End Sub

        ''' <summary>
        ''' Restores the resting look, including Background, even while the pointer is still over
        ''' the control.
        ''' </summary>
        Private Sub AnimateButton_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
            Dim border As Border = TryCast(Me.GetTemplateChild("PART_Border"), Border)
            Dim arrow As Path = TryCast(Me.GetTemplateChild("PART_ArrowPath"), Path)

            border.Opacity = BorderOpacityFrom
            ' Copying the control's own BorderThickness back undoes the uniform thickness set on
            ' focus or mouse enter.
            border.BorderThickness = BorderThickness
            border.Background = Background
            arrow.Opacity = ArrowOpacityFrom
        End Sub

        ''' <summary>
        ''' Pointer entry applies the same "To" look as gaining focus.
        ''' </summary>
        Private Sub AnimateButton_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
            Dim border As Border = TryCast(Me.GetTemplateChild("PART_Border"), Border)
            Dim arrow As Path = TryCast(Me.GetTemplateChild("PART_ArrowPath"), Path)

            border.Opacity = BorderOpacityTo
            border.BorderThickness = New Thickness(BorderThicknessTo)

            ' The pressed background appears on entry only when the left button is already down;
            ' otherwise the current background stays.
            If e.LeftButton = MouseButtonState.Pressed Then border.Background = BackgroundTo
            arrow.Opacity = ArrowOpacityTo
        End Sub

        ''' <summary>
        ''' Undoes everything the enter and press handlers set, returning border, background and
        ''' arrow to their resting values.
        ''' </summary>
        Private Sub AnimateButton_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
            Dim border As Border = TryCast(Me.GetTemplateChild("PART_Border"), Border)
            Dim arrow As Path = TryCast(Me.GetTemplateChild("PART_ArrowPath"), Path)

            border.Opacity = BorderOpacityFrom
            border.BorderThickness = BorderThickness
            border.Background = Background
            arrow.Opacity = ArrowOpacityFrom
        End Sub

        ''' <summary>
        ''' Preview handlers run on the tunneling pass before Button's own press handling, so the
        ''' background changes even though Button marks the bubbling event handled.
        ''' </summary>
        Private Sub AnimateButton_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown
            Dim border As Border = TryCast(Me.GetTemplateChild("PART_Border"), Border)
            border.Background = BackgroundTo
        End Sub

        ''' <summary>
        ''' Release restores the resting background whether or not the pointer is still over the
        ''' control.
        ''' </summary>
        Private Sub AnimateButton_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonUp
            Dim border As Border = TryCast(Me.GetTemplateChild("PART_Border"), Border)
            border.Background = Background
        End Sub

        Private Sub AnimateButton_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.PreviewMouseMove
            ' Button holds mouse capture during a press, so move events keep arriving after the
            ' pointer leaves; at width 80, a position of X = 85 clears the pressed background.
            Dim pos As Point = e.GetPosition(Me)

            ' All four edges are checked. A position outside 0 to ActualWidth or 0 to
            ' ActualHeight restores the resting background.
            If pos.X < 0 OrElse pos.Y < 0 OrElse pos.X > ActualWidth OrElse pos.Y > ActualHeight Then
                Dim border As Border = TryCast(Me.GetTemplateChild("PART_Border"), Border)

                border.Background = Background
            End If
        End Sub
    End Class
End Namespace
