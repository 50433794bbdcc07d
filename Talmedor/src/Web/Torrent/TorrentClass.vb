Namespace Web.Torrent
    ''' <summary>
    ''' The contents of a .torrent file, filled by <see cref="TorrentParser"/>.
    ''' </summary>
    Public Class Torrent

#Region "Fields"
        Friend _PrimaryTracker As Tracker
        ''' <summary>
        ''' ReadOnly fixes only which list the field holds; its contents can still change, and the
        ''' getter hands out this same instance.
        ''' </summary>
        Friend ReadOnly _Trackers As New List(Of Tracker)
        Friend _Comment As String
        ''' <summary>
        ''' Stays at DateTime.MinValue if it is never set.
        ''' </summary>
        Friend _CreationDate As DateTime
        Friend _CreatedBy As String
        Friend _Encoding As String
        ''' <summary>
        ''' SHA-1 of the raw info dictionary, 40 uppercase hex digits.
        ''' </summary>
        Friend _InfoHash As String
        ''' <summary>
        ''' A Long, like each file's Length, so piece sizes are not limited to the Integer range.
        ''' </summary>
        Friend _PieceLength As Long
        Friend _IsPrivate As Boolean
        ''' <summary>
        ''' One entry per described file; callers share this live list with the class.
        ''' </summary>
        Friend ReadOnly _Contents As New List(Of ContentFileInfo)
        ''' <summary>
        ''' The root folder of a multi-file torrent; Nothing for a single file.
        ''' </summary>
        Friend _FilePath As String
        ''' <summary>
        ''' The hashes are kept as strings in the order they are added.
        ''' </summary>
        Friend ReadOnly _PieceHashes As New List(Of String)
#End Region

#Region "Properties"
        Public ReadOnly Property PrimaryTracker As Tracker
            Get
                Return _PrimaryTracker
            End Get
        End Property

        ''' <summary>
        ''' Returns the live list, so anything a caller adds or removes changes this torrent too.
        ''' </summary>
        Public ReadOnly Property Trackers As List(Of Tracker)
            Get
                Return _Trackers
            End Get
        End Property

        Public ReadOnly Property Comment As String
            Get
                Return _Comment
            End Get
        End Property

        Public ReadOnly Property CreationDate As DateTime
            Get
                Return _CreationDate
            End Get
        End Property

        Public ReadOnly Property CreatedBy As String
            Get
                Return _CreatedBy
            End Get
        End Property

        Public ReadOnly Property Encoding As String
            Get
                Return _Encoding
            End Get
        End Property

        Public ReadOnly Property InfoHash As String
            Get
                Return _InfoHash
            End Get
        End Property

        Public ReadOnly Property PieceLength As Long
            Get
                Return _PieceLength
            End Get
        End Property

        Public ReadOnly Property IsPrivate As Boolean
            Get
                Return _IsPrivate
            End Get
        End Property

        ''' <summary>
        ''' Gives back the same list the fields hold, not a copy.
        ''' </summary>
        Public ReadOnly Property Contents As List(Of ContentFileInfo)
            Get
                Return _Contents
            End Get
        End Property

        Public ReadOnly Property FilePath As String
            Get
                Return _FilePath
            End Get
        End Property

        ''' <summary>
        ''' Like Trackers and Contents, this gives out the stored list itself.
        ''' </summary>
        Public ReadOnly Property PieceHashes As List(Of String)
            Get
                Return _PieceHashes
            End Get
        End Property
#End Region

    End Class
End Namespace
