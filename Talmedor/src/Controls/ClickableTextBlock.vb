' Declares a Button subclass that adds nothing to Button itself.
Imports System.Windows.Controls

Namespace Controls
    Public Class ClickableTextBlock
        Inherits Button

        Public Sub New()

        End Sub
    End Class
End Namespace
