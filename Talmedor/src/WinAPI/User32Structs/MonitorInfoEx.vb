Imports System.Runtime.InteropServices

Namespace WinAPI.User32Structs
    ''' <summary>
    ''' The native MONITORINFOEX. Size must be set to 104 before GetMonitorInfo is called.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure MonitorInfoEx
        Public Size As Integer
        Public Monitor As Rect32
        Public WorkArea As Rect32
        Public dwFlags As UInteger
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public DeviceName As String
    End Structure
End Namespace
