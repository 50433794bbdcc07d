' Option bits for setting a display configuration. Each is one power of two from &H1 to &H2000, so
' any mix combines with Or.
Namespace CCDAPI.Enums
    <Flags()>
    Public Enum SdcFlags As UInteger
        Zero = &H0
        TopologyInternal = &H1
        TopologyClone = &H2
        TopologyExtend = &H4
        TopologyExternal = &H8
        TopologySupplied = &H10
        UseSuppliedDisplayConfig = &H20
        Validate = &H40
        Apply = &H80
        NoOptimization = &H100
        SaveToDatabase = &H200
        AllowChanges = &H400
        PathPersistIfRequired = &H800
        ForceModeEnumeration = &H1000
        AllowPathOrderChanges = &H2000
        ''' <summary>
        ''' UseDatabaseCurrent is the Or of the four topology bits, giving &amp;HF, so HasFlag on it
        ''' is true only when all four are set.
        ''' </summary>
        UseDatabaseCurrent = TopologyInternal Or TopologyClone Or TopologyExtend Or TopologyExternal
    End Enum

End Namespace
