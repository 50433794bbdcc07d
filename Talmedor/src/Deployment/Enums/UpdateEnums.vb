' Enums for updates: transfer mode, how a change is detected, follow-up instructions and FTP
' directory listing formats. Only FtpDirectoryListTypes is marked Flags; the others are single
' choices.
Namespace Deployment.Enums

#Region "Enums"

#Region "UpdateModes"

    Public Enum UpdateModes
        Ftp = 1
        Http = 2
    End Enum

#End Region

#Region "UpdateCheckModes"

    Public Enum UpdateCheckModes
        ''' <summary>
        ''' Unknown is -1, below every real check mode, so it never matches a positive mode.
        ''' </summary>
        Unknown = -1
        Version = 1
        CreationAndSize = 2
        Checksum = 4
    End Enum

#End Region

#Region "UpdateInstructions"

    Public Enum UpdateInstructions
        Remove = 1
        LogOut = 2
    End Enum

#End Region

#Region "FtpDirectoryListTypes"

    <Flags()>
    Public Enum FtpDirectoryListTypes
        [Unix] = 1
        UnixYear = 2
        Windows = 4
    End Enum

#End Region

#End Region


End Namespace
