Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Util

    ''' <summary>
    ''' Recognizes NTFS junction points (directory mount points) and reads their target.
    ''' </summary>
    Public NotInheritable Class JunctionPoint

#Region "Fields"
        Private Const _fsctlGetReparsePoint As Integer = &H900A8
        Private Const _ioReparseTagMountPoint As UInteger = &HA0000003UI
        Private Const _fileFlagBackupSemantics As Integer = &H2000000
        Private Const _fileFlagOpenReparsePoint As Integer = &H200000
        Private Const _maxReparseDataSize As Integer = 16 * 1024
        ''' <summary>
        ''' Prefix of the non-parsed target names stored in a mount point.
        ''' </summary>
        Private Const _nonInterpretedPathPrefix As String = "\??\"
#End Region

        Private Sub New()
        End Sub

#Region "Methods"

        ''' <summary>
        ''' Returns whether the path is an existing junction point.
        ''' </summary>
        Public Shared Function Exists(path As String) As Boolean
            If String.IsNullOrWhiteSpace(path) OrElse Not Directory.Exists(path) Then Return False
            If Not New DirectoryInfo(path).Attributes.HasFlag(FileAttributes.ReparsePoint) Then Return False
            Return GetTarget(path) IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns the directory a junction point leads to, or Nothing when the path is no
        ''' junction point.
        ''' </summary>
        Public Shared Function GetTarget(path As String) As String
            Using handle = CreateFile(path, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, IntPtr.Zero, FileMode.Open,
                                      _fileFlagBackupSemantics Or _fileFlagOpenReparsePoint, IntPtr.Zero)
                If handle.IsInvalid Then Return Nothing

                Dim buffer = Marshal.AllocHGlobal(_maxReparseDataSize)
                Try
                    Dim bytesReturned As Integer
                    If Not DeviceIoControl(handle, _fsctlGetReparsePoint, IntPtr.Zero, 0, buffer, _maxReparseDataSize, bytesReturned, IntPtr.Zero) Then
                        Return Nothing
                    End If
                    ' REPARSE_DATA_BUFFER: tag (4), data length (2), reserved (2), then for a mount
                    ' point the substitute name offset and length (2 each) and the path buffer at 16.
                    If CUInt(Marshal.ReadInt32(buffer, 0)) <> _ioReparseTagMountPoint Then Return Nothing
                    Dim nameOffset = Marshal.ReadInt16(buffer, 8)
                    Dim nameLength = Marshal.ReadInt16(buffer, 10)
                    Dim target = Marshal.PtrToStringUni(buffer + 16 + nameOffset, nameLength \ 2)
                    If target.StartsWith(_nonInterpretedPathPrefix) Then target = target.Substring(_nonInterpretedPathPrefix.Length)
                    Return target
                Finally
                    Marshal.FreeHGlobal(buffer)
                End Try
            End Using
        End Function

        <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
        Private Shared Function CreateFile(lpFileName As String, dwDesiredAccess As FileAccess, dwShareMode As FileShare,
                                           lpSecurityAttributes As IntPtr, dwCreationDisposition As FileMode,
                                           dwFlagsAndAttributes As Integer, hTemplateFile As IntPtr) As Microsoft.Win32.SafeHandles.SafeFileHandle
        End Function

        <DllImport("kernel32.dll", SetLastError:=True)>
        Private Shared Function DeviceIoControl(hDevice As Microsoft.Win32.SafeHandles.SafeFileHandle, dwIoControlCode As Integer,
                                                inBuffer As IntPtr, nInBufferSize As Integer, outBuffer As IntPtr,
                                                nOutBufferSize As Integer, ByRef pBytesReturned As Integer, lpOverlapped As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

#End Region

    End Class

End Namespace
