Imports System.Runtime.InteropServices

Namespace WinAPI.User32Structs
    ''' <summary>
    ''' The native POINT: a screen position in pixels.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure Point32
        Public X As Integer
        Public Y As Integer

        ''' <summary>
        ''' Two points are equal only when both coordinates match: (3,4) = (3,4), but (3,4) &lt;&gt;
        ''' (4,3).
        ''' </summary>
        Public Shared Operator =(a As Point32, b As Point32) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator

        ''' <summary>
        ''' Written as the negation of =, so the two operators can never disagree; VB requires both
        ''' to be declared together.
        ''' </summary>
        Public Shared Operator <>(a As Point32, b As Point32) As Boolean
            Return Not a = b
        End Operator
    End Structure
End Namespace
