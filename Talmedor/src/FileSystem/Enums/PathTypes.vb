' Path classification bits, combinable with Or; Unknown is bit 8, and zero matches none.
Namespace FileSystem.Enums
    <Flags()>
    Public Enum PathTypes
        Directory = 1
        FileMatch = 2
        FileNotMatch = 4
        Unknown = 8
    End Enum
End Namespace
