' Carries the previous and new positions of a point for a change notification; both are fixed at
' construction and exposed read-only.
Imports System.Windows

Namespace Controls.EventArguments

Public Class TargetPointChangedEventArgs
    Inherits EventArgs

    Private ReadOnly _oldValue As Point
    Public ReadOnly Property OldValue As Point
        Get
           Return _oldValue
        End Get
    End Property

    Private ReadOnly _newValue As Point
    Public ReadOnly Property NewValue As Point
        Get
           Return _newValue
        End Get
    End Property

    Public Sub New(oldPoint As Point, newPoint As Point)
       _oldValue = oldPoint
       _newValue = newPoint
    End Sub
End Class
End Namespace
