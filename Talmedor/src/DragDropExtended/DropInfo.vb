' Holds an immutable record of one drop: the target it landed on, the element the drag started
' from, that element's data context and the dragged content. All four are fixed by the constructor
' and exposed through read-only properties.
Imports System.Windows

Namespace DragDropExtended
''' <summary>
''' Represents a Class that hold's Drag and Drop informations
''' </summary>
Public Class DropInfo

#Region " Private Fields "
    Private ReadOnly _target As DropTarget
    Private ReadOnly _dragSource As UIElement
    Private ReadOnly _dragSourceDataContext As Object
    Private ReadOnly _dragContent As Object
#End Region


#Region " Public Properties "
    Public ReadOnly Property Target As DropTarget
        Get
            Return Me._target
        End Get
    End Property

    Public ReadOnly Property DragSource As UIElement
        Get
            Return Me._dragSource
        End Get
    End Property

    Public ReadOnly Property DragSourceDataContext As Object
        Get
            Return Me._dragSourceDataContext
        End Get
    End Property

    Public ReadOnly Property DragContent As Object
        Get
            Return Me._dragContent
        End Get
    End Property
#End Region


#Region " ctor "
    ''' <summary>
    ''' Stores the four arguments as given, with no checks, so any of them may be Nothing.
    ''' </summary>
    Public Sub New(ByVal t As DropTarget, ByVal s As UIElement, ByVal dc As Object, ByVal dragContent As Object)
        Me._target = t
        Me._dragSource = s
        Me._dragSourceDataContext = dc
        Me._dragContent = dragContent
    End Sub

#End Region

End Class

End Namespace
