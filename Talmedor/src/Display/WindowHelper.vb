Imports System.Windows
Imports System.Windows.Interop
Imports Talmedor.WinAPI
Imports Talmedor.WinAPI.User32Enums

Namespace Display
    ''' <summary>
    ''' Turns the maximize and minimize boxes of a window on and off through its window style.
    ''' </summary>
    Public NotInheritable Class WindowHelper

#Region "Methods"
        Public Shared Sub EnableMaximize(wnd As Window)
            SetStyleBit(wnd, MessageType.WsMaximizeBox, True)
        End Sub

        Public Shared Sub DisableMaximize(wnd As Window)
            SetStyleBit(wnd, MessageType.WsMaximizeBox, False)
        End Sub

        Public Shared Sub EnableMinimize(wnd As Window)
            SetStyleBit(wnd, MessageType.WsMinimizeBox, True)
        End Sub

        Public Shared Sub DisableMinimize(wnd As Window)
            SetStyleBit(wnd, MessageType.WsMinimizeBox, False)
        End Sub

        ''' <summary>
        ''' Sets or clears one WS_* bit of the window's GWL_STYLE.
        ''' </summary>
        Private Shared Sub SetStyleBit(wnd As Window, bit As MessageType, enable As Boolean)
            Dim hWnd = New WindowInteropHelper(wnd).Handle
            Dim style = User32.GetWindowLong(hWnd, User32.GwlStyle)
            If enable Then
                style = style Or CInt(bit)
            Else
                style = style And Not CInt(bit)
            End If
            User32.SetWindowLong(hWnd, User32.GwlStyle, style)
        End Sub
#End Region

    End Class
End Namespace
