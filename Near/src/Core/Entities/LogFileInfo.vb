' Holds one log file's path, owner name, session start, channel name and type, together with an
' optional read stream used to follow the file as it grows. OpenLogFile opens the file for shared
' reading and records its length as PreviousStreamLength. HasLengthChanged then compares the live
' length with that baseline, which stays put until it is set again. CloseLogFile releases the
' stream.
Imports Near.Core.Entities.Enums
Imports Talmedor.FileSystem
Imports System.IO

Namespace Core.Entities

    ''' <summary>
    ''' Store information for a log file
    ''' </summary>
    Public Class LogFileInfo

#Region "Properties"
        Public ReadOnly Property LogFileType As LogFileTypes
            Get
                Return _logFileType
            End Get
        End Property
        Private ReadOnly _logFileType As LogFileTypes

        Public ReadOnly Property FileInfo As FileInformation
            Get
                Return _fileInfo
            End Get
        End Property
        Private ReadOnly _fileInfo As FileInformation

        Public ReadOnly Property ListenerName As String
            Get
                Return _listenerName
            End Get
        End Property
        Private ReadOnly _listenerName As String

        Public Property ChannelName As String
            Get
                Return _channelName
            End Get
            Set(value As String)
                _channelName = value
            End Set
        End Property
        Private _channelName As String

        Public ReadOnly Property SessionStarted As Date
            Get
                Return _sessionStarted
            End Get
        End Property
        Private ReadOnly _sessionStarted As Date

        'Log file length tracking properties
        Public Property PreviousStreamLength As Long
            Get
                Return _previousStreamLength
            End Get
            Set(value As Long)
                If _previousStreamLength = value Then Return
                _previousStreamLength = value
            End Set
        End Property
        Private _previousStreamLength As Long

        ''' <summary>
        ''' Reads the live length of the underlying stream, so growth written by another process
        ''' shows up. Returns 0 while no reader is open.
        ''' </summary>
        Public ReadOnly Property CurrentStreamLength As Long
            Get
                If IsFileOpened = True Then
                    Return _logFileStreamReader.BaseStream.Length
                Else
                    Return 0
                End If
            End Get
        End Property

        Public ReadOnly Property LogFileStreamReader As StreamReader
            Get
                Return _logFileStreamReader
            End Get
        End Property
        Private _logFileStreamReader As StreamReader = Nothing

        ''' <summary>
        ''' Does this file have an open stream?
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property IsFileOpened As Boolean
            Get
                Return _logFileStreamReader IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Has the file length changed since last checked?
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property HasLengthChanged As Boolean
            Get
                ' Example: a file opened at 4096 bytes that has grown to 4200 gives True until
                ' PreviousStreamLength is set to 4200. With no open reader the current length is
                ' 0, so the result is False for any non-negative baseline.
                Return CurrentStreamLength > _previousStreamLength
            End Get
        End Property

#End Region

#Region "Constructors"
        ''' <summary>
        ''' The type defaults to Intel when omitted. ChannelName is the only one of these values
        ''' that can change later.
        ''' </summary>
        Public Sub New(fullPath As String, lName As String, sessionStart As Date, chName As String, Optional type As LogFileTypes = LogFileTypes.Intel)
            _fileInfo = New FileInformation(fullPath)
            _listenerName = lName
            _sessionStarted = sessionStart
            _logFileType = type
            _channelName = chName
        End Sub

#End Region

#Region "Sub"
        ''' <summary>
        ''' Returns True once a reader is open, and False when there is no file information.
        ''' FileShare.ReadWrite lets the file be opened while another process still holds it open
        ''' for writing.
        ''' </summary>
        Public Function OpenLogFile()

            If _fileInfo IsNot Nothing Then
                _logFileStreamReader = New StreamReader(
File.Open(_fileInfo.FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                ' The reader finds the encoding from the byte order mark at the start (the game
                ' writes chat logs in UTF-16), before the tail reads on from the end.
                _logFileStreamReader.Peek()
                ' Drops the characters that Peek pulled into the buffer, so the next read does not
                ' return them.
                _logFileStreamReader.DiscardBufferedData()
                ' The baseline is the length at open time, so existing content counts as already
                ' seen and HasLengthChanged stays False until the file grows.
                _previousStreamLength = _logFileStreamReader.BaseStream.Length
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns True when there was nothing to close or closing succeeded. If Close or Dispose
        ''' throws, it returns False and the reader field stays set, so IsFileOpened remains True.
        ''' </summary>
        Public Function CloseLogFile()
            If _logFileStreamReader IsNot Nothing Then

                Try
                    _logFileStreamReader.Close()
                    _logFileStreamReader.Dispose()
                    _logFileStreamReader = Nothing
                Catch ex As Exception
                    Return False
                End Try
            End If
            Return True
        End Function

#End Region

#Region "Functions"
        Public Overrides Function ToString() As String
            Return String.Format("{0}", _channelName)
        End Function
#End Region

    End Class
End Namespace
