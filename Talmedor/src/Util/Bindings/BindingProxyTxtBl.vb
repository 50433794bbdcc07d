Imports System.Windows.Controls

Namespace Util.Bindings

    ''' <summary>
    ''' Binding proxy to bind the text of the Footer TextBlock control in the TextBox style to TextBox properties. Classic binding to TextBox.field is not possible
    ''' inside the style, because it has no controlTemplate.
    ''' </summary>
    ''' <remarks>uses designes as binding-proxy resource in MainWindow.Xaml</remarks>
    Public Class BindingProxyTxtBl
        Inherits BindingProxyBase(Of TextBlock)

        ''' <summary>
        ''' Returns its own type so Freezable copies stay BindingProxyTxtBl with Data typed as
        ''' TextBlock.
        ''' </summary>
        Protected Overrides Function CreateInstanceCore() As Windows.Freezable
            Return New BindingProxyTxtBl()
        End Function
    End Class
End Namespace
