' TabControl subclass that adds nothing beyond calling the base constructor.
Imports System.Windows.Controls

Namespace Controls
    Public Class ThemedTabControl
        Inherits TabControl

        Public Sub New()
            MyBase.New()
        End Sub
    End Class
End Namespace
