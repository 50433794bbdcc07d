Namespace Web.Torrent
    ''' <summary>
    ''' One file described by a torrent.
    ''' </summary>
    Public Class ContentFileInfo

#Region "Fields"
        ''' <summary>
        ''' Friend access lets code in the same assembly fill these fields, while callers outside it
        ''' only read them through the read-only properties below.
        ''' </summary>
        Friend _Path As String
        ''' <summary>
        ''' A Long holds sizes above 2 GB that an Integer could not.
        ''' </summary>
        Friend _Length As Long
        Friend _Md5Sum As String
#End Region

#Region "Properties"
        Public ReadOnly Property Path As String
            Get
                Return _Path
            End Get
        End Property

        Public ReadOnly Property Length As Long
            Get
                Return _Length
            End Get
        End Property

        Public ReadOnly Property Md5Sum As String
            Get
                Return _Md5Sum
            End Get
        End Property
#End Region

    End Class
End Namespace
