' Event argument types carry download progress, log messages, the files that need updating and the
' total size of a starting download, passing them from the code that raises the events to their
' handlers. Each class stores its constructor values in read-only fields, so one handler cannot
' change what another handler sees through these properties.
Namespace Deployment.EventArguments
    Public Class DownloadEventArgs
        Inherits EventArgs

        Private ReadOnly _nrOfBytes As ULong
        Public ReadOnly Property NrOfBytes As ULong
            Get
                Return _nrOfBytes
            End Get
        End Property

        Private ReadOnly _totalSize As ULong
        Public ReadOnly Property TotalSize As ULong
            Get
                Return _totalSize
            End Get
        End Property

        Private ReadOnly _fileName As String
        Public ReadOnly Property FileName As String
            Get
                Return _fileName
            End Get
        End Property

        Private ReadOnly _saveLocation As String
        Public ReadOnly Property SaveLocation As String
            Get
                Return _saveLocation
            End Get
        End Property

        Private ReadOnly _bandWidth As String
        Public ReadOnly Property BandWidth As String
            Get
                Return _bandWidth
            End Get
        End Property

        ''' <summary>
        ''' Values are stored as given with no checks, so nothing keeps the byte count within the
        ''' total size. BandWidth arrives already formatted as text.
        ''' </summary>
        Public Sub New(ByVal bytesDownloaded As ULong, ByVal size As ULong, ByVal name As String, ByVal savePath As String, ByVal bw As String)
            _nrOfBytes = bytesDownloaded
            _totalSize = size
            _fileName = name
            _saveLocation = savePath
            _bandWidth = bw
        End Sub
    End Class

    Public Class LogMessageEventArgs
        Inherits EventArgs

        Private ReadOnly _message As LogMessage
        Public ReadOnly Property Message As LogMessage
            Get
                Return _message
            End Get
        End Property

        Public Sub New(ByVal m As LogMessage)
            _message = m
        End Sub

        ''' <summary>
        ''' Returns an empty string, so logging these arguments directly prints nothing; read
        ''' Message for the content.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("")
        End Function
    End Class

    Public Class UpdateAvailableEventArgs
        Inherits EventArgs

        Private ReadOnly _updateFiles As List(Of FileSystem.RemoteFileInformationExt)
        ''' <summary>
        ''' The stored list is exposed through a read-only interface, but it is the caller's own
        ''' list rather than a copy. Changes the caller makes later show up here.
        ''' </summary>
        Public ReadOnly Property FilesToUpdate As IReadOnlyList(Of FileSystem.RemoteFileInformationExt)
            Get
                Return _updateFiles
            End Get
        End Property

        Private ReadOnly _fromSecondarySource As Boolean
        Public ReadOnly Property FromSecondarySource As Boolean
            Get
                Return _fromSecondarySource
            End Get
        End Property

        ''' <summary>
        ''' uFiles is passed ByRef but only read; the list reference itself is kept.
        ''' </summary>
        Public Sub New(ByRef uFiles As List(Of FileSystem.RemoteFileInformationExt), ByVal fromSecondary As Boolean)
            _updateFiles = uFiles
            _fromSecondarySource = fromSecondary
        End Sub

        Public Overrides Function ToString() As String
            ' For example, a list of 3 entries gives "3 update files available."
            Return String.Format("{0} update files available.", _updateFiles.Count)
        End Function
    End Class

    Public Class UpdateDownloadStartedEventArgs
        Inherits EventArgs

        Private ReadOnly _totalDownloadSize As ULong
        Public ReadOnly Property TotalDownloadSize As ULong
            Get
                Return _totalDownloadSize
            End Get
        End Property

        Public Sub New(ByVal totalSize As ULong)
            _totalDownloadSize = totalSize
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("Total download size: {0} bytes", _totalDownloadSize)
        End Function
    End Class
End Namespace
