' Variant of RelayCommand that hands the command parameter through as Object, so the cast to T
' cannot fail.
Namespace Util.Commands

    Public Class VoidRelayCommand
        Inherits RelayCommand(Of Object)

        Public Sub New(execute As Action(Of Object))
            MyBase.New(execute)
        End Sub

        Public Sub New(execute As Action(Of Object), canExecute As Predicate(Of Object))
            MyBase.New(execute, canExecute)
        End Sub
    End Class

End Namespace
