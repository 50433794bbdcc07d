' Option bits for enumerating display devices; Zero requests none.
Namespace WinAPI.User32Enums
    <Flags()>
    Public Enum Edd As UInteger
        Zero = &H0
        GetDeviceInterfaceName = &H1
    End Enum
End Namespace
