' Option bits for enumerating display modes: RawMode is &H2 and RotatedMode is &H4, and they
' combine to &H6.
Namespace WinAPI.User32Enums
    <Flags()>
    Public Enum Eds As UInteger
        Zero = &H0
        RawMode = &H2
        RotatedMode = &H4
    End Enum
End Namespace
