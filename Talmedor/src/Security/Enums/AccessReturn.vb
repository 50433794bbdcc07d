Namespace Security.Enums
    <Flags()>
    Public Enum AccessReturn
        ''' <summary>
        ''' NoAccess is a bit of its own rather than zero, so it combines with other values:
        ''' NoAccess Or ReadAccess gives 3.
        ''' </summary>
        NoAccess = 1
        ReadAccess = 2
        WriteAccess = 4
        ''' <summary>
        ''' Equals ReadAccess Or WriteAccess, 2 + 4 = 6.
        ''' </summary>
        ReadAndWriteAccess = 6
        NonExistence = 8
        Unknown = 16
    End Enum
End Namespace
