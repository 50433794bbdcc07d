Namespace Core.Entities.IntelEntities
''' <summary>
''' Pairs a victim name with a ship name; the constructor stores both arguments unchanged and
''' unchecked.
''' </summary>
Public Class IntelKillMail
    Public Property VictimName As String
    Public Property ShipName As String

    Public Sub New(vName As String, sName As String)
        VictimName = vName
        ShipName = sName
    End Sub

    ''' <summary>
    ''' A Nothing name prints as empty text.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Formats as "victim - ship".
        Return String.Format("{0} - {1}", VictimName, ShipName)
    End Function
End Class
End Namespace
