' Event data for a system state transition: the previous and current state, plus the lists of
' states added and removed by the change.
Namespace Core.Entities.EventArguments
    Public Class SystemStateChangedEventArgs
        Inherits EventArgs

        Private ReadOnly _previousState As Enums.SystemStates
        Public ReadOnly Property PreviousState As Enums.SystemStates
            Get
                Return _previousState
            End Get

        End Property

        Private ReadOnly _currentState As Enums.SystemStates
        Public ReadOnly Property CurrentState As Enums.SystemStates
            Get
                Return _currentState
            End Get

        End Property

        Private ReadOnly _addedStates As List(Of Enums.SystemStates)
        Private ReadOnly _removedStates As List(Of Enums.SystemStates)
        ''' <summary>
        ''' These are read-only interfaces over the very lists passed to the constructor, so changes
        ''' the sender makes to them afterwards are visible to handlers.
        ''' </summary>
        Public ReadOnly Property AddedStates As IReadOnlyList(Of Enums.SystemStates)
            Get
                Return _addedStates
            End Get
        End Property

        Public ReadOnly Property RemovedStates As IReadOnlyList(Of Enums.SystemStates)
            Get
                Return _removedStates
            End Get
        End Property

        ''' <summary>
        ''' The added and removed lists come first and the previous and current states last, which
        ''' is the reverse of the order the properties are declared in.
        ''' </summary>
        Public Sub New(added As List(Of Enums.SystemStates), removed As List(Of Enums.SystemStates), prev As Enums.SystemStates, cur As Enums.SystemStates)
            _addedStates = added
            _removedStates = removed
            _previousState = prev
            _currentState = cur
        End Sub
    End Class
End Namespace
