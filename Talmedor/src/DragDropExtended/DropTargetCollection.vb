' Holds DropTargets in insertion order; as a plain Collection it accepts duplicates and Nothing
' entries.
Imports System.Collections.ObjectModel

Namespace DragDropExtended
''' <summary>
''' Collection of DropTargets
''' </summary>
Public Class DropTargetCollection
    Inherits Collection(Of DropTarget)

#Region " ctor "
    Public Sub New()
        MyBase.New
    End Sub
#End Region

End Class

End Namespace
