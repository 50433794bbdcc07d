' Identifies an episode by season and episode number, compared field by field and shown as
' s<season>e<episode>.
Namespace Media.Structs
Public Structure EpisodeId
    Public ReadOnly Property SeasonNr As UInt32

    Public ReadOnly Property EpisodeNr As UInt32

    Public Shared Operator =(a As EpisodeId, b As EpisodeId) As Boolean
        Return (a.SeasonNr = b.SeasonNr AndAlso a.EpisodeNr = b.EpisodeNr)
    End Operator

    Public Shared Operator <>(a As EpisodeId, b As EpisodeId) As Boolean
        Return Not (a = b)
    End Operator

    Public Sub New(ByVal seasonNr As UInt32, ByVal episodeNr As UInt32)
        ' Assigns the auto-property backing fields, which VB names _SeasonNr and _EpisodeNr
        ' without regard to case.
        Me._seasonNr = seasonNr
        Me._episodeNr = episodeNr
    End Sub

    Public Overrides Function ToString() As String
        ' Numbers are not padded, so season 1 episode 10 gives s1e10.
        Return String.Format("s{0}e{1}", _seasonNr, _episodeNr)
    End Function
End Structure
End Namespace
