Namespace zKillBoard.Enums
    ''' <summary>
    ''' Defines what kind of information should be loaded from zKb.
    ''' </summary>
    <Flags()>
    Public Enum ZkbFetchTypeModifiers
        ''' <summary>
        ''' Both is Kills Or Losses, which is 3. WSpace and Solo are separate bits that can be added
        ''' to any of these.
        ''' </summary>
        Kills = 1
        Losses = 2
        Both = 3
        WSpace = 4
        Solo = 8
        ''' <summary>
        ''' Kills at the settings' LocationId, with no kills or losses segment.
        ''' </summary>
        LocationID = 16
    End Enum
End Namespace
