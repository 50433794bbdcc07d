Namespace zKillBoard.Enums
    ''' <summary>
    ''' Gets or sets the information modifier.
    ''' </summary>
    <Flags>
    Public Enum ZkbInformationModifiers
        ''' <summary>
        ''' None is 0, which makes HasFlag(None) always true, so CreateUri tests it with &lt;&gt;
        ''' instead.
        ''' </summary>
        None = &H0
        NoItems = &H1
        NoAttackers = &H2
        ApiOnly = &H4
    End Enum
End Namespace
