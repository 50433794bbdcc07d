Imports System.Runtime.InteropServices
Imports Talmedor.WinAPI.Advapi32Enums

Namespace WinAPI
    ''' <summary>
    ''' P/Invoke declarations of advapi32.dll.
    ''' </summary>
    Public NotInheritable Class Advapi32

        ''' <summary>
        ''' SetLastError keeps the Win32 error code for Marshal.GetLastWin32Error after a False
        ''' return; the handle written to tokenHandle is a kernel handle that Kernel32.CloseHandle
        ''' releases.
        ''' </summary>
        <DllImport("advapi32.dll", SetLastError:=True)>
        Public Shared Function OpenProcessToken(processHandle As IntPtr, desiredAccess As Integer, ByRef tokenHandle As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Ends any impersonation on the calling thread, so the thread runs with the process's own
        ''' token again.
        ''' </summary>
        <DllImport("advapi32.dll", SetLastError:=True)>
        Public Shared Function RevertToSelf() As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' CharSet.Unicode binds the W entry point, so the user name, domain and password are sent
        ''' as UTF-16.
        ''' </summary>
        <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Public Shared Function LogonUser(lpszUsername As String, lpszDomain As String, lpszPassword As String, dwLogonType As LogonType, dwLogonProvider As LogonProvider, ByRef phToken As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' The copy written to duplicateTokenHandle is a separate handle that needs its own
        ''' CloseHandle.
        ''' </summary>
        <DllImport("advapi32.dll", SetLastError:=True)>
        Public Shared Function DuplicateToken(existingTokenHandle As IntPtr, impersonationLevel As SecurityImpersonationLevel, ByRef duplicateTokenHandle As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' A call with a zero length fails but fills returnLength with the size needed, so a buffer
        ''' can be allocated and the call made again.
        ''' </summary>
        <DllImport("advapi32.dll", SetLastError:=True)>
        Public Shared Function GetTokenInformation(tokenHandle As IntPtr, tokenInformationClass As Integer, tokenInformation As IntPtr, tokenInformationLength As Integer, ByRef returnLength As Integer) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

    End Class
End Namespace
