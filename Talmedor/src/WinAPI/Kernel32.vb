Imports System.Runtime.InteropServices

Namespace WinAPI
    ''' <summary>
    ''' P/Invoke declarations of kernel32.dll.
    ''' </summary>
    Public NotInheritable Class Kernel32

        ''' <summary>
        ''' With FORMAT_MESSAGE_ALLOCATE_BUFFER the text is returned in lpBuffer.
        ''' </summary>
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Function FormatMessage(dwFlags As Integer, lpSource As IntPtr, dwMessageId As Integer, dwLanguageId As Integer, ByRef lpBuffer As String, nSize As Integer, arguments As IntPtr) As Integer
        End Function

        <DllImport("kernel32.dll", SetLastError:=True)>
        Public Shared Function CloseHandle(hObject As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

    End Class
End Namespace
