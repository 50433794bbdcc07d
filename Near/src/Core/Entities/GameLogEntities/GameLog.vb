' Holds one classified game log message, with the listener name, a separate game log timestamp and
' flags marking which kind of spawn it reports. TimeStamp is set to local now when the object is
' created; it alone drives sorting and ElapsedTime. Instances sort newest first. The setters here
' raise no property change notifications, so bound views do not update when a value is replaced
' later.
Imports Talmedor.Util

Namespace Core.Entities.GameLogEntities
    Public Class GameLog
        Inherits NotifyPropertyChangedExtObject
        Implements IComparable(Of GameLog)


        Public Function CompareTo(other As GameLog) As Integer Implements IComparable(Of GameLog).CompareTo
            ' Sorts in reverse chronological order, so a later TimeStamp comes first, e.g. 12:05
            ' before 12:00. Equal stamps compare as 0, which leaves their relative order unfixed
            ' by this comparison.
            If TimeStamp > other.TimeStamp Then Return -1
            If TimeStamp < other.TimeStamp Then Return 1
            Return 0
        End Function


        Private _Message As String
        Public Property Message As String
            Set(value As String)
                _Message = value
            End Set
            Get
                Return _Message
            End Get
        End Property

        Private _GameLogListener As String
        Public Property GameLogListener As String
            Set(value As String)
                _GameLogListener = value
            End Set
            Get
                Return _GameLogListener
            End Get
        End Property

        ''' <summary>
        ''' Kept separately from TimeStamp; sorting and ElapsedTime never read it.
        ''' </summary>
        Private _GameLogTimeStamp As DateTime
        Public Property GameLogTimeStamp As DateTime
            Set(value As DateTime)
                _GameLogTimeStamp = value
            End Set
            Get
                Return _GameLogTimeStamp
            End Get
        End Property

        Private _Classification As Enums.GameLogMessageType
        Public Property Classification As Enums.GameLogMessageType
            Set(value As Enums.GameLogMessageType)
                _Classification = value
            End Set
            Get
                Return _Classification
            End Get
        End Property

        Private _TimeStamp As Date
        Public Property TimeStamp As Date
            Set(value As Date)
                _TimeStamp = value
            End Set
            Get
                Return _TimeStamp
            End Get
        End Property

        Public ReadOnly Property ElapsedTime As Double
            Get
                ' Seconds since TimeStamp, recomputed on every read using local time on both
                ' sides; the result is negative if TimeStamp has been set to a future time.
                Return (Date.Now - TimeStamp).TotalSeconds
            End Get
        End Property

        Private _IsCapitalSpawnMsg As Boolean
        Public Property IsCapitalSpawnMsg As Boolean
            Set(value As Boolean)
                _IsCapitalSpawnMsg = value
            End Set
            Get
                Return _IsCapitalSpawnMsg
            End Get
        End Property

        Private _IsCommanderSpawnMsg As Boolean
        Public Property IsCommanderSpawnMsg As Boolean
            Set(value As Boolean)
                _IsCommanderSpawnMsg = value
            End Set
            Get
                Return _IsCommanderSpawnMsg
            End Get
        End Property

        Private _IsOfficerSpawnMsg As Boolean
        Public Property IsOfficerSpawnMsg As Boolean
            Set(value As Boolean)
                _IsOfficerSpawnMsg = value
            End Set
            Get
                Return _IsOfficerSpawnMsg
            End Get
        End Property

        Private _IsHaulerSpawnMsg As Boolean
        Public Property IsHaulerSpawnMsg As Boolean
            Set(value As Boolean)
                _IsHaulerSpawnMsg = value
            End Set
            Get
                Return _IsHaulerSpawnMsg
            End Get
        End Property
        Public ReadOnly Property IsFactionSpawnMsg As Boolean
            Get
                ' True when any of the four spawn flags is set; SpawnClassificationStr is
                ' independent and is not consulted.
                Return IsCommanderSpawnMsg OrElse IsOfficerSpawnMsg OrElse IsHaulerSpawnMsg OrElse IsCapitalSpawnMsg
            End Get
        End Property

        Private _SpawnClassificationStr As String
        Public Property SpawnClassificationStr As String
            Set(value As String)
                _SpawnClassificationStr = value
            End Set
            Get
                Return _SpawnClassificationStr
            End Get
        End Property

        Public Sub New()
            ' Defaults TimeStamp to the creation time; setting it later changes both the sort
            ' position and ElapsedTime.
            TimeStamp = Date.Now()
        End Sub
    End Class
End Namespace
