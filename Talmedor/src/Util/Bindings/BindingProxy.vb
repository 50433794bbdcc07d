Namespace Util.Bindings

    ''' <summary>
    ''' Binding proxy for object types that do not inherit from DependencyObject.
    ''' </summary>
    ''' <remarks>used to bind the listview DataContext inside a style using DynamicResource</remarks>
    Public Class BindingProxy
        Inherits BindingProxyBase(Of Object)

        ''' <summary>
        ''' Freezable requires each concrete subclass to return a new instance of its own type here.
        ''' </summary>
        Protected Overrides Function CreateInstanceCore() As Windows.Freezable
            Return New BindingProxy()
        End Function
    End Class

End Namespace
