' Fixed-field app bar record: size, window handle, callback message, edge, rectangle and a
' parameter. Fields declared with Dim in a Structure are Public, and structures default to
' sequential layout, so the field order is the memory order.
Namespace WinAPI.Shell32Structs
    Public Structure AppBarData
        Dim cbSize As UInteger
        Dim hWnd As IntPtr
        Dim uCallbackMessage As UInteger
        Dim uEdge As Shell32Enums.AppBarEdge
        Dim rc As User32Structs.Rect32
        Dim lParam As Integer
    End Structure
End Namespace
