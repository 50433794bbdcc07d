Imports System.Windows
Imports Talmedor.Controls.Enums

Namespace Controls.ControlHelpers.WorkSpaceHelpers
''' <summary>
''' A rectangle around the workspace content and the side(s) it lies on.
''' </summary>
Public Class ExpansionArea
    Public Sub New(ByVal area As Rect, ByVal location As ExpansionAreas)
        _area = area
        _areaLocation = location
    End Sub

    Public ReadOnly Property Area As Rect
        Get
            Return _area
        End Get
    End Property

    Public ReadOnly Property AreaLocation As ExpansionAreas
        Get
            Return _areaLocation
        End Get
    End Property

    Private ReadOnly _area As Rect
    Private ReadOnly _areaLocation As ExpansionAreas
End Class
End Namespace
