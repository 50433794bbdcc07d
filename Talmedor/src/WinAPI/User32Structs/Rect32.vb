Imports System.Runtime.InteropServices

Namespace WinAPI.User32Structs
    ''' <summary>
    ''' The native RECT.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure Rect32
        ''' <summary>
        ''' Right and Bottom are edges, not sizes: Left 100 and Right 1920 give a width of 1820.
        ''' </summary>
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure
End Namespace
