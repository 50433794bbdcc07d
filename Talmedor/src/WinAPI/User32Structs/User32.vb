' Mirrors native user32 structures for synthesized input and window placement, so field order and
' field types must match the native layouts.
Imports Talmedor.WinAPI.User32Enums

Namespace WinAPI.User32Structs

    Public Structure HardwareInput
        Public uMsg As Integer
        Public wParamL As Short
        Public wParamH As Short
    End Structure

    ''' <summary>
    ''' Type says which member of the union U holds the payload.
    ''' </summary>
    Public Structure Input
        Public Type As InputType
        Public U As InputUnion
    End Structure

    Public Structure KeyboardInput
        Public wVk As VkCode
        Public wScan As ScanCode
        Public dwFlags As KeyBoardEventF
        Public time As Int32
        Public dwExtraInfo As IntPtr
    End Structure

    Public Structure MouseInput
        Public dx As Int32
        Public dy As Int32
        Public mouseData As Int32
        Public dwFlags As MouseEventF
        Public time As UInt32
        Public dwExtraInfo As UIntPtr
    End Structure

    <Serializable()> Public Structure Windowplacement
        ''' <summary>
        ''' Native callers expect Length set to the structure size before use.
        ''' </summary>
        Dim Length As Integer
        Dim Flags As Integer
        Dim ShowCmd As ShowWinCmd
        Dim MinPosition As Point32
        Dim MaxPosition As Point32
        Dim NormalPosition As Rect32
    End Structure
End Namespace
