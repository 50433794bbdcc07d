' Names common HRESULT and Win32 system error codes for comparison with native return values.
Namespace WinAPI.WinAPIEnums

    Public Enum Hresult As Long
        SOk = 0L
        SFalse = 1L
        ''' <summary>
        ''' Failure values are negative signed 32-bit readings with the high bit set.
        ''' </summary>
        EPointer = -2147467261L
        EFail = -2147467259L
    End Enum

    Public Enum SystemErrorCodes As Integer
        ErrorSuccess = 0
        ErrorAccessDenied = 5
        ErrorGenFailure = 31
        ErrorNotSupported = 50
        ErrorInvalidParameter = 87
        ErrorInsufficientBuffer = 122
        ErrorBadConfiguration = 1610
    End Enum

End Namespace
