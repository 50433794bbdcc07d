Imports Talmedor.Collections.Enums

Namespace Collections
    ''' <summary>
    ''' The node an Euler tour is at and the moment of the visit.
    ''' </summary>
    Public Class EulerTourActionArgs(Of E)

        Public ReadOnly Property Node As TreeNode(Of E)

        Public ReadOnly Property State As EulerTourStates

        Public Sub New(node As TreeNode(Of E), state As EulerTourStates)
            Me.Node = node
            Me.State = state
        End Sub

    End Class
End Namespace
