Imports System.Runtime.InteropServices

Namespace Util

    ''' <summary>
    ''' Finds out who holds the Windows clipboard open.
    ''' </summary>
    Public NotInheritable Class ClipboardHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the process whose window has the clipboard open, or Nothing when the clipboard
        ''' is not open or the process can't be found.
        ''' </summary>
        Public Shared Function ProcessHoldingClipboard() As Process
            Dim hwnd = GetOpenClipboardWindow()
            If hwnd = IntPtr.Zero Then Return Nothing

            Dim processId As Integer
            GetWindowThreadProcessId(hwnd, processId)
            If processId = 0 Then Return Nothing
            Try
                Return Process.GetProcessById(processId)
            Catch ex As ArgumentException
                ' The process has ended in the meantime.
                Return Nothing
            End Try
        End Function

        <DllImport("user32.dll")>
        Private Shared Function GetOpenClipboardWindow() As IntPtr
        End Function

        <DllImport("user32.dll")>
        Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
        End Function

    End Class

End Namespace
