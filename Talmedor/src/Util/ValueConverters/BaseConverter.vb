Imports System.Windows.Markup

Namespace Util.ValueConverters
    ''' <summary>
    ''' Base of the value converters: lets XAML use a converter inline as a markup extension.
    ''' </summary>
    Public MustInherit Class BaseConverter
        Inherits MarkupExtension

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Me
        End Function
    End Class
End Namespace
