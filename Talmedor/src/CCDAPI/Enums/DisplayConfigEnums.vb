' Value sets for display configuration paths, modes, pixel formats, rotation, scaling, scan-line
' ordering, status and topology, plus a DisplayGroup filter. Most are UInteger-backed, so each
' value fits an unsigned 32-bit field. Several end in a member with every bit set (&HFFFFFFFF),
' which spans that full width. Two numbering patterns appear: sequential codes, where a value
' names one choice, and single bits (1, 2, 4, 8, 16) in the status, topology and group types,
' where values combine with Or.
Namespace CCDAPI.Enums

#Region "Enums"

#Region "DisplayConfigDeviceInfoType Enum"

    <Flags()>
    Public Enum DisplayConfigDeviceInfoType As UInteger
        SourceName = 1
        TargetName = 2
        TargetPreferredMode = 3
        AdapterName = 4
        TargetPersistence = 5
        TargetBaseType = 6
        ''' <summary>
        ''' Every bit is set here, the largest UInteger (4294967295), far above the sequential codes
        ''' 1 to 6.
        ''' </summary>
        ForceUInt32 = &HFFFFFFFFUI
    End Enum

#End Region

#Region "DisplayConfigModeInfoType Enum"

    <Flags()>
    Public Enum DisplayConfigModeInfoType As UInteger
        Zero = 0
        Source = 1
        Target = 2
        ForceUint32 = &HFFFFFFFFUI
    End Enum

#End Region

#Region "DisplayConfigPathInfoState Enum"

    <Flags()>
    Public Enum DisplayConfigPathInfoState As UInteger
        ''' <summary>
        ''' Being zero, InActive cannot be tested as a bit; HasFlag(InActive) is true for any value,
        ''' so compare with = instead.
        ''' </summary>
        InActive = 0
        Active = 1
    End Enum

#End Region

#Region "DisplayConfigPathModeIdx Enum"

    Public Enum DisplayConfigPathModeIdx As UInteger
        Zero = 0
        ''' <summary>
        ''' Invalid uses all bits set to mark no index, so every real index compares below it.
        ''' </summary>
        Invalid = &HFFFFFFFFUI
    End Enum

#End Region

#Region "DisplayConfigPixelFormat Enum"

    <Flags()>
    Public Enum DisplayConfigPixelFormat As UInteger
        Zero = 0
        Pixelformat8Bpp = 1
        Pixelformat16Bpp = 2
        Pixelformat24Bpp = 3
        Pixelformat32Bpp = 4
        PixelformatNongdi = 5
        PixelformatForceUint32 = &HFFFFFFFFUI
    End Enum

#End Region

#Region "DisplayConfigRotation Enum"

    <Flags()>
    Public Enum DisplayConfigRotation As UInteger
        Zero = 0
        Identity = 1
        Rotate90 = 2
        Rotate180 = 3
        Rotate270 = 4
        ForceUint32 = &HFFFFFFFFUI
    End Enum

#End Region

#Region "DisplayConfigScaling Enum"

    <Flags()>
    Public Enum DisplayConfigScaling As UInteger
        Zero = 0
        Identity = 1
        Centered = 2
        Stretched = 3
        Aspectratiocenteredmax = 4
        Custom = 5
        ''' <summary>
        ''' Preferred sits at 128, apart from the sequential codes 1 to 5.
        ''' </summary>
        Preferred = 128
        ForceUint32 = &HFFFFFFFFUI
    End Enum

#End Region

#Region "DisplayConfigScanLineOrdering Enum"

    <Flags()>
    Public Enum DisplayConfigScanLineOrdering As UInteger
        Unspecified = 0
        Progressive = 1
        Interlaced = 2
        ''' <summary>
        ''' This shares value 2 with Interlaced, so the two names compare equal.
        ''' </summary>
        InterlacedUpperfieldfirst = 2
        InterlacedLowerfieldfirst = 3
        ForceUint32 = &HFFFFFFFFUI
    End Enum

#End Region

#Region "DisplayConfigSourceStatus Enum"

    ''' <summary>
    ''' This is declared without As UInteger, so its underlying type is Integer, unlike its
    ''' neighbours.
    ''' </summary>
    <Flags()>
    Public Enum DisplayConfigSourceStatus
        Zero = 0
        InUse = 1
    End Enum

#End Region

#Region "DisplayConfigTargetStatus Enum"

    <Flags()>
    Public Enum DisplayConfigTargetStatus As UInteger
        Zero = 0
        InUse = 1
        Forcible = 2
        ForcedAvailabilityBoot = 4
        ForcedAvailabilityPath = 8
        ForcedAvailabilitySystem = 16
    End Enum

#End Region

#Region "DisplayConfigTopologyId Enum"

    <Flags()>
    Public Enum DisplayConfigTopologyId As UInteger
        Zero = 0
        Internal = 1
        Clone = 2
        Extend = 4
        External = 8
        ForceUInt32 = &HFFFFFFFFUI
    End Enum

#End Region

#Region "DisplayGroup Enum"

    <Flags()>
    Public Enum DisplayGroup As UInteger
        ''' <summary>
        ''' All is its own bit and not Active Or Inactive, which would be 6, so a mask of 6 does not
        ''' include All.
        ''' </summary>
        All = 1
        Active = 2
        Inactive = 4
    End Enum

#End Region

#End Region

End Namespace
