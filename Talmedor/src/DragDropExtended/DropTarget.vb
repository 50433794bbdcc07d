' Describes one place that accepts drops: the element to highlight, the drag method, the command
' to run on drop and an optional data context for that command. Deriving from DependencyObject
' lets each value be bound or set in XAML, and the typed properties only forward to the registered
' dependency properties.
Imports System.Windows

Namespace DragDropExtended
''' <summary>
''' Represents the Target to Drop
''' </summary>
Public Class DropTarget
    Inherits DependencyObject

#Region " DependencyProperty's "
    ''' <summary>
    ''' The Control will be High Lighted
    ''' </summary>
    Public Shared ReadOnly TargetProperty As DependencyProperty = _
        DependencyProperty.Register("Target", GetType(UIElement), GetType(DropTarget), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Return/Set value of DragMethod Enum
    ''' </summary>
    Public Shared ReadOnly DragMethodProperty As DependencyProperty = _
        DependencyProperty.Register("DragMethod", GetType(Enums.DragMethods), GetType(DropTarget), New PropertyMetadata(Enums.DragMethods.None))
    ''' <summary>
    ''' When Drop Occures, DropCommand will Executes
    ''' </summary>
    Public Shared ReadOnly DropCommandProperty As DependencyProperty = _
        DependencyProperty.Register("DropCommand", GetType(System.Windows.Input.ICommand), GetType(DropTarget), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' You can pass in the Target DataContext,
    ''' if it not assigned targets dataContext can pass automatical through DragEventArgs
    ''' </summary>
    Public Shared ReadOnly TargetDataContextProperty As DependencyProperty = _
        DependencyProperty.Register("TargetDataContext", GetType(Object), GetType(DropTarget), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Defaults to Nothing; the getter's cast holds because the property is registered with type
    ''' UIElement, so WPF rejects other values when they are set.
    ''' </summary>
    Public Property Target As UIElement
        Get
            Return CType(Me.GetValue(TargetProperty), UIElement)
        End Get
        Set(ByVal value As UIElement)
            Me.SetValue(TargetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to DragMethods.None when neither a constructor nor a binding sets it.
    ''' </summary>
    Public Property DragMethod As Enums.DragMethods
        Get
            Return CType(Me.GetValue(DragMethodProperty), Enums.DragMethods)
        End Get
        Set(ByVal value As Enums.DragMethods)
            Me.SetValue(DragMethodProperty, value)
        End Set
    End Property

    Public Property DropCommand As System.Windows.Input.ICommand
        Get
            Return CType(Me.GetValue(DropCommandProperty), System.Windows.Input.ICommand)
        End Get
        Set(ByVal value As System.Windows.Input.ICommand)
            Me.SetValue(DropCommandProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Nothing; it is typed as Object, so any value, such as a view model, is accepted.
    ''' </summary>
    Public Property TargetDataContext As Object
        Get
            Return CType(Me.GetValue(TargetDataContextProperty), Object)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(TargetDataContextProperty, value)
        End Set
    End Property
#End Region

#Region " ctors "
    ''' <summary>
    ''' Needed for creation from XAML, where values arrive later through property setters or
    ''' bindings.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Sets local values for all four properties, and local values outrank style values. Omitting
    ''' tdc and dm still writes Nothing and None as local values instead of leaving them unset.
    ''' </summary>
    Public Sub New(ByVal t As UIElement, ByVal dc As System.Windows.Input.ICommand, Optional ByVal tdc As Object = Nothing, Optional ByVal dm As Enums.DragMethods = Enums.DragMethods.None)
        MyBase.New

        Me.Target = t
        Me.DropCommand = dc
        Me.TargetDataContext = tdc
        Me.DragMethod = dm
    End Sub
#End Region

End Class

End Namespace
