' Three enums for content scaling: where content starts, which scale is current, and what the
' lowest scale may be. None of them sets explicit values, so each first member (Default, Other,
' FitScreen) is zero and is what an unset field holds.
Namespace Controls.Enums

#Region "Enums"

#Region "InitialPositions Enum"

    Public Enum InitialPositions
        [Default]
        FitScreen
        FillScreen
        Centered
        CenteredScale
    End Enum

#End Region

#Region "CurrentContentScaleTypes Enum"

    Public Enum CurrentContentScaleTypes
        Other
        Fit
        Fill
    End Enum

#End Region

#Region "MinimumContentScaleTypes Enum"

    Public Enum MinimumContentScaleTypes
        FitScreen
        FillScreen
        MinimumScale
    End Enum

#End Region

#End Region

End Namespace
