Imports System.Windows.Controls

Namespace Controls
    ''' <summary>
    ''' The button in a window's title bar that closes it; its look comes from DefaultCloseButton.xaml.
    ''' </summary>
    Public Class CloseButton
        Inherits Button

        ''' <summary>
        ''' Empty constructor. All behaviour and defaults come from Button.
        ''' </summary>
        Public Sub New()

        End Sub
    End Class
End Namespace
