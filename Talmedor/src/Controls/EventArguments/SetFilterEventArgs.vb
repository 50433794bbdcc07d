' Carries a filter string as the payload of a routed event; the value is fixed when the arguments
' are constructed.
Namespace Controls.EventArguments

Public Class SetFilterEventArgs
    Inherits System.Windows.RoutedEventArgs

    Private ReadOnly _inclusiveFilter As String
    Public ReadOnly Property InclusiveFilter As String
        Get
           Return _inclusiveFilter
        End Get
    End Property

    Public Sub New(incFilter As String)
       _inclusiveFilter = incFilter
    End Sub
End Class
End Namespace
