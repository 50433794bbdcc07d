Imports System.Collections.Specialized

Namespace Core.Entities.EventArguments
    ''' <summary>
    ''' Reports a change affecting a single listener, tagged with a standard
    ''' NotifyCollectionChangedAction.
    ''' </summary>
    Public Class ListenerCollectionChangedEventArgs
        Inherits EventArgs


        ''' <summary>
        ''' Set only in the constructor, so the action reported to handlers cannot change after the
        ''' event is raised; any NotifyCollectionChangedAction value passed in is kept as given.
        ''' </summary>
        Private ReadOnly _action As NotifyCollectionChangedAction
        Public ReadOnly Property Action As NotifyCollectionChangedAction
            Get
                Return _action
            End Get


        End Property


        ''' <summary>
        ''' Kept exactly as passed; Nothing is not rejected here.
        ''' </summary>
        Private ReadOnly _listener As Listener
        Public ReadOnly Property Listener As Listener
            Get
                Return _listener
            End Get

        End Property

        ''' <summary>
        ''' a becomes Action and l becomes Listener; both backing fields are ReadOnly, so neither
        ''' can be reassigned afterwards.
        ''' </summary>
        Public Sub New(a As NotifyCollectionChangedAction, l As Listener)
            _action = a
            _listener = l
        End Sub
    End Class
End Namespace
