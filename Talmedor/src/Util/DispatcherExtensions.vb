Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows.Threading

Namespace Util
    Module DispatcherExtensions

        ''' <summary>
        ''' Extension method to call Dispatcher if it is required
        ''' </summary>
        ''' <param name="disp"></param>
        ''' <param name="a"></param>
        ''' <param name="priority"></param>
        <Extension()>
        Public Sub InvokeIfRequired(ByVal disp As Dispatcher, ByVal a As Action, ByVal priority As DispatcherPriority)
            ' On the dispatcher's own thread the action runs inline, so priority applies only to
            ' calls from other threads.
            If disp.Thread IsNot Thread.CurrentThread Then
                disp.Invoke(priority, a)
            Else
                a.Invoke()
            End If
        End Sub

    End Module

End Namespace
