' Draws a centred grid of lines over a canvas and rebuilds it from scratch whenever a dependency
' property or the render size changes. CreateGrid first collects line positions into two
' dictionaries, one for horizontal lines and one for vertical, each mapping a position to a
' category name. Later passes overwrite earlier ones at the same position, so tertiary beats
' secondary, secondary beats unit, and markers beat all three. A final pass turns each entry into
' a Line child, styled and layered by its category. Because the method clears Children first,
' after each rebuild the canvas holds only the lines it generated.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Controls
''' <summary>
''' Replicates A WPF Canvas With Grid Lines
''' </summary>
Public Class GridCanvas
    Inherits Canvas

#Region "Dependency Properties"

#Region "Grid Dependency Properties"

    ''' <summary>
    ''' Every dependency property registers the same callback, so any value change triggers a full
    ''' rebuild through CreateGrid; AffectsRender also invalidates rendering.
    ''' </summary>
    Public Shared ReadOnly ShowGridLinesProperty As DependencyProperty = DependencyProperty.Register("ShowGridLines", GetType(Boolean), GetType(GridCanvas), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    Public Shared ReadOnly ShowMarkerLinesProperty As DependencyProperty = DependencyProperty.Register("ShowMarkerLines", GetType(Boolean), GetType(GridCanvas), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))

    Public Shared ReadOnly ShowGridLinesHorizontalProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesHorizontal", GetType(Boolean), GetType(GridCanvas), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    Public Shared ReadOnly ShowGridLinesVerticalProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesVertical", GetType(Boolean), GetType(GridCanvas), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))

    ''' <summary>
    ''' ShowGridLinesUnit, ShowGridLinesSecondary and ShowGridLinesTertiary toggle the three grid
    ''' tiers, which sit at multiples of 1, 5 and 10 times UnitSize away from the centre line.
    ''' </summary>
    Public Shared ReadOnly ShowGridLinesUnitProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesUnit", GetType(Boolean), GetType(GridCanvas), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    ''' <summary>
    ''' Brush defaults run from light gray for unit lines, through dark gray for secondary, to black
    ''' for tertiary, so the finer tiers are fainter.
    ''' </summary>
    Public Shared ReadOnly UnitGridLinesBrushProperty As DependencyProperty = DependencyProperty.Register("UnitGridLinesBrush", GetType(Brush), GetType(GridCanvas), New FrameworkPropertyMetadata(New SolidColorBrush(Colors.LightGray), FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    Public Shared ReadOnly UnitGridLinesStrokeThicknessProperty As DependencyProperty = DependencyProperty.Register("UnitGridLinesStrokeThickness", GetType(Double), GetType(GridCanvas), New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))

    Public Shared ReadOnly ShowGridLinesSecondaryProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesSecondary", GetType(Boolean), GetType(GridCanvas), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    Public Shared ReadOnly SecondaryGridLinesBrushProperty As DependencyProperty = DependencyProperty.Register("SecondaryGridLinesBrush", GetType(Brush), GetType(GridCanvas), New FrameworkPropertyMetadata(New SolidColorBrush(Colors.DarkGray), FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    Public Shared ReadOnly SecondaryGridLinesStrokeThicknessProperty As DependencyProperty = DependencyProperty.Register("SecondaryGridLinesStrokeThickness", GetType(Double), GetType(GridCanvas), New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))

    Public Shared ReadOnly ShowGridLinesTertiaryProperty As DependencyProperty = DependencyProperty.Register("ShowGridLinesTertiary", GetType(Boolean), GetType(GridCanvas), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    Public Shared ReadOnly TertiaryGridLinesBrushProperty As DependencyProperty = DependencyProperty.Register("TertiaryGridLinesBrush", GetType(Brush), GetType(GridCanvas), New FrameworkPropertyMetadata(New SolidColorBrush(Colors.Black), FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    ''' <summary>
    ''' Tertiary lines default to twice the thickness of the other tiers and are drawn on the
    ''' highest z-index, which they share with markers.
    ''' </summary>
    Public Shared ReadOnly TertiaryGridLinesStrokeThicknessProperty As DependencyProperty = DependencyProperty.Register("TertiaryGridLinesStrokeThickness", GetType(Double), GetType(GridCanvas), New FrameworkPropertyMetadata(2.0, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))

    ''' <summary>
    ''' UnitSize is the spacing in canvas coordinates between adjacent unit lines; a value of 0
    ''' suppresses all grid tiers and leaves only markers.
    ''' </summary>
    Public Shared ReadOnly UnitSizeProperty As DependencyProperty = DependencyProperty.Register("UnitSize", GetType(UInteger), GetType(GridCanvas), New FrameworkPropertyMetadata(CUInt(10), FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))

#End Region

#Region "Marker Dependency Properties"

    Public Shared ReadOnly MarkerLinesBrushProperty As DependencyProperty = DependencyProperty.Register("MarkerLinesBrush", GetType(Brush), GetType(GridCanvas), New FrameworkPropertyMetadata(New SolidColorBrush(Colors.DarkGray), FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    Public Shared ReadOnly MarkerLinesStrokeThicknessProperty As DependencyProperty = DependencyProperty.Register("MarkerLinesStrokeThickness", GetType(Double), GetType(GridCanvas), New FrameworkPropertyMetadata(2.0, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    ''' <summary>
    ''' With no dash collection set, marker lines are drawn solid.
    ''' </summary>
    Public Shared ReadOnly MarkerLinesStrokeDashArrayProperty As DependencyProperty = DependencyProperty.Register("MarkerLinesStrokeDashArray", GetType(DoubleCollection), GetType(GridCanvas), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))

    ''' <summary>
    ''' Marker spacing is measured from the top-left corner rather than from the centre, so markers
    ''' need not line up with the grid tiers; a spacing of zero or less produces no marker lines.
    ''' </summary>
    Public Shared ReadOnly MarkerWidthUnitSizeProperty As DependencyProperty = DependencyProperty.Register("MarkerWidthUnitSize", GetType(Double), GetType(GridCanvas), New FrameworkPropertyMetadata(100.0, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))
    Public Shared ReadOnly MarkerHeightUnitSizeProperty As DependencyProperty = DependencyProperty.Register("MarkerHeightUnitSize", GetType(Double), GetType(GridCanvas), New FrameworkPropertyMetadata(100.0, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf OnPropertyChangedCallBack)))

