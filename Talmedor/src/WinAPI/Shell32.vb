Imports System.Runtime.InteropServices
Imports Talmedor.WinAPI.Shell32Enums
Imports Talmedor.WinAPI.Shell32Structs

Namespace WinAPI
    ''' <summary>
    ''' P/Invoke declarations of shell32.dll.
    ''' </summary>
    Public NotInheritable Class Shell32

        ''' <summary>
        ''' pData is ByRef because some messages write into it, e.g. QueryPos adjusts the proposed
        ''' rectangle; what the IntPtr result means depends on the message.
        ''' </summary>
        <DllImport("shell32.dll", SetLastError:=True)>
        Public Shared Function SHAppBarMessage(dwMessage As AppBarMessage, ByRef pData As AppBarData) As IntPtr
        End Function

    End Class
End Namespace
