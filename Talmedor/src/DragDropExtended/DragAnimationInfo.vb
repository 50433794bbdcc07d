Imports System.Windows
Imports Talmedor.DragDropExtended.Enums

Namespace DragDropExtended
''' <summary>
''' What the drag animation command is given: the dragged element, the drop targets and the phase of the drag.
''' </summary>
Public Class DragAnimationInfo

    Public ReadOnly Property Source As UIElement

    Public ReadOnly Property Targets As DropTargetCollection

    Public ReadOnly Property Phase As DragPhases

    Public Sub New(source As UIElement, targets As DropTargetCollection, phase As DragPhases)
        Me.Source = source
        Me.Targets = targets
        Me.Phase = phase
    End Sub

End Class
End Namespace
