' Draws a WPF decorator whose background is a polygon with optional diagonal cuts at its four
' corners, and whose border is made of separate corner strokes rather than a closed outline. Each
' corner has, per axis, a cut-in and an appendix. The cut-in is how far the diagonal chamfer
' reaches along that edge; the appendix is the length of straight edge stroke drawn beyond it.
' Coercion callbacks clamp these lengths against the current ActualWidth/ActualHeight and against
' each other. OnRender re-runs all coercions first, then paints the background under
' BackgroundOpacity and the four corner strokes under BorderOpacity. Layout only measures the
' child, so none of these lengths reserve space around it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Namespace Controls
Public Class CutOffBorder
    Inherits Decorator

    ''' <summary>
    ''' Stroke width for every corner line. Its coercion clamps it to zero or more and to at most
    ''' half the smaller actual dimension. AffectsMeasure and AffectsRender make WPF re-measure and
    ''' redraw when it changes.
    ''' </summary>
    Public Shared ReadOnly BorderThicknessProperty As _
        DependencyProperty = DependencyProperty.Register(NameOf(BorderThickness), GetType(Double), GetType(CutOffBorder), _
            New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                              FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBorderThickness))

    ''' <summary>
    ''' Opacity pushed around all corner strokes at render time. Coercion keeps it in the range 0 to
    ''' 1.
    ''' </summary>
    Public Shared ReadOnly BorderOpacityProperty As _
    DependencyProperty = DependencyProperty.Register(NameOf(BorderOpacity), GetType(Double), GetType(CutOffBorder), _
        New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                          FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBorderOpacity))

    ''' <summary>
    ''' Brush for the corner strokes. It has no coercion callback, so any brush, including Nothing,
    ''' is stored as given. The default is an opaque ARGB colour.
    ''' </summary>
    Public Shared ReadOnly BorderBrushProperty As _
        DependencyProperty = DependencyProperty.Register(NameOf(BorderBrush), GetType(Brush), GetType(CutOffBorder), _
            New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromArgb(255, 72, 75, 131)), FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                              FrameworkPropertyMetadataOptions.AffectsRender, Nothing, Nothing))


    ''' <summary>
    ''' Opacity pushed around the background polygon only, so it can differ from the border opacity.
    ''' Coercion keeps it in the range 0 to 1.
    ''' </summary>
    Public Shared ReadOnly BackgroundOpacityProperty As _
        DependencyProperty = DependencyProperty.Register(NameOf(BackgroundOpacity), GetType(Double), GetType(CutOffBorder), _
            New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                              FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBackgroundOpacity))

    ''' <summary>
    ''' Fill brush for the background polygon. Like BorderBrush, it is not coerced, and its default
    ''' colour is the same as the border's.
    ''' </summary>
    Public Shared ReadOnly BackgroundBrushProperty As _
        DependencyProperty = DependencyProperty.Register(NameOf(BackgroundBrush), GetType(Brush), GetType(CutOffBorder), _
            New FrameworkPropertyMetadata(New SolidColorBrush(Color.FromArgb(255, 72, 75, 131)), FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                              FrameworkPropertyMetadataOptions.AffectsRender, Nothing, Nothing))

    ''' <summary>
    ''' The sixteen corner properties below follow one scheme: corner, then axis (Width measures
    ''' along the top or bottom edge, Height along the left or right edge), then CutIn or Appendix.
    ''' All default to 0, which means no chamfer and no stroke for that corner. Each is coerced
    ''' against its partner on the same corner and axis.
    ''' </summary>
    Public Shared ReadOnly TopLeftWidthCutInProperty As _
       DependencyProperty = DependencyProperty.Register(NameOf(TopLeftWidthCutIn), GetType(Double), GetType(CutOffBorder), _
           New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                             FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceTopLeftWidthCutIn))
    Public Shared ReadOnly TopLeftWidthAppendixProperty As _
 DependencyProperty = DependencyProperty.Register(NameOf(TopLeftWidthAppendix), GetType(Double), GetType(CutOffBorder), _
     New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                       FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceTopLeftWidthAppendix))
    Public Shared ReadOnly TopLeftHeightCutInProperty As _
 DependencyProperty = DependencyProperty.Register(NameOf(TopLeftHeightCutIn), GetType(Double), GetType(CutOffBorder), _
     New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                       FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceTopLeftHeightCutIn))
    Public Shared ReadOnly TopLeftHeightAppendixProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(TopLeftHeightAppendix), GetType(Double), GetType(CutOffBorder), _
    New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                      FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceTopLeftHeightAppendix))

    ''' <summary>
    ''' Top-right corner: the width values are measured leftwards from the right edge, and the
    ''' height values downwards from the top.
    ''' </summary>
    Public Shared ReadOnly TopRightWidthCutInProperty As _
 DependencyProperty = DependencyProperty.Register(NameOf(TopRightWidthCutIn), GetType(Double), GetType(CutOffBorder), _
     New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                       FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceTopRightWidthCutIn))
    Public Shared ReadOnly TopRightWidthAppendixProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(TopRightWidthAppendix), GetType(Double), GetType(CutOffBorder), _
    New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                      FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceTopRightWidthAppendix))
    Public Shared ReadOnly TopRightHeightCutInProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(TopRightHeightCutIn), GetType(Double), GetType(CutOffBorder), _
    New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                      FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceTopRightHeightCutIn))
    Public Shared ReadOnly TopRightHeightAppendixProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(TopRightHeightAppendix), GetType(Double), GetType(CutOffBorder), _
    New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                      FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceTopRightHeightAppendix))

    ''' <summary>
    ''' Bottom-left corner: the width values are measured rightwards from the left edge, and the
    ''' height values upwards from the bottom.
    ''' </summary>
    Public Shared ReadOnly BottomLeftWidthCutInProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(BottomLeftWidthCutIn), GetType(Double), GetType(CutOffBorder), _
   New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                     FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBottomLeftWidthCutIn))
    Public Shared ReadOnly BottomLeftWidthAppendixProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(BottomLeftWidthAppendix), GetType(Double), GetType(CutOffBorder), _
  New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                    FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBottomLeftWidthAppendix))
    Public Shared ReadOnly BottomLeftHeightCutInProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(BottomLeftHeightCutIn), GetType(Double), GetType(CutOffBorder), _
    New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                      FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBottomLeftHeightCutIn))
    Public Shared ReadOnly BottomLeftHeightAppendixProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(BottomLeftHeightAppendix), GetType(Double), GetType(CutOffBorder), _
    New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                      FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBottomLeftHeightAppendix))

    ''' <summary>
    ''' Bottom-right corner: the width values are measured leftwards from the right edge, and the
    ''' height values upwards from the bottom.
    ''' </summary>
    Public Shared ReadOnly BottomRightWidthCutInProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(BottomRightWidthCutIn), GetType(Double), GetType(CutOffBorder), _
     New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                       FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBottomRightWidthCutIn))
    Public Shared ReadOnly BottomRightWidthAppendixProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(BottomRightWidthAppendix), GetType(Double), GetType(CutOffBorder), _
     New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                       FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBottomRightWidthAppendix))
    Public Shared ReadOnly BottomRightHeightCutInProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(BottomRightHeightCutIn), GetType(Double), GetType(CutOffBorder), _
     New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                       FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBottomRightHeightCutIn))
    Public Shared ReadOnly BottomRightHeightAppendixProperty As _
DependencyProperty = DependencyProperty.Register(NameOf(BottomRightHeightAppendix), GetType(Double), GetType(CutOffBorder), _
     New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsMeasure Or _
                       FrameworkPropertyMetadataOptions.AffectsRender, Nothing, AddressOf CoerceBottomRightHeightAppendix))

#Region "Border Arguments"

    ''' <summary>
    ''' Read through GetValue, so the result is the coerced effective value, not necessarily the
    ''' last value assigned.
    ''' </summary>
    <ComponentModel.Category("Border")>
    Public Property BorderThickness As Double
        Get
            Return Me.GetValue(BorderThicknessProperty)
        End Get
        Set(value As Double)
            Me.SetValue(BorderThicknessProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Limits the stroke width to half of the smaller actual dimension, so two opposite strokes
    ''' cannot together exceed the element. For example, with ActualWidth 300, ActualHeight 100 and
    ''' a requested 80, the limit is 100 / 2 = 50, so 50 is returned.
    ''' </summary>
    Private Shared Function CoerceBorderThickness(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        ' Negative widths become zero before any size check.
        If buffer < 0 Then Return 0.0
        ' The upper limit applies only once both actual dimensions are nonzero. Before the first
        ' layout pass, ActualWidth and ActualHeight are 0, so any non-negative value passes
        ' unchanged until a later coercion.
        If buffer > IIf(CutOffBorder.ActualWidth > CutOffBorder.ActualHeight, CutOffBorder.ActualHeight / 2, CutOffBorder.ActualWidth / 2) AndAlso _
            (CutOffBorder.ActualHeight <> 0 And CutOffBorder.ActualWidth <> 0) Then
            Return IIf(CutOffBorder.ActualWidth > CutOffBorder.ActualHeight, CutOffBorder.ActualHeight / 2, CutOffBorder.ActualWidth / 2)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' Getter and setter go through the dependency property, so values from styles, bindings or
    ''' animations pass through CoerceBorderOpacity.
    ''' </summary>
    <ComponentModel.Category("Border")>
    Public Property BorderOpacity As Double
        Get
            Return Me.GetValue(BorderOpacityProperty)
        End Get
        Set(value As Double)
            Me.SetValue(BorderOpacityProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Clamps to the range 0 to 1 used by DrawingContext.PushOpacity. For example, -0.3 becomes 0.0
    ''' and 1.7 becomes 1.0.
    ''' </summary>
    Private Shared Function CoerceBorderOpacity(d As DependencyObject, basevalue As Object) As Object
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer > 1 Then Return 1.0
        Return buffer
    End Function

    ''' <summary>
    ''' A null brush gives OnRender a pen without a brush, so the corner strokes are not visible.
    ''' </summary>
    <ComponentModel.Category("Border")>
    Public Property BorderBrush As Brush
        Get
            Return Me.GetValue(BorderBrushProperty)
        End Get
        Set(value As Brush)
            Me.SetValue(BorderBrushProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Applied in OnRender as a separate opacity layer around DrawBackground only.
    ''' </summary>
    <ComponentModel.Category("Background")>
    Public Property BackgroundOpacity As Double
        Get
            Return Me.GetValue(BackgroundOpacityProperty)
        End Get
        Set(value As Double)
            Me.SetValue(BackgroundOpacityProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Same 0 to 1 clamp as CoerceBorderOpacity, kept separate because each opacity has its own
    ''' property.
    ''' </summary>
    Private Shared Function CoerceBackgroundOpacity(d As DependencyObject, basevalue As Object) As Object
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer > 1 Then Return 1.0
        Return buffer
    End Function

    ''' <summary>
    ''' Used as the fill of the background polygon; no pen is applied to that polygon.
    ''' </summary>
    <ComponentModel.Category("Background")>
    Public Property BackgroundBrush As Brush
        Get
            Return Me.GetValue(BackgroundBrushProperty)
        End Get
        Set(value As Brush)
            Me.SetValue(BackgroundBrushProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Horizontal reach of the top-left chamfer from the left edge. A chamfer is drawn only when
    ''' both this value and TopLeftHeightCutIn are nonzero.
    ''' </summary>
    Public Property TopLeftWidthCutIn As Double

        Get
            Return Me.GetValue(TopLeftWidthCutInProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(TopLeftWidthCutInProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Length of the straight stroke along the top edge that continues past the top-left chamfer. A
    ''' value of 0 draws no horizontal stroke for this corner.
    ''' </summary>
    Public Property TopLeftWidthAppendix As Double

        Get
            Return Me.GetValue(TopLeftWidthAppendixProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(TopLeftWidthAppendixProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Vertical reach of the top-left chamfer from the top edge; it works with TopLeftWidthCutIn.
    ''' </summary>
    Public Property TopLeftHeightCutIn As Double
        Get
            Return Me.GetValue(TopLeftHeightCutInProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(TopLeftHeightCutInProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Length of the straight stroke down the left edge that continues past the top-left chamfer.
    ''' </summary>
    Public Property TopLeftHeightAppendix As Double
        Get
            Return Me.GetValue(TopLeftHeightAppendixProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(TopLeftHeightAppendixProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The comparison uses the partner's effective value, so coercing the cut-in depends on what
    ''' the appendix currently holds. Coercion always starts from the stored base value, so if the
    ''' element later grows and is coerced again, a value that was reduced earlier returns to its
    ''' requested size.
    ''' </summary>
    Private Shared Function CoerceTopLeftHeightCutIn(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        ' A corner's cut-in plus its appendix may not exceed half the matching dimension. When it
        ' does, the cut-in is reduced to what remains of half that dimension after the appendix,
        ' and never below zero. For example, with ActualHeight 200, appendix 30 and cut-in 80, the
        ' sum is 110, which is over 100, so the cut-in becomes 70.
        If buffer + CutOffBorder.TopLeftHeightAppendix > CutOffBorder.ActualHeight / 2 AndAlso CutOffBorder.ActualHeight <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualHeight / 2 - CutOffBorder.TopLeftHeightAppendix)
        Else
            Return buffer
        End If
    End Function
    ''' <summary>
    ''' Uses ActualWidth in place of ActualHeight; otherwise it keeps the same rule as the height
    ''' cut-in.
    ''' </summary>
    Private Shared Function CoerceTopLeftWidthCutIn(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        ' Same rule as the height cut-in, applied along the width: the cut-in plus the appendix
        ' must be at most ActualWidth / 2, or the cut-in becomes what remains of it after the
        ' appendix.
        If buffer + CutOffBorder.TopLeftWidthAppendix > CutOffBorder.ActualWidth / 2 AndAlso CutOffBorder.ActualWidth <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualWidth / 2 - CutOffBorder.TopLeftWidthAppendix)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' InitialCoerceing coerces the cut-in before the appendix, so the cut-in is reduced first
    ''' against the appendix's current value. Tracing the existing example further: the appendix
    ''' then sees 30 + 70 = 100, which is not over 100, so it keeps 30.
    ''' </summary>
    Private Shared Function CoerceTopLeftHeightAppendix(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        ' The appendix is limited against its paired cut-in by the same sum, and it is also
        ' reduced to what remains of half the height after the cut-in.
        If buffer + CutOffBorder.TopLeftHeightCutIn > CutOffBorder.ActualHeight / 2 AndAlso CutOffBorder.ActualHeight <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualHeight / 2 - CutOffBorder.TopLeftHeightCutIn)
        Else
            Return buffer
        End If
    End Function
    ''' <summary>
    ''' Width counterpart of CoerceTopLeftHeightAppendix. With ActualWidth 120, cut-in 50 and
    ''' appendix 20, the sum 70 exceeds 60, so the appendix becomes 60 - 50 = 10.
    ''' </summary>
    Private Shared Function CoerceTopLeftWidthAppendix(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        ' When ActualWidth is 0, as before layout, this check is skipped, so any non-negative
        ' appendix is accepted.
        If buffer + CutOffBorder.TopLeftWidthCutIn > CutOffBorder.ActualWidth / 2 AndAlso CutOffBorder.ActualWidth <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualWidth / 2 - CutOffBorder.TopLeftWidthCutIn)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' The top-right properties mirror the top-left ones, with widths measured leftwards from the
    ''' right edge.
    ''' </summary>
    Public Property TopRightWidthCutIn As Double

        Get
            Return Me.GetValue(TopRightWidthCutInProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(TopRightWidthCutInProperty, value)
        End Set
    End Property
    Public Property TopRightWidthAppendix As Double

        Get
            Return Me.GetValue(TopRightWidthAppendixProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(TopRightWidthAppendixProperty, value)
        End Set
    End Property
    Public Property TopRightHeightCutIn As Double

        Get
            Return Me.GetValue(TopRightHeightCutInProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(TopRightHeightCutInProperty, value)
        End Set
    End Property
    Public Property TopRightHeightAppendix As Double

        Get
            Return Me.GetValue(TopRightHeightAppendixProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(TopRightHeightAppendixProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same clamp as the top-left height cut-in: the cut-in plus TopRightHeightAppendix may be at
    ''' most ActualHeight / 2, otherwise the cut-in is reduced to the remainder, with zero as the
    ''' floor.
    ''' </summary>
    Private Shared Function CoerceTopRightHeightCutIn(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.TopRightHeightAppendix > CutOffBorder.ActualHeight / 2 AndAlso CutOffBorder.ActualHeight <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualHeight / 2 - CutOffBorder.TopRightHeightAppendix)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' Width version for the top-right corner, limited by ActualWidth / 2 together with
    ''' TopRightWidthAppendix.
    ''' </summary>
    Private Shared Function CoerceTopRightWidthCutIn(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.TopRightWidthAppendix > CutOffBorder.ActualWidth / 2 AndAlso CutOffBorder.ActualWidth <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualWidth / 2 - CutOffBorder.TopRightWidthAppendix)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' Limits the top-right vertical appendix by what remains of half the height after the
    ''' top-right height cut-in.
    ''' </summary>
    Private Shared Function CoerceTopRightHeightAppendix(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.TopRightHeightCutIn > CutOffBorder.ActualHeight / 2 AndAlso CutOffBorder.ActualHeight <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualHeight / 2 - CutOffBorder.TopRightHeightCutIn)
        Else
            Return buffer
        End If
    End Function
    ''' <summary>
    ''' Limits the top-right horizontal appendix by what remains of half the width after the
    ''' top-right width cut-in.
    ''' </summary>
    Private Shared Function CoerceTopRightWidthAppendix(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.TopRightWidthCutIn > CutOffBorder.ActualWidth / 2 AndAlso CutOffBorder.ActualWidth <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualWidth / 2 - CutOffBorder.TopRightWidthCutIn)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' The bottom-left properties mirror the top-left ones, with heights measured upwards from the
    ''' bottom edge.
    ''' </summary>
    Public Property BottomLeftWidthCutIn As Double

        Get
            Return Me.GetValue(BottomLeftWidthCutInProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(BottomLeftWidthCutInProperty, value)
        End Set
    End Property
    Public Property BottomLeftWidthAppendix As Double

        Get
            Return Me.GetValue(BottomLeftWidthAppendixProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(BottomLeftWidthAppendixProperty, value)
        End Set
    End Property

    Public Property BottomLeftHeightCutIn As Double
        Get
            Return Me.GetValue(BottomLeftHeightCutInProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(BottomLeftHeightCutInProperty, value)
        End Set
    End Property

    Public Property BottomLeftHeightAppendix As Double
        Get
            Return Me.GetValue(BottomLeftHeightAppendixProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(BottomLeftHeightAppendixProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Bottom-left height cut-in, limited so that it plus its appendix is at most ActualHeight / 2.
    ''' Top and bottom corners are clamped independently, each to its own half.
    ''' </summary>
    Private Shared Function CoerceBottomLeftHeightCutIn(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.BottomLeftHeightAppendix > CutOffBorder.ActualHeight / 2 AndAlso CutOffBorder.ActualHeight <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualHeight / 2 - CutOffBorder.BottomLeftHeightAppendix)
        Else
            Return buffer
        End If
    End Function
    ''' <summary>
    ''' Bottom-left width cut-in, limited together with BottomLeftWidthAppendix to ActualWidth / 2.
    ''' </summary>
    Private Shared Function CoerceBottomLeftWidthCutIn(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.BottomLeftWidthAppendix > CutOffBorder.ActualWidth / 2 AndAlso CutOffBorder.ActualWidth <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualWidth / 2 - CutOffBorder.BottomLeftWidthAppendix)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' Bottom-left vertical appendix, reduced to half the height minus the bottom-left height
    ''' cut-in when the sum is too large.
    ''' </summary>
    Private Shared Function CoerceBottomLeftHeightAppendix(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.BottomLeftHeightCutIn > CutOffBorder.ActualHeight / 2 AndAlso CutOffBorder.ActualHeight <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualHeight / 2 - CutOffBorder.BottomLeftHeightCutIn)
        Else
            Return buffer
        End If
    End Function
    ''' <summary>
    ''' Bottom-left horizontal appendix, reduced to half the width minus the bottom-left width
    ''' cut-in when the sum is too large.
    ''' </summary>
    Private Shared Function CoerceBottomLeftWidthAppendix(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.BottomLeftWidthCutIn > CutOffBorder.ActualWidth / 2 AndAlso CutOffBorder.ActualWidth <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualWidth / 2 - CutOffBorder.BottomLeftWidthCutIn)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' The bottom-right properties measure widths leftwards from the right edge and heights upwards
    ''' from the bottom edge.
    ''' </summary>
    Public Property BottomRightWidthCutIn As Double

        Get
            Return Me.GetValue(BottomRightWidthCutInProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(BottomRightWidthCutInProperty, value)
        End Set
    End Property
    Public Property BottomRightWidthAppendix As Double

        Get
            Return Me.GetValue(BottomRightWidthAppendixProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(BottomRightWidthAppendixProperty, value)
        End Set
    End Property
    Public Property BottomRightHeightCutIn As Double

        Get
            Return Me.GetValue(BottomRightHeightCutInProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(BottomRightHeightCutInProperty, value)
        End Set
    End Property
    Public Property BottomRightHeightAppendix As Double

        Get
            Return Me.GetValue(BottomRightHeightAppendixProperty)
        End Get
        Set(ByVal value As Double)
            Me.SetValue(BottomRightHeightAppendixProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Bottom-right height cut-in; same half-height rule against BottomRightHeightAppendix.
    ''' </summary>
    Private Shared Function CoerceBottomRightHeightCutIn(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.BottomRightHeightAppendix > CutOffBorder.ActualHeight / 2 AndAlso CutOffBorder.ActualHeight <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualHeight / 2 - CutOffBorder.BottomRightHeightAppendix)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' Bottom-right width cut-in; same half-width rule against BottomRightWidthAppendix.
    ''' </summary>
    Private Shared Function CoerceBottomRightWidthCutIn(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.BottomRightWidthAppendix > CutOffBorder.ActualWidth / 2 AndAlso CutOffBorder.ActualWidth <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualWidth / 2 - CutOffBorder.BottomRightWidthAppendix)
        Else
            Return buffer
        End If
    End Function

    ''' <summary>
    ''' Bottom-right vertical appendix; same half-height rule against the bottom-right height
    ''' cut-in.
    ''' </summary>
    Private Shared Function CoerceBottomRightHeightAppendix(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.BottomRightHeightCutIn > CutOffBorder.ActualHeight / 2 AndAlso CutOffBorder.ActualHeight <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualHeight / 2 - CutOffBorder.BottomRightHeightCutIn)
        Else
            Return buffer
        End If
    End Function
    ''' <summary>
    ''' Bottom-right horizontal appendix; same half-width rule against the bottom-right width
    ''' cut-in.
    ''' </summary>
    Private Shared Function CoerceBottomRightWidthAppendix(d As DependencyObject, basevalue As Object) As Object
        Dim CutOffBorder As CutOffBorder = d
        Dim buffer As Double = basevalue

        If buffer < 0 Then Return 0.0
        If buffer + CutOffBorder.BottomRightWidthCutIn > CutOffBorder.ActualWidth / 2 AndAlso CutOffBorder.ActualWidth <> 0 Then
            Return System.Math.Max(0.0, CutOffBorder.ActualWidth / 2 - CutOffBorder.BottomRightWidthCutIn)
        Else
            Return buffer
        End If
    End Function

#End Region

    ''' <summary>
    ''' Re-applies every coercion callback. The size limits read ActualWidth and ActualHeight, and a
    ''' change in size alone does not re-run them. Each cut-in is coerced before its appendix;
    ''' swapping that order would change which of the two is reduced when their sum is too large.
    ''' BorderThickness comes last, after the corner values.
    ''' </summary>
    Private Sub InitialCoerceing()
        Me.CoerceValue(TopLeftHeightCutInProperty)
        Me.CoerceValue(TopLeftHeightAppendixProperty)
        Me.CoerceValue(TopLeftWidthCutInProperty)
        Me.CoerceValue(TopLeftWidthAppendixProperty)
        Me.CoerceValue(TopRightHeightCutInProperty)
        Me.CoerceValue(TopRightHeightAppendixProperty)
        Me.CoerceValue(TopRightWidthCutInProperty)
        Me.CoerceValue(TopRightWidthAppendixProperty)
        Me.CoerceValue(BottomLeftHeightCutInProperty)
        Me.CoerceValue(BottomLeftHeightAppendixProperty)
        Me.CoerceValue(BottomLeftWidthCutInProperty)
        Me.CoerceValue(BottomLeftWidthAppendixProperty)
        Me.CoerceValue(BottomRightHeightCutInProperty)
        Me.CoerceValue(BottomRightHeightAppendixProperty)
        Me.CoerceValue(BottomRightWidthCutInProperty)
        Me.CoerceValue(BottomRightWidthAppendixProperty)
        Me.CoerceValue(BackgroundOpacityProperty)
        Me.CoerceValue(BorderOpacityProperty)
        Me.CoerceValue(BorderThicknessProperty)
    End Sub

    ''' <summary>
    ''' Called by WPF to draw the element's own content; the child is rendered separately by the
    ''' visual tree.
    ''' </summary>
    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        ' Drawing is skipped only when both the Width and the Height properties equal 0. An unset
        ' Width or Height is not equal to 0, so an element sized by layout still draws.
        If Me.Width <> 0 OrElse Me.Height <> 0 Then
            ' Clamps all corner lengths and the thickness to the current size before any geometry
            ' is built from them.
            InitialCoerceing()

            ' Every PushOpacity is matched by a Pop, so the background opacity does not also apply
            ' to the strokes drawn after it.
            drawingContext.PushOpacity(BackgroundOpacity)
            DrawBackground(drawingContext)
            drawingContext.Pop()

            ' The corner strokes are drawn after the background and so appear on top of it, all
            ' sharing one opacity layer.
            drawingContext.PushOpacity(BorderOpacity)
            DrawTopLeftBorder(drawingContext)
            DrawTopRightBorder(drawingContext)
            DrawBottomRightBorder(drawingContext)
            DrawBottomLeftBorder(drawingContext)
            drawingContext.Pop()
        End If
    End Sub

    ''' <summary>
    ''' Builds the background as one closed polygon, visiting the corners clockwise from the
    ''' top-left. A corner counts as cut only when both of its cut-ins are nonzero. Each cut vertex
    ''' is pushed BorderThickness / 2 further along its edge. For example, with top-left cut-ins of
    ''' 10 and 10 and a thickness of 2, the figure starts at (0, 11) and its first line runs to (11,
    ''' 0).
    ''' </summary>
    Private Sub DrawBackground(drawingContext As DrawingContext)
        ' Local rectangle from the origin over the actual size; its corner points are used as the
        ' polygon vertices.
        Dim Borders As New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)

        ' StartP is the top-left vertex: the origin if the corner is not cut, otherwise the lower
        ' end of the chamfer on the left edge.
        Dim StartP As New Point()
        If Me.TopLeftHeightCutIn = 0 OrElse Me.TopLeftWidthCutIn = 0 Then
            StartP = New Point(0, 0)
        ElseIf Me.TopLeftHeightCutIn <> 0 AndAlso Me.TopLeftWidthCutIn <> 0 Then
            StartP = New Point(0, Me.TopLeftHeightCutIn + Me.BorderThickness / 2)
        End If
        ' Segments are appended in drawing order; the PathFigure starts at StartP, so the first
        ' segment leads away from it.
        Dim PathS As New PathSegmentCollection()
        ' A nonzero StartP.Y means the top-left corner is cut, so the other end of the chamfer on
        ' the top edge is added as the next vertex.
        If StartP.Y <> 0 Then PathS.Add(New LineSegment(New Point(Me.TopLeftWidthCutIn + Me.BorderThickness / 2, 0), True))
        Dim csP3 As New Point()
        ' For the top-right corner, an uncut corner adds its exact corner point and records it in
        ' csP3. A cut corner adds the chamfer end on the top edge and leaves csP3 at its default
        ' (0, 0).
        If Me.TopRightWidthCutIn = 0 OrElse Me.TopRightHeightCutIn = 0 Then
            csP3 = Borders.TopRight
            PathS.Add(New LineSegment(csP3, True))
        Else
            PathS.Add(New LineSegment(New Point(Borders.TopRight.X - Me.TopRightWidthCutIn - Me.BorderThickness / 2, Borders.TopRight.Y), True))
        End If

        ' csP3 still at its default value marks the corner as cut, so the second chamfer point on
        ' the right edge is added. A recorded corner point never equals (0, 0) unless the actual
        ' width is 0.
        If csP3 = New Point() Then PathS.Add(New LineSegment(New Point(Borders.TopRight.X, Borders.TopRight.Y + Me.TopRightHeightCutIn + Me.BorderThickness / 2), True))

        Dim csP6 As New Point()
        ' The bottom-right corner uses the same pattern with csP6: the chamfer point on the right
        ' edge first, then the one on the bottom edge.
        If Me.BottomRightWidthCutIn = 0 OrElse Me.BottomRightHeightCutIn = 0 Then
            csP6 = Borders.BottomRight
            PathS.Add(New LineSegment(csP6, True))
        Else
            PathS.Add(New LineSegment(New Point(Borders.BottomRight.X, Borders.BottomRight.Y - Me.BorderThickness / 2 - Me.BottomRightHeightCutIn), True))
        End If
        ' Added only when the bottom-right corner is cut, which is when csP6 kept its default
        ' value.
        If csP6 = New Point() Then PathS.Add(New LineSegment(New Point(Borders.BottomRight.X - Me.BorderThickness / 2 - Me.BottomRightWidthCutIn, Borders.BottomRight.Y), True))

        Dim csP7 As New Point()
        ' The bottom-left corner uses the same pattern with csP7, walking leftwards along the
        ' bottom edge to the chamfer.
        If Me.BottomLeftWidthCutIn = 0 OrElse Me.BottomLeftHeightCutIn = 0 Then
            csP7 = Borders.BottomLeft
            PathS.Add(New LineSegment(csP7, True))
        Else
            PathS.Add(New LineSegment(New Point(Borders.BottomLeft.X + Me.BorderThickness / 2 + Me.BottomLeftWidthCutIn, Borders.BottomLeft.Y), True))
        End If
        ' Last vertex of a cut bottom-left corner, on the left edge. From here the closed figure
        ' returns to StartP.
        If csP7 = New Point() Then PathS.Add(New LineSegment(New Point(Borders.BottomLeft.X, Borders.BottomLeft.Y - Me.BorderThickness / 2 - Me.BottomLeftHeightCutIn), True))

        ' Passing True closes the figure, adding the final edge back to StartP.
        Dim PF As New PathFigure(StartP, PathS, True)
        Dim ListOfPF As New PathFigureCollection
        ListOfPF.Add(PF)
        Dim PG As New PathGeometry(ListOfPF)

        ' The polygon is filled only; passing Nothing as the pen means the outline comes solely
        ' from the corner strokes.
        drawingContext.DrawGeometry(Me.BackgroundBrush, Nothing, PG)
    End Sub
    ''' <summary>
    ''' Collects up to three separate lines for the top-left corner: the appendix down the left
    ''' edge, the diagonal chamfer, and the appendix along the top edge. They are stroked together
    ''' with one pen.
    ''' </summary>
    Private Sub DrawTopLeftBorder(drawingContext As DrawingContext)
        Dim Borders As New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)
        Dim Geo As New GeometryGroup()
        ' The vertical appendix is drawn only when its length is nonzero.
        If Me.TopLeftHeightAppendix <> 0 Then
            Dim VerticalG As New LineGeometry()
            ' A cut-in smaller than half the stroke width is treated as no cut, and the appendix
            ' starts at the corner itself. For example, with thickness 4 and a height cut-in of
            ' 1.5, the line runs from (0, appendix) to (0, 0). The diagonal below is still drawn
            ' if both cut-ins are nonzero.
            If Me.TopLeftHeightCutIn < Me.BorderThickness / 2 Then
                VerticalG.StartPoint = New Point(Borders.TopLeft.X, Borders.TopLeft.Y + Me.TopLeftHeightAppendix)
                VerticalG.EndPoint = New Point(Borders.TopLeft.X, Borders.TopLeft.Y)
                Geo.Children.Add(VerticalG)
            Else
                VerticalG.StartPoint = New Point(Borders.TopLeft.X, Borders.TopLeft.Y + Me.TopLeftHeightCutIn + Me.TopLeftHeightAppendix)
                VerticalG.EndPoint = New Point(Borders.TopLeft.X, Borders.TopLeft.Y + Me.TopLeftHeightCutIn)
                Geo.Children.Add(VerticalG)
            End If
        End If
        ' The chamfer line joins the end of the height cut-in on the left edge to the end of the
        ' width cut-in on the top edge.
        If Me.TopLeftHeightCutIn <> 0 AndAlso Me.TopLeftWidthCutIn <> 0 Then
            Dim DiagonalCut As New LineGeometry()
            DiagonalCut.StartPoint = New Point(Borders.TopLeft.X, Borders.TopLeft.Y + Me.TopLeftHeightCutIn)
            DiagonalCut.EndPoint = New Point(Borders.TopLeft.X + Me.TopLeftWidthCutIn, Borders.TopLeft.Y + Borders.TopLeft.Y)
            Geo.Children.Add(DiagonalCut)
        End If
        ' The horizontal appendix follows the same rules as the vertical one, measured along the
        ' top edge.
        If Me.TopLeftWidthAppendix <> 0 Then
            Dim HorizontalG As New LineGeometry()
            If Me.TopLeftWidthCutIn < Me.BorderThickness / 2 Then
                HorizontalG.StartPoint = New Point(Borders.TopLeft.X, Borders.TopLeft.Y)
                HorizontalG.EndPoint = New Point(Borders.TopLeft.X + Me.TopLeftWidthAppendix, Borders.TopLeft.Y)
                Geo.Children.Add(HorizontalG)
            Else
                HorizontalG.StartPoint = New Point(Borders.TopLeft.X + Me.TopLeftWidthCutIn, Borders.TopLeft.Y)
                HorizontalG.EndPoint = New Point(Borders.TopLeft.X + Me.TopLeftWidthCutIn + Me.TopLeftWidthAppendix, Borders.TopLeft.Y)
                Geo.Children.Add(HorizontalG)
            End If
        End If

        ' A new pen is built on every render from the current brush and thickness.
        Dim BorderPen As New Pen
        BorderPen.Brush = Me.BorderBrush
        BorderPen.Thickness = Me.BorderThickness
        ' Round caps at both ends cover the joins where the separate appendix and chamfer lines
        ' meet, since the lines in a GeometryGroup are not joined to one another.
        BorderPen.EndLineCap = PenLineCap.Round
        BorderPen.StartLineCap = PenLineCap.Round
        ' Stroke only, with no fill: the corner is drawn as an open bracket shape over the
        ' background.
        drawingContext.DrawGeometry(Nothing, BorderPen, Geo)
    End Sub
    ''' <summary>
    ''' Mirrors DrawTopLeftBorder for the top-right corner: the appendix runs leftwards along the
    ''' top edge, then the chamfer, then the appendix down the right edge.
    ''' </summary>
    Private Sub DrawTopRightBorder(drawingContext As DrawingContext)
        Dim Borders As New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)
        Dim Geo As New GeometryGroup()
        ' With a cut-in below half the stroke width, the horizontal appendix ends at the right
        ' edge; otherwise it ends where the chamfer begins.
        If Me.TopRightWidthAppendix <> 0 Then
            Dim HorizontalG As New LineGeometry()
            If Me.TopRightWidthCutIn < Me.BorderThickness / 2 Then
                HorizontalG.StartPoint = New Point(Borders.TopRight.X - Me.TopRightWidthAppendix, Borders.TopRight.Y)
                HorizontalG.EndPoint = New Point(Borders.TopRight.X, Borders.TopRight.Y)
                Geo.Children.Add(HorizontalG)
            Else
                HorizontalG.StartPoint = New Point(Borders.TopRight.X - Me.TopRightWidthCutIn - Me.TopRightWidthAppendix, Borders.TopRight.Y)
                HorizontalG.EndPoint = New Point(Borders.TopRight.X - Me.TopRightWidthCutIn, Borders.TopRight.Y)
                Geo.Children.Add(HorizontalG)
            End If
        End If
        ' The chamfer runs from the top edge, TopRightWidthCutIn left of the right edge, down to
        ' the right edge at TopRightHeightCutIn.
        If Me.TopRightHeightCutIn <> 0 AndAlso Me.TopRightWidthCutIn <> 0 Then
            Dim DiagonalCut As New LineGeometry()
            DiagonalCut.StartPoint = New Point(Borders.TopRight.X - Me.TopRightWidthCutIn, Borders.TopRight.Y)
            DiagonalCut.EndPoint = New Point(Borders.TopRight.X, Borders.TopRight.Y + Me.TopRightHeightCutIn)
            Geo.Children.Add(DiagonalCut)
        End If
        ' The vertical appendix starts at the top edge or, if there is a cut, at the lower end of
        ' the chamfer, and extends downwards by TopRightHeightAppendix.
        If Me.TopRightHeightAppendix <> 0 Then
            Dim VerticalG As New LineGeometry()
            If Me.TopRightHeightCutIn < Me.BorderThickness / 2 Then
                VerticalG.StartPoint = New Point(Borders.TopRight.X, Borders.TopRight.Y)
                VerticalG.EndPoint = New Point(Borders.TopRight.X, Borders.TopRight.Y + Me.TopRightHeightAppendix)
                Geo.Children.Add(VerticalG)
            Else
                VerticalG.StartPoint = New Point(Borders.TopRight.X, Borders.TopRight.Y + Me.TopRightHeightCutIn)
                VerticalG.EndPoint = New Point(Borders.TopRight.X, Borders.TopRight.Y + Me.TopRightHeightCutIn + Me.TopRightHeightAppendix)
                Geo.Children.Add(VerticalG)
            End If
        End If

        Dim BorderPen As New Pen
        BorderPen.Brush = Me.BorderBrush
        BorderPen.Thickness = Me.BorderThickness
        BorderPen.EndLineCap = PenLineCap.Round
        BorderPen.StartLineCap = PenLineCap.Round
        drawingContext.DrawGeometry(Nothing, BorderPen, Geo)
    End Sub
    ''' <summary>
    ''' Bottom-right version: the appendix rises up the right edge from the corner or chamfer, then
    ''' the chamfer, then the appendix running leftwards along the bottom edge.
    ''' </summary>
    Private Sub DrawBottomRightBorder(drawingContext As DrawingContext)
        Dim Borders As New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)
        Dim Geo As New GeometryGroup()

        If Me.BottomRightHeightAppendix <> 0 Then
            Dim VerticalG As New LineGeometry()
            ' Heights are subtracted from the bottom edge, so larger values reach further up the
            ' right side.
            If Me.BottomRightHeightCutIn < Me.BorderThickness / 2 Then
                VerticalG.StartPoint = New Point(Borders.BottomRight.X, Borders.BottomRight.Y - Me.BottomRightHeightAppendix)
                VerticalG.EndPoint = New Point(Borders.BottomRight.X, Borders.BottomRight.Y)
                Geo.Children.Add(VerticalG)
            Else
                VerticalG.StartPoint = New Point(Borders.BottomRight.X, Borders.BottomRight.Y - Me.BottomRightHeightCutIn - Me.BottomRightHeightAppendix)
                VerticalG.EndPoint = New Point(Borders.BottomRight.X, Borders.BottomRight.Y - Me.BottomRightHeightCutIn)
                Geo.Children.Add(VerticalG)
            End If
        End If
        ' The chamfer joins the right edge, BottomRightHeightCutIn above the bottom, to the bottom
        ' edge, BottomRightWidthCutIn left of the right edge.
        If Me.BottomRightHeightCutIn <> 0 AndAlso Me.BottomRightWidthCutIn <> 0 Then
            Dim DiagonalCut As New LineGeometry()
            DiagonalCut.StartPoint = New Point(Borders.BottomRight.X, Borders.BottomRight.Y - Me.BottomRightHeightCutIn)
            DiagonalCut.EndPoint = New Point(Borders.BottomRight.X - Me.BottomRightWidthCutIn, Borders.BottomRight.Y)
            Geo.Children.Add(DiagonalCut)
        End If
        If Me.BottomRightWidthAppendix <> 0 Then
            Dim HorizontalG As New LineGeometry()
            If Me.BottomRightWidthCutIn < Me.BorderThickness / 2 Then
                HorizontalG.StartPoint = New Point(Borders.BottomRight.X, Borders.BottomRight.Y)
                HorizontalG.EndPoint = New Point(Borders.BottomRight.X - Me.BottomRightWidthAppendix, Borders.BottomRight.Y)
                Geo.Children.Add(HorizontalG)
            Else
                HorizontalG.StartPoint = New Point(Borders.BottomRight.X - Me.BottomRightWidthCutIn, Borders.BottomRight.Y)
                HorizontalG.EndPoint = New Point(Borders.BottomRight.X - Me.BottomRightWidthCutIn - Me.BottomRightWidthAppendix, Borders.BottomRight.Y)
                Geo.Children.Add(HorizontalG)
            End If
        End If

        Dim BorderPen As New Pen
        BorderPen.Brush = Me.BorderBrush
        BorderPen.Thickness = Me.BorderThickness
        BorderPen.EndLineCap = PenLineCap.Round
        BorderPen.StartLineCap = PenLineCap.Round
        drawingContext.DrawGeometry(Nothing, BorderPen, Geo)
    End Sub
    ''' <summary>
    ''' Bottom-left version: the appendix along the bottom edge, then the chamfer, then the appendix
    ''' rising up the left edge.
    ''' </summary>
    Private Sub DrawBottomLeftBorder(drawingContext As DrawingContext)
        Dim Borders As New Rect(0, 0, Me.ActualWidth, Me.ActualHeight)
        Dim Geo As New GeometryGroup()
        If Me.BottomLeftWidthAppendix <> 0 Then
            Dim HorizontalG As New LineGeometry()
            If Me.BottomLeftWidthCutIn < Me.BorderThickness / 2 Then
                HorizontalG.StartPoint = New Point(Borders.BottomLeft.X + Me.BottomLeftWidthAppendix, Borders.BottomLeft.Y)
                HorizontalG.EndPoint = New Point(Borders.BottomLeft.X, Borders.BottomLeft.Y)
                Geo.Children.Add(HorizontalG)
            Else
                HorizontalG.StartPoint = New Point(Borders.BottomLeft.X + Me.BottomLeftWidthCutIn + Me.BottomLeftWidthAppendix, Borders.BottomLeft.Y)
                HorizontalG.EndPoint = New Point(Borders.BottomLeft.X + Me.BottomLeftWidthCutIn, Borders.BottomLeft.Y)
                Geo.Children.Add(HorizontalG)
            End If
        End If
        ' The chamfer joins the bottom edge, BottomLeftWidthCutIn from the left, to the left edge,
        ' BottomLeftHeightCutIn above the bottom.
        If Me.BottomLeftHeightCutIn <> 0 AndAlso Me.BottomLeftWidthCutIn <> 0 Then
            Dim DiagonalCut As New LineGeometry()
            DiagonalCut.StartPoint = New Point(Borders.BottomLeft.X + Me.BottomLeftWidthCutIn, Borders.BottomLeft.Y)
            DiagonalCut.EndPoint = New Point(Borders.BottomLeft.X, Borders.BottomLeft.Y - Me.BottomLeftHeightCutIn)
            Geo.Children.Add(DiagonalCut)
        End If
        If Me.BottomLeftHeightAppendix <> 0 Then
            Dim VerticalG As New LineGeometry()
            If Me.BottomLeftHeightCutIn < Me.BorderThickness / 2 Then
                VerticalG.StartPoint = New Point(Borders.BottomLeft.X, Borders.BottomLeft.Y)
                VerticalG.EndPoint = New Point(Borders.BottomLeft.X, Borders.BottomLeft.Y - Me.BottomLeftHeightAppendix)
                Geo.Children.Add(VerticalG)
            Else
                VerticalG.StartPoint = New Point(Borders.BottomLeft.X, Borders.BottomLeft.Y - Me.BottomLeftHeightCutIn)
                VerticalG.EndPoint = New Point(Borders.BottomLeft.X, Borders.BottomLeft.Y - Me.BottomLeftHeightCutIn - Me.BottomLeftHeightAppendix)
                Geo.Children.Add(VerticalG)
            End If
        End If

        Dim BorderPen As New Pen
        BorderPen.Brush = Me.BorderBrush
        BorderPen.Thickness = Me.BorderThickness
        BorderPen.EndLineCap = PenLineCap.Round
        BorderPen.StartLineCap = PenLineCap.Round
        drawingContext.DrawGeometry(Nothing, BorderPen, Geo)
    End Sub

    ''' <summary>
    ''' Asks for exactly the child's desired size. Border thickness, cut-ins and appendices add
    ''' nothing to it, so the strokes are drawn over the area the child occupies.
    ''' </summary>
    Protected Overrides Function MeasureOverride(constraint As Size) As Size
        Dim childElement As UIElement = Me.Child
        If childElement IsNot Nothing Then
            ' The child is measured with the full constraint; no space is subtracted for the
            ' border.
            childElement.Measure(constraint)
            Return childElement.DesiredSize
        Else
            ' With no child, the desired size is 0 by 0, so the element's size comes only from
            ' explicit Width/Height or from stretching in its parent.
            Return New Size
        End If
    End Function
End Class
End Namespace
