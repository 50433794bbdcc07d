Imports Near.Models.Enums
Imports FileInfo = Near.Models.IO.FileInfo

Namespace Models.EventArguments

    ''' <summary>
    ''' Describes a change of a profile: the profile before and after it and the kind of change.
    ''' </summary>
    Public Class ProfileEventArgs
        Inherits EventArgs

#Region "Properties"

        ''' <summary>
        ''' Gets the profile before the change (Nothing for a created profile).
        ''' </summary>
        Public ReadOnly Property OldProfile As FileInfo

        ''' <summary>
        ''' Gets the profile after the change (Nothing for a deleted profile).
        ''' </summary>
        Public ReadOnly Property NewProfile As FileInfo

        ''' <summary>
        ''' Gets the kind of change.
        ''' </summary>
        Public ReadOnly Property ChangeType As ProfileChangeTypes

#End Region

        Public Sub New(oldProfile As FileInfo, newProfile As FileInfo, type As ProfileChangeTypes)
            Me.OldProfile = oldProfile
            Me.NewProfile = newProfile
            ChangeType = type
        End Sub

    End Class

End Namespace
