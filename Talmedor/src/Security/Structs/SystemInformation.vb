Namespace Security.Structs
    ''' <summary>
    ''' Facts about the system and the current user, filled by SecurityHelper.GetSystemInformation.
    ''' </summary>
    Public Structure SystemInformation
        ''' <summary>
        ''' The roles and local groups the current user belongs to.
        ''' </summary>
        Public Roles As String()
        ''' <summary>
        ''' The English name of the culture the OS was installed with.
        ''' </summary>
        Public InstallLanguage As String
        ''' <summary>
        ''' "Enabled" or "Disabled".
        ''' </summary>
        Public UAC As String
        ''' <summary>
        ''' The TokenElevationType of the process token.
        ''' </summary>
        Public ElevationType As String
    End Structure
End Namespace
