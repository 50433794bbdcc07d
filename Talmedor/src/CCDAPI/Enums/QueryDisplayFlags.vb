' Bit options for querying display paths: each option is its own bit, so they combine with Or, and
' Zero selects none.
Namespace CCDAPI.Enums
    <Flags()>
    Public Enum QueryDisplayFlags As UInteger
        Zero = &H0
        AllPaths = &H1
        OnlyActivePaths = &H2
        DatabaseCurrent = &H4
    End Enum
End Namespace
