Namespace Controls
    ''' <summary>
    ''' Scales that make content of one size fit into or fill a viewport of another.
    ''' </summary>
    Public NotInheritable Class ViewportHelper

        ''' <summary>
        ''' The largest scale at which the whole content is visible in the viewport.
        ''' </summary>
        Public Shared Function ScaleToFitScreen(viewportWidth As Double, viewportHeight As Double, contentWidth As Double, contentHeight As Double) As Double
            Return System.Math.Min(viewportWidth / contentWidth, viewportHeight / contentHeight)
        End Function

        ''' <summary>
        ''' The smallest scale at which the content covers the whole viewport.
        ''' </summary>
        Public Shared Function ScaleToFillScreen(viewportWidth As Double, viewportHeight As Double, contentWidth As Double, contentHeight As Double) As Double
            Return System.Math.Max(viewportWidth / contentWidth, viewportHeight / contentHeight)
        End Function

    End Class
End Namespace
