' Message-formatting option bits, bits 8 through 13 given as shifts and listed out of order; for
' example FromString is 1 << 10, which is 1024.
Namespace WinAPI.Kernel32Enums
    <Flags()>
    Public Enum FormatMessageFlags
        AllocateBuffer = 1 << 8
        IgnoreInserts = 1 << 9
        FromSystem = 1 << 12
        ArgumentArray = 1 << 13
        FromHmodule = 1 << 11
        FromString = 1 << 10
    End Enum
End Namespace