#End Region

#End Region

#Region "Properties"

#Region "Grid Properties"

    ''' <summary>
    ''' Master switch: when False, no grid tier is drawn in either direction, while marker lines
    ''' still depend only on ShowMarkerLines.
    ''' </summary>
    Public Property ShowGridLines() As Boolean
        Get
            Return GetValue(ShowGridLinesProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowGridLinesProperty, value)
        End Set
    End Property

    Public Property ShowMarkerLines() As Boolean
        Get
            Return GetValue(ShowMarkerLinesProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowMarkerLinesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Horizontal lines run across the width at fixed Y positions; vertical lines run from top to
    ''' bottom at fixed X positions.
    ''' </summary>
    Public Property ShowGridLinesHorizontal() As Boolean
        Get
            Return GetValue(ShowGridLinesHorizontalProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowGridLinesHorizontalProperty, value)
        End Set
    End Property

    Public Property ShowGridLinesVertical() As Boolean
        Get
            Return GetValue(ShowGridLinesVerticalProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowGridLinesVerticalProperty, value)
        End Set
    End Property

    Public Property ShowGridLinesUnit() As Boolean
        Get
            Return GetValue(ShowGridLinesUnitProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowGridLinesUnitProperty, value)
        End Set
    End Property

    Public Property UnitGridLinesBrush() As Brush
        Get
            Return CType(GetValue(UnitGridLinesBrushProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(UnitGridLinesBrushProperty, value)
        End Set
    End Property

    Public Property UnitGridLinesStrokeThickness() As Double
        Get
            Return GetValue(UnitGridLinesStrokeThicknessProperty)
        End Get
        Set(value As Double)
            SetValue(UnitGridLinesStrokeThicknessProperty, value)
        End Set
    End Property

    Public Property ShowGridLinesSecondary() As Boolean
        Get
            Return GetValue(ShowGridLinesSecondaryProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowGridLinesSecondaryProperty, value)
        End Set
    End Property

    Public Property SecondaryGridLinesBrush() As Brush
        Get
            Return CType(GetValue(SecondaryGridLinesBrushProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(SecondaryGridLinesBrushProperty, value)
        End Set
    End Property

    Public Property SecondaryGridLinesStrokeThickness() As Double
        Get
            Return GetValue(SecondaryGridLinesStrokeThicknessProperty)
        End Get
        Set(value As Double)
            SetValue(SecondaryGridLinesStrokeThicknessProperty, value)
        End Set
    End Property

    Public Property ShowGridLinesTertiary() As Boolean
        Get
            Return GetValue(ShowGridLinesTertiaryProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowGridLinesTertiaryProperty, value)
        End Set
    End Property

    Public Property TertiaryGridLinesBrush() As Brush
        Get
            Return CType(GetValue(TertiaryGridLinesBrushProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(TertiaryGridLinesBrushProperty, value)
        End Set
    End Property

    Public Property TertiaryGridLinesStrokeThickness() As Double
        Get
            Return GetValue(TertiaryGridLinesStrokeThicknessProperty)
        End Get
        Set(value As Double)
            SetValue(TertiaryGridLinesStrokeThicknessProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Stored as UInteger, so a negative spacing cannot be set.
    ''' </summary>
    Public Property UnitSize() As UInteger
        Get
            Return GetValue(UnitSizeProperty)
        End Get
        Set(value As UInteger)
            SetValue(UnitSizeProperty, value)
        End Set
    End Property

#End Region

#Region "Marker Properties"

    Public Property MarkerLinesBrush() As Brush
        Get
            Return CType(GetValue(MarkerLinesBrushProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(MarkerLinesBrushProperty, value)
        End Set
    End Property

    Public Property MarkerLinesStrokeThickness() As Double
        Get
            Return GetValue(MarkerLinesStrokeThicknessProperty)
        End Get
        Set(value As Double)
            SetValue(MarkerLinesStrokeThicknessProperty, value)
        End Set
    End Property

    Public Property MarkerLinesStrokeDashArray() As DoubleCollection
        Get
            Return CType(GetValue(MarkerLinesStrokeDashArrayProperty), DoubleCollection)
        End Get
        Set(value As DoubleCollection)
            SetValue(MarkerLinesStrokeDashArrayProperty, value)
        End Set
    End Property

    Public Property MarkerWidthUnitSize() As Double
        Get
            Return GetValue(MarkerWidthUnitSizeProperty)
        End Get
        Set(value As Double)
            SetValue(MarkerWidthUnitSizeProperty, value)
        End Set
    End Property

    Public Property MarkerHeightUnitSize() As Double
        Get
            Return GetValue(MarkerHeightUnitSizeProperty)
        End Get
        Set(value As Double)
            SetValue(MarkerHeightUnitSizeProperty, value)
        End Set
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Shared handler for every registered property: it casts the owner back to GridCanvas and
    ''' regenerates all lines, regardless of which property changed.
    ''' </summary>
    Private Shared Sub OnPropertyChangedCallBack(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        CType(d, GridCanvas).CreateGrid()
    End Sub

    ''' <summary>
    ''' Turns hit testing off by default for every GridCanvas, so the grid lines do not take mouse
    ''' input and clicks reach whatever lies beneath; an instance can still set it back to True.
    ''' </summary>
    Shared Sub New()
        UIElement.IsHitTestVisibleProperty.OverrideMetadata(GetType(GridCanvas), New FrameworkPropertyMetadata(False))
    End Sub

    ''' <summary>
    ''' A resize moves the centre and changes how many lines fit, so the grid is rebuilt after the
    ''' base handler runs.
    ''' </summary>
    Protected Overrides Sub OnRenderSizeChanged(ByVal sizeInfo As System.Windows.SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        CreateGrid()
    End Sub

    ''' <summary>
    ''' Positions go in as dictionary keys, so each position ends up with exactly one line, and each
    ''' later pass replaces the category of an earlier entry at the same key. Point equality is
    ''' exact, so a replacement happens only when the computed coordinates match. They do here
    ''' because every tier computes the centre minus an integer multiple of UnitSize.
    ''' </summary>
    Private Sub CreateGrid()
        ' Existing children are discarded on every rebuild, including any added from outside the
        ' class.
        Children.Clear()
        ' Before first layout, or when collapsed, the actual size is below one unit; the canvas is
        ' then left empty rather than holding degenerate lines.
        If System.Math.Abs(ActualHeight) < 1 OrElse System.Math.Abs(ActualWidth) < 1 Then Return
        ' Grid tiers are centred: the horizontal centre line sits at half the height and the
        ' vertical one at half the width. Horizontal keys use only Y and vertical keys only X,
        ' with the other coordinate always 0.
        Dim pointHorizontal As New Point(0, ActualHeight / 2)
        Dim pointVertical As New Point(ActualWidth / 2, 0)
        ' Each value is one of the category names Unit, Secondary, Tertiary or Marker, which the
        ' drawing loops below match again.
        Dim linesHorizontal As New Dictionary(Of Point, String)
        Dim linesVertical As New Dictionary(Of Point, String)

#Region "Horizontal Lines"

        ' UnitSize > 0 is required, because with zero the loop conditions below would never become
        ' false.
        If ShowGridLinesHorizontal AndAlso ShowGridLines AndAlso UnitSize > 0 Then
            ' The unit pass adds the centre line first, then pairs of lines above and below it.
            If ShowGridLinesUnit Then
                linesHorizontal.Add(pointHorizontal, "Unit")
                Dim i = 1
                ' Lines are added in symmetric pairs, and only while both fit strictly inside the
                ' canvas. Example: height 205 and UnitSize 10 put the centre at 102.5; i runs from
                ' 1 to 10 (92.5/112.5 down to 2.5/202.5), and i = 11 stops because 102.5 − 110 is
                ' negative, giving 21 unit lines.
                While ((ActualHeight / 2) - (i * UnitSize) > 0) AndAlso ((ActualHeight / 2) + (i * UnitSize) < ActualHeight)
                    linesHorizontal.Add(New Point(0, (ActualHeight / 2) - (i * UnitSize)), "Unit")
                    linesHorizontal.Add(New Point(0, (ActualHeight / 2) + (i * UnitSize)), "Unit")
                    i += 1
                End While
            End If
            ' The secondary pass overrides the centre line whether or not the unit pass created
            ' it.
            If ShowGridLinesSecondary Then
                If linesHorizontal.ContainsKey(pointHorizontal) Then
                    linesHorizontal(pointHorizontal) = "Secondary"
                Else
                    linesHorizontal.Add(pointHorizontal, "Secondary")
                End If
                Dim i = 1
                ' This pass covers every fifth unit position. With height 205 and UnitSize 10, i =
                ' 1 gives 52.5 and 152.5, i = 2 gives 2.5 and 202.5, and i = 3 stops.
                While ((ActualHeight / 2) - ((i * 5) * UnitSize) > 0) AndAlso ((ActualHeight / 2) + ((i * 5) * UnitSize) < ActualHeight)
                    Dim p1 As New Point(0, (ActualHeight / 2) - ((i * 5) * UnitSize))
                    Dim p2 As New Point(0, (ActualHeight / 2) + ((i * 5) * UnitSize))
                    ' Remove followed by Add replaces a unit entry at the same position; Add alone
                    ' would throw on a duplicate key.
                    If linesHorizontal.ContainsKey(p1) Then linesHorizontal.Remove(p1)
                    If linesHorizontal.ContainsKey(p2) Then linesHorizontal.Remove(p2)
                    linesHorizontal.Add(p1, "Secondary")
                    linesHorizontal.Add(p2, "Secondary")
                    i += 1
                End While
            End If
            ' The tertiary pass runs last, so it wins over both earlier tiers at the centre and at
            ' any shared positions.
            If ShowGridLinesTertiary Then
                If linesHorizontal.ContainsKey(pointHorizontal) Then
                    linesHorizontal(pointHorizontal) = "Tertiary"
                Else
                    linesHorizontal.Add(pointHorizontal, "Tertiary")
                End If
                Dim i = 1
                ' This pass covers every tenth unit position. With height 205 and UnitSize 10 only
                ' i = 1 fits, turning 2.5 and 202.5 from secondary into tertiary, while 52.5 and
                ' 152.5 stay secondary.
                While ((ActualHeight / 2) - ((i * 10) * UnitSize) > 0) AndAlso ((ActualHeight / 2) + ((i * 10) * UnitSize) < ActualHeight)
                    Dim p1 As New Point(0, (ActualHeight / 2) - ((i * 10) * UnitSize))
                    Dim p2 As New Point(0, (ActualHeight / 2) + ((i * 10) * UnitSize))
                    If linesHorizontal.ContainsKey(p1) Then linesHorizontal.Remove(p1)
                    If linesHorizontal.ContainsKey(p2) Then linesHorizontal.Remove(p2)
                    linesHorizontal.Add(p1, "Tertiary")
                    linesHorizontal.Add(p2, "Tertiary")
                    i += 1
                End While
            End If
        End If

#End Region

#Region "Vertical Lines"

        ' Vertical lines repeat the three horizontal passes with ActualWidth in place of
        ' ActualHeight and the coordinate on X, so the same override order applies.
        If ShowGridLinesVertical AndAlso ShowGridLines AndAlso UnitSize > 0 Then
            If ShowGridLinesUnit Then
                linesVertical.Add(pointVertical, "Unit")
                Dim i = 1
                While ((ActualWidth / 2) - (i * UnitSize) > 0) AndAlso ((ActualWidth / 2) + (i * UnitSize) < ActualWidth)
                    linesVertical.Add(New Point((ActualWidth / 2) - (i * UnitSize), 0), "Unit")
                    linesVertical.Add(New Point((ActualWidth / 2) + (i * UnitSize), 0), "Unit")
                    i += 1
                End While
            End If
            If ShowGridLinesSecondary Then
                If linesVertical.ContainsKey(pointVertical) Then
                    linesVertical(pointVertical) = "Secondary"
                Else
                    linesVertical.Add(pointVertical, "Secondary")
                End If
                Dim i = 1
                While ((ActualWidth / 2) - ((i * 5) * UnitSize) > 0) AndAlso ((ActualWidth / 2) + ((i * 5) * UnitSize) < ActualWidth)
                    Dim p1 As New Point((ActualWidth / 2) - ((i * 5) * UnitSize), 0)
                    Dim p2 As New Point((ActualWidth / 2) + ((i * 5) * UnitSize), 0)
                    If linesVertical.ContainsKey(p1) Then linesVertical.Remove(p1)
                    If linesVertical.ContainsKey(p2) Then linesVertical.Remove(p2)
                    linesVertical.Add(p1, "Secondary")
                    linesVertical.Add(p2, "Secondary")
                    i += 1
                End While
            End If
            If ShowGridLinesTertiary Then
                If linesVertical.ContainsKey(pointVertical) Then
                    linesVertical(pointVertical) = "Tertiary"
                Else
                    linesVertical.Add(pointVertical, "Tertiary")
                End If
                Dim i = 1
                While ((ActualWidth / 2) - ((i * 10) * UnitSize) > 0) AndAlso ((ActualWidth / 2) + ((i * 10) * UnitSize) < ActualWidth)
                    Dim p1 As New Point((ActualWidth / 2) - ((i * 10) * UnitSize), 0)
                    Dim p2 As New Point((ActualWidth / 2) + ((i * 10) * UnitSize), 0)
                    If linesVertical.ContainsKey(p1) Then linesVertical.Remove(p1)
                    If linesVertical.ContainsKey(p2) Then linesVertical.Remove(p2)
                    linesVertical.Add(p1, "Tertiary")
                    linesVertical.Add(p2, "Tertiary")
                    i += 1
                End While
            End If
        End If

#End Region

#Region "Markers"

        ' The marker pass runs after all grid tiers, so a marker replaces any grid line at the
        ' same coordinate.
        If ShowMarkerLines Then
            Dim i = 1
            ' Markers start one spacing below the top edge, not at 0, and stop before reaching the
            ' height; the > 0 test ends the loop at once when the spacing is zero or negative.
            ' Example: height 205 and spacing 100 give markers at 100 and 200 only, and neither
            ' coincides with the grid positions 2.5, 52.5, 102.5 and so on.
            While ((i * MarkerHeightUnitSize) > 0 AndAlso (i * MarkerHeightUnitSize) < ActualHeight)
                Dim p As New Point(0, (i * MarkerHeightUnitSize))
                If linesHorizontal.ContainsKey(p) Then linesHorizontal.Remove(p)
                linesHorizontal.Add(p, "Marker")
                i += 1
            End While

            i = 1
            ' The same scheme runs along the width, measured from the left edge.
            While ((i * MarkerWidthUnitSize) > 0 AndAlso (i * MarkerWidthUnitSize) < ActualWidth)
                Dim p As New Point((i * MarkerWidthUnitSize), 0)
                If linesVertical.ContainsKey(p) Then linesVertical.Remove(p)
                linesVertical.Add(p, "Marker")
                i += 1
            End While
        End If

#End Region

        ' Each horizontal entry becomes a Line spanning the full width at its Y. The z-index keeps
        ' higher tiers on top of lower ones where they cross, independent of dictionary order;
        ' markers share the tertiary layer.
        For Each linez As KeyValuePair(Of Point, String) In linesHorizontal
            Dim line As New Line With {.X1 = 0, .X2 = ActualWidth, .Y1 = linez.Key.Y, .Y2 = linez.Key.Y}
            If linez.Value = "Unit" Then
                line.Stroke = UnitGridLinesBrush
                line.StrokeThickness = UnitGridLinesStrokeThickness
                Canvas.SetZIndex(line, 0)
            ElseIf linez.Value = "Secondary" Then
                line.Stroke = SecondaryGridLinesBrush
                line.StrokeThickness = SecondaryGridLinesStrokeThickness
                Canvas.SetZIndex(line, 1)
            ElseIf linez.Value = "Tertiary" Then
                line.Stroke = TertiaryGridLinesBrush
                line.StrokeThickness = TertiaryGridLinesStrokeThickness
                Canvas.SetZIndex(line, 2)
            ElseIf linez.Value = "Marker" Then
                line.Stroke = MarkerLinesBrush
                line.StrokeThickness = MarkerLinesStrokeThickness
                ' Only markers receive a dash pattern.
                line.StrokeDashArray = MarkerLinesStrokeDashArray
                Canvas.SetZIndex(line, 2)
            End If
            Children.Add(line)
        Next

        ' Vertical entries become full-height lines at their X, styled by the same category rules
        ' as the horizontal ones.
        For Each linez As KeyValuePair(Of Point, String) In linesVertical
            Dim line As New Line With {.X1 = linez.Key.X, .X2 = linez.Key.X, .Y1 = 0, .Y2 = ActualHeight}
            If linez.Value = "Unit" Then
                line.Stroke = UnitGridLinesBrush
                line.StrokeThickness = UnitGridLinesStrokeThickness
                Canvas.SetZIndex(line, 0)
            ElseIf linez.Value = "Secondary" Then
                line.Stroke = SecondaryGridLinesBrush
                line.StrokeThickness = SecondaryGridLinesStrokeThickness
                Canvas.SetZIndex(line, 1)
            ElseIf linez.Value = "Tertiary" Then
                line.Stroke = TertiaryGridLinesBrush
                line.StrokeThickness = TertiaryGridLinesStrokeThickness
                Canvas.SetZIndex(line, 2)
            ElseIf linez.Value = "Marker" Then
                line.Stroke = MarkerLinesBrush
                line.StrokeThickness = MarkerLinesStrokeThickness
                line.StrokeDashArray = MarkerLinesStrokeDashArray
                Canvas.SetZIndex(line, 2)
            End If
            Children.Add(line)
        Next
    End Sub

End Class
End Namespace
