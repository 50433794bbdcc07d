Imports Near.Core.Entities.IntelEntities

Namespace Core.Entities.EventArguments

    ''' <summary>
    ''' Holds the same three values as HandleAudioEventArgs. The constructor's stateChange argument
    ''' is stored as State.
    ''' </summary>
    Public Class NewIntelRenderedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Stored exactly as given; Nothing is not rejected, so handlers reading Intelligence may
        ''' receive it.
        ''' </summary>
        Private ReadOnly _intelligence As SystemIntel
        Public ReadOnly Property Intelligence As SystemIntel
            Get
                Return _intelligence
            End Get
        End Property

        ''' <summary>
        ''' Holds the stateChange argument unchanged; no comparison with any earlier state happens
        ''' in this class.
        ''' </summary>
        Private ReadOnly _state As Enums.SystemStates
        Public ReadOnly Property State As Enums.SystemStates
            Get
                Return _state
            End Get
        End Property

        ''' <summary>
        ''' UInteger, so the level is zero or more; no upper bound is enforced here.
        ''' </summary>
        Private ReadOnly _isoLevel As UInteger
        Public ReadOnly Property IsoLevel As UInteger
            Get
                Return _isoLevel
            End Get
        End Property

        ''' <summary>
        ''' Parameters map in order to Intelligence, State and IsoLevel, and none are validated.
        ''' </summary>
        Public Sub New(intel As SystemIntel, stateChange As Enums.SystemStates, iso As UInteger)
            _intelligence = intel
            _state = stateChange
            _isoLevel = iso
        End Sub
    End Class

End Namespace
