' Event data carrying the new radar jump radius as an unsigned count, so a negative radius cannot
' be expressed.
Namespace Core.Entities.EventArguments
    Public Class RadarJumpRadiusChangedEventArgs
        Inherits EventArgs

        Private ReadOnly _newJumpRadius As UInteger
        Public ReadOnly Property NewJumpRadius As UInteger
            Get
                Return _newJumpRadius
            End Get

        End Property

        Public Sub New(newRadius As UInteger)
            _newJumpRadius = newRadius
        End Sub
    End Class
End Namespace
