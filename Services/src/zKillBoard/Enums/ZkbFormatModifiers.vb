Namespace zKillBoard.Enums

    ''' <summary>
    ''' Defines an enumeration of all available format-types.
    ''' </summary>
    Public Enum ZkbFormatModifiers
        ''' <summary>
        ''' Default and Json share value 1, so a test against Default also matches Json.
        ''' </summary>
        [Default] = 1
        Json = 1
        Xml = 2
    End Enum
End Namespace
