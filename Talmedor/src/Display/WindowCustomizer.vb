' Two attached Boolean properties, CanMaximize and CanMinimize, each pass their value to
' WindowHelper once the target Window is loaded. A change on a loaded window is applied at once. A
' change before loading is deferred to a one-shot Loaded handler that reads the property's value
' at that time. Changes on objects that are not a Window are ignored.
Imports System.Windows

Namespace Display
Public Class WindowCustomizer

#Region "CanMaximize"

    '''<summary>
    '''Enable or disable Maximize button
    '''</summary>
    Public Shared CanMaximizeProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("CanMaximize", GetType(Boolean),
        GetType(Window), New PropertyMetadata(True, AddressOf OnCanMaximizeChanged))

    ''' <summary>
    ''' The default is True, and WPF runs the change callback only when the effective value changes,
    ''' so setting True on a fresh window never reaches WindowHelper; only False, or a later switch
    ''' back to True, does.
    ''' </summary>
    Public Shared Sub SetCanMaximize(d As DependencyObject, value As Boolean)
        d.SetValue(CanMaximizeProperty, value)
    End Sub

    Public Shared Function GetCanMaximize(d As DependencyObject) As Boolean
        Return CBool(d.GetValue(CanMaximizeProperty))
    End Function

    Private Shared Sub OnCanMaximizeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim wnd As Window = TryCast(d, Window)
        If wnd IsNot Nothing Then
            ' Before loading, e.NewValue is not used; the Loaded handler reads GetCanMaximize
            ' instead, so the last value set before loading is the one applied.
            If Not wnd.IsLoaded Then
                AddHandler wnd.Loaded, AddressOf CanMaximizeWindowLoadedHandler
            Else
                If CBool(e.NewValue) Then
                    WindowHelper.EnableMaximize(wnd)
                Else
                    WindowHelper.DisableMaximize(wnd)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on the first Loaded event after a pre-load change and applies the value the property
    ''' holds at that moment.
    ''' </summary>
    Private Shared Sub CanMaximizeWindowLoadedHandler(sender As Object, e As RoutedEventArgs)
        Dim wnd As Window = TryCast(sender, Window)
        If wnd IsNot Nothing Then
            If GetCanMaximize(wnd) Then
                WindowHelper.EnableMaximize(wnd)
            Else
                WindowHelper.DisableMaximize(wnd)
            End If
            ' The handler is detached after it runs, so a later Loaded event does not apply the
            ' setting again.
            RemoveHandler wnd.Loaded, AddressOf CanMaximizeWindowLoadedHandler
        End If
    End Sub

#End Region

#Region "CanMinimize"

    '''<summary>
    '''Enable or disable Minimize button
    '''</summary>
    Public Shared CanMinimizeProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("CanMinimize", GetType(Boolean),
        GetType(Window), New PropertyMetadata(True, AddressOf OnCanMinimizeChanged))

    Public Shared Sub SetCanMinimize(d As DependencyObject, value As Boolean)
        d.SetValue(CanMinimizeProperty, value)
    End Sub

    Public Shared Function GetCanMinimize(d As DependencyObject) As Boolean
        Return CBool(d.GetValue(CanMinimizeProperty))
    End Function

    ''' <summary>
    ''' Same flow as OnCanMaximizeChanged, calling the minimize methods of WindowHelper instead.
    ''' </summary>
    Private Shared Sub OnCanMinimizeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim wnd As Window = TryCast(d, Window)
        If wnd IsNot Nothing Then
            If Not wnd.IsLoaded Then
                AddHandler wnd.Loaded, AddressOf CanMinimizeWindowLoadedHandler
            Else
                If CBool(e.NewValue) Then
                    WindowHelper.EnableMinimize(wnd)
                Else
                    WindowHelper.DisableMinimize(wnd)
                End If
            End If
        End If
    End Sub

    Private Shared Sub CanMinimizeWindowLoadedHandler(sender As Object, e As RoutedEventArgs)
        Dim wnd As Window = TryCast(sender, Window)
        If wnd IsNot Nothing Then
            If GetCanMinimize(wnd) Then
                WindowHelper.EnableMinimize(wnd)
            Else
                WindowHelper.DisableMinimize(wnd)
            End If
            ' Detached after one run, for the same reason as the maximize handler.
            RemoveHandler wnd.Loaded, AddressOf CanMinimizeWindowLoadedHandler
        End If
    End Sub

#End Region

End Class
End Namespace
