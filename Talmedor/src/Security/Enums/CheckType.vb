' The kind of item checked: directory, registry or file, numbered 0 to 2.
Namespace Security.Enums
    Public Enum CheckType
        Directory
        Registry
        File
    End Enum
End Namespace
