' Button subclass whose constructor only calls the base; it adds no behavior.
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
Public Class PlusButton
    Inherits Button

    Public Sub New()
        MyBase.New()
    End Sub

End Class
End Namespace
