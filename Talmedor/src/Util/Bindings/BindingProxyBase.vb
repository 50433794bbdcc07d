Imports System.Windows

Namespace Util.Bindings

    ''' <summary>
    ''' Generic binding proxy for object types that do not inherit from DependencyObject.
    ''' </summary>
    ''' <remarks>used to bind the listview DataContext inside a style using DynamicResource</remarks>
    Public MustInherit Class BindingProxyBase(Of T)
        Inherits Freezable

        Protected MustOverride Overrides Function CreateInstanceCore() As Freezable

        ''' <summary>
        ''' Registered once per closed generic type, so each concrete proxy gets its own Data
        ''' property typed as T, defaulting to Nothing.
        ''' </summary>
        Public Shared ReadOnly DataProperty As DependencyProperty = _
            DependencyProperty.Register("Data", GetType(T), GetType(BindingProxyBase(Of T)), _
                                        New PropertyMetadata(Nothing))

        Public Property Data() As T
            Get
                Return GetValue(DataProperty)
            End Get
            Set(value As T)
                SetValue(DataProperty, value)
            End Set
        End Property

    End Class

End Namespace
