Imports System.Runtime.InteropServices

Namespace WinAPI.User32Structs
    ''' <summary>
    ''' The union inside the native INPUT: the member read is chosen by Input.Type.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Public Structure InputUnion
        <FieldOffset(0)> Public mi As MouseInput
        <FieldOffset(0)> Public ki As KeyboardInput
        <FieldOffset(0)> Public hi As HardwareInput
    End Structure
End Namespace
