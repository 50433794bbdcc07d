' Describes a system on the tactical map: the base item holds id, name, position and connections,
' and this class adds TacticalSystemSettings, whose Width and Height appear in ToString.
Imports System.Windows
Imports Talmedor.Functions
Imports Talmedor.Controls
Imports Talmedor.Controls.ControlHelpers.WorkSpaceHelpers


Namespace Models.TacticalMap
    Public Class TacticalSystemData
        Inherits TacticalMapItemDataBase


#Region "Fields"

        Private _settings As TacticalSystemSettings
        Public Property Settings As TacticalSystemSettings
            Set(value As TacticalSystemSettings)
                SetProperty(_settings, value, "Settings")
            End Set
            Get
                Return _settings
            End Get
        End Property


#End Region


#Region "Constructors"

        Public Sub New()
        End Sub

        Public Sub New(id As Long, n As String, x As Double, y As Double, connections As List(Of ItemConnection), tsSettings As TacticalSystemSettings)
            MyBase.New(id, n, x, y, connections)
            _settings = tsSettings
        End Sub

#End Region


#Region "Methods"

        ''' <summary>
        ''' The closest point is simply the stored x and y, without using the settings' size.
        ''' </summary>
        Public Overrides Function GetPointClosestToOrigin() As Point
            Return New Point(_x, _y)
        End Function

        Public Overrides Function ToString() As String
            ' Values are rounded to two places, so x = 3.14159 prints as 3.14. Settings must be
            ' set first, because the parameterless constructor leaves it Nothing.
            Return String.Format("{0} - {1}: ({2}, {3}) - {4} x {5}", _id, _itemName, Math.Round(_x, 2), Math.Round(_y, 2), Math.Round(_settings.Width, 2), Math.Round(_settings.Height, 2))
        End Function

#End Region

    End Class
End Namespace
