' Holds one monitor's size, full area and work area, and answers where a screen point falls
' relative to them. The containment tests and the quadrant test read only MonitorArea and
' WorkArea, so those rects must be set first. Width and Height are used only in the display text.
Imports System.Windows
Imports Talmedor.Display.Enums

Namespace Display
    <Serializable()>
    Public Class MonitorInfo
        Public Property IsPrimary As Boolean
        Public Property Height As Integer
        Public Property Width As Integer
        Public Property MonitorArea As Rect
        Public Property WorkArea As Rect
        Public Property DeviceName As String

        Public Overrides Function ToString() As String
            Return $"{DeviceName}: {Width} x {Height}"
        End Function

        ''' <summary>
        ''' All four edges are inclusive, so a point lying exactly on the work area's right or
        ''' bottom edge counts as inside.
        ''' </summary>
        Public Function IsLocationInsideWorkArea(loc As Point) As Boolean
            Return If(loc.X >= WorkArea.TopLeft.X AndAlso
                   loc.Y >= WorkArea.TopLeft.Y AndAlso
                   loc.X <= WorkArea.BottomRight.X AndAlso
                   loc.Y <= WorkArea.BottomRight.Y, True, False)
        End Function

        Public Function IsLocationInsideMonitorArea(loc As Point) As Boolean
            Return If(loc.X >= MonitorArea.TopLeft.X AndAlso
                   loc.Y >= MonitorArea.TopLeft.Y AndAlso
                   loc.X <= MonitorArea.BottomRight.X AndAlso
                   loc.Y <= MonitorArea.BottomRight.Y, True, False)
        End Function

        ''' <summary>
        ''' Screen Y grows downward, so Q2 is top-left, Q1 top-right, Q3 bottom-left and Q4
        ''' bottom-right. Edges are inclusive and the tests run in the order Q2, Q3, Q1, Q4, so a
        ''' point on a midline goes to the first match. On a 1920 x 1080 area at (0,0), (960, 540)
        ''' returns Q2 and (1500, 200) returns Q1.
        ''' </summary>
        Public Function PointInQuadrant(screenPoint As Point) As QuadrantPosition
            If screenPoint.X >= Me.MonitorArea.TopLeft.X AndAlso
           screenPoint.X <= Me.MonitorArea.TopLeft.X + (Me.MonitorArea.Width / 2) AndAlso
           screenPoint.Y >= Me.MonitorArea.TopLeft.Y AndAlso
           screenPoint.Y <= Me.MonitorArea.TopLeft.Y + (Me.MonitorArea.Height / 2) Then Return QuadrantPosition.Q2

            If screenPoint.X >= Me.MonitorArea.TopLeft.X AndAlso
           screenPoint.X <= Me.MonitorArea.TopLeft.X + (Me.MonitorArea.Width / 2) AndAlso
           screenPoint.Y >= Me.MonitorArea.TopLeft.Y + (Me.MonitorArea.Height / 2) AndAlso
           screenPoint.Y <= Me.MonitorArea.BottomLeft.Y Then Return QuadrantPosition.Q3

            If screenPoint.X >= Me.MonitorArea.TopLeft.X + (Me.MonitorArea.Width / 2) AndAlso
           screenPoint.X <= Me.MonitorArea.TopRight.X AndAlso
           screenPoint.Y >= Me.MonitorArea.TopLeft.Y AndAlso
           screenPoint.Y <= Me.MonitorArea.TopLeft.Y + (Me.MonitorArea.Height / 2) Then Return QuadrantPosition.Q1

            If screenPoint.X >= Me.MonitorArea.TopLeft.X + (Me.MonitorArea.Width / 2) AndAlso
           screenPoint.X <= Me.MonitorArea.TopRight.X AndAlso
           screenPoint.Y >= Me.MonitorArea.TopLeft.Y + (Me.MonitorArea.Height / 2) AndAlso
           screenPoint.Y <= Me.MonitorArea.BottomLeft.Y Then Return QuadrantPosition.Q4

            ' Reached when the point lies outside MonitorArea on any side.
            Return QuadrantPosition.Unknown
        End Function

    End Class

End Namespace
