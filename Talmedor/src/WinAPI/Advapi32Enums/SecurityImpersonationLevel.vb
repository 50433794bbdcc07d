' Impersonation levels ordered 0 to 3, from anonymous up to delegation.
Namespace WinAPI.Advapi32Enums
    Public Enum SecurityImpersonationLevel
        SecurityAnonymous = 0
        SecurityIdentification = 1
        SecurityImpersonation = 2
        SecurityDelegation = 3
    End Enum
End Namespace
