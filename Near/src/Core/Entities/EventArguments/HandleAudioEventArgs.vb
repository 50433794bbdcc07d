' Data for an audio cue about a system's intel: the intel item, the system state change that
' triggered it and an unsigned level value, all fixed at construction. Unlike the other argument
' types here, it does not derive from EventArgs.
Imports Near.Core.Entities.IntelEntities

Namespace Core.Entities.EventArguments
    Public Class HandleAudioEventArgs

        Private ReadOnly _intelligence As SystemIntel
        Public ReadOnly Property Intelligence As SystemIntel
            Get
                Return _intelligence
            End Get
        End Property

        Private ReadOnly _stateChange As Enums.SystemStates
        Public ReadOnly Property StateChange As Enums.SystemStates
            Get
                Return _stateChange
            End Get
        End Property

        Private ReadOnly _isoLevel As UInteger
        Public ReadOnly Property IsoLevel As UInteger
            Get
                Return _isoLevel
            End Get
        End Property

        Public Sub New(intel As SystemIntel, stateChange As Enums.SystemStates, iso As UInteger)
            _intelligence = intel
            _stateChange = stateChange
            _isoLevel = iso
        End Sub
    End Class
End Namespace
