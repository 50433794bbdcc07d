' Serializable snapshot of a window's maximized state, visibility and size, plus its relative and
' screen locations.
Imports System.Windows

Namespace Display
    <Serializable()>
    Public Class WindowStateInfo
        Public Property Maximized As Boolean
        Public Property Visibility As Visibility
        Public Property RelativeLocation As Point
        Public Property ScreenLocation As Point
        Public Property Size As Size
    End Class

End Namespace
