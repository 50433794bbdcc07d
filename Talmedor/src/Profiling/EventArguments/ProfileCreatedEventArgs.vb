' Carries the data for a profile-created notification: the file information of the new profile and
' whether it came from a paste. Both are fixed at construction and read-only afterwards.
Imports Talmedor.FileSystem

Namespace Profiling.EventArguments
''' <summary>
''' Represents the EventArgs for ProfileCreated Event
''' </summary>
<Serializable>
Public Class ProfileCreatedEventArgs
    Inherits EventArgs

#Region " Private Fields "
    Private ReadOnly _profileInfo As FileInformation
    Private ReadOnly _pasted As Boolean
#End Region


#Region " Public Properties "
    Public ReadOnly Property ProfileInfo As FileInformation
        Get
            Return Me._profileInfo
        End Get
    End Property

    Public ReadOnly Property Pasted As Boolean
        Get
            Return Me._pasted
        End Get
    End Property
#End Region


#Region " ctor "
    ''' <summary>
    ''' Stores both values as given; pInfo is not checked for Nothing.
    ''' </summary>
    Public Sub New(ByVal pInfo As FileInformation, ByVal paste As Boolean)
        Me._profileInfo = pInfo
        Me._pasted = paste
    End Sub
#End Region

End Class
End Namespace
