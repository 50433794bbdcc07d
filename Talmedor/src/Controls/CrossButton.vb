' Declares a Button subclass that adds no behavior of its own.
Imports System.Windows.Controls

Namespace Controls
    Public Class CrossButton
        Inherits Button

        Public Sub New()

        End Sub
    End Class
End Namespace
