' Event data for a ship intel update: the enemy characters, the ships seen and the time the intel
' was recorded, all set once in the constructor.
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities

Namespace Core.Entities.EventArguments
    Public Class ReceivedShipUpdateEventArgs
        Inherits EventArgs

        Private ReadOnly _enemies As List(Of NigsCharacter)
        ''' <summary>
        ''' Both lists are exposed as read-only views of the lists the caller passed in, not copies,
        ''' so any later changes the caller makes show through to handlers.
        ''' </summary>
        Public ReadOnly Property Enemies As IReadOnlyList(Of NigsCharacter)
            Get
                Return _enemies
            End Get
        End Property

        Private ReadOnly _ships As List(Of IntelShip)
        Public ReadOnly Property Ships As IReadOnlyList(Of IntelShip)
            Get
                Return _ships
            End Get
        End Property

        Private ReadOnly _intelTimeStamp As Date
        Public ReadOnly Property IntelTimeStamp As Date
            Get
                Return _intelTimeStamp
            End Get
        End Property


        Public Sub New(enemies As List(Of NigsCharacter), ships As List(Of IntelShip), time As Date)
            _enemies = enemies
            _ships = ships
            _intelTimeStamp = time
        End Sub
    End Class
End Namespace
