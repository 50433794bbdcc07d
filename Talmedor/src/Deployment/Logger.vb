Imports System.IO
Imports System.Text.RegularExpressions
Imports Talmedor.Deployment.EventArguments
Imports Talmedor.FileSystem
Imports Talmedor.Util
Imports Talmedor.Util.Interfaces

Namespace Deployment

    ''' <summary>
    ''' The class serves as a way to represent a single log message. A single message only contains the text of the information to be logged and the time at which it
    ''' occured in the application's flow of execution.
    ''' </summary>
    Public Class LogMessage

        ''' <summary>
        ''' The time at which the messages was generated and thus logged.
        ''' </summary>
        ''' <value>A <see cref="System.DateTime"></see> which represents the time at which the message was generated and thus logged</value>
        Public ReadOnly Property LogTime As DateTime

        ''' <summary>
        ''' The newly created <see cref="LogMessage"/> is given its text and time.
        ''' </summary>
        ''' <param name="msg">The text of the new <see cref="LogMessage"/></param>
        ''' <param name="g">The groups that relate to the new <see cref="LogMessage"/></param>
        ''' <param name="logTime">The <see cref="System.DateTime"/> of the new <see cref="LogMessage"/></param>
        Public Sub New(ByVal msg As String, Optional ByVal g As Integer() = Nothing, Optional ByVal logTime As DateTime = Nothing)
            Message = msg
            _groups = g
            If logTime = Nothing Then
                Me.LogTime = DateTime.Now
            Else
                Me.LogTime = logTime
            End If
        End Sub

        Public ReadOnly Property Groups As Integer()
            Get
                Return _groups
            End Get
        End Property

        ''' <summary>
        ''' The text of the log message.
        ''' </summary>
        ''' <value>A <see cref="System.String"></see> that represents the text of the current log message</value>
        ''' <returns>A system String instance that contains the text of the log message</returns>
        Public ReadOnly Property Message As String

        ''' <summary>
        ''' The groups that relate to this message.
        ''' </summary>
        Private ReadOnly _groups As Integer()

        ''' <summary>
        ''' The function creates a string representation of the current <see cref="LogMessage"/>. An illustrative example:
        ''' <example>
        ''' <code>&lt;12-03-2013 20:36:10&gt;: LogMessage</code>
        ''' </example>
        ''' </summary>
        ''' <returns>A string representation of the current <see cref="LogMessage"/> instance</returns>
        Public Overrides Function ToString() As String
            Dim s As String = String.Empty
            If _groups IsNot Nothing Then
                For i = 0 To _groups.Count - 1
                    If i = _groups.Count - 1 Then
                        s += _groups(i).ToString()
                        Continue For
                    End If
                    s += _groups(i).ToString() + ", "
                Next
            End If
            If String.IsNullOrWhiteSpace(s) Then
                Return String.Format("<{0}>: {1}", Me.LogTime.ToString("dd-MM-yyyy HH':'mm':'ss"), Message)
            End If
            Return String.Format("<{0}>: {1} - {2}", Me.LogTime.ToString("dd-MM-yyyy HH':'mm':'ss"), Message, s)
        End Function

    End Class


    ''' <summary>
    ''' The <see cref="Logger"></see> class acts as a way to create logs for the application.
    ''' </summary>
    <Serializable()>
    Public Class Logger
        Implements IGroupManager

#Region "Fields"

        <NonSerialized()> _
        Private ReadOnly _groupsDictionary As New Dictionary(Of Integer, Util.Group)
        Private ReadOnly _currentLocation As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)

        ''' <summary>
        ''' The root directory of the logs files.
        ''' </summary>
        Private ReadOnly _root As String = "\Logs\"

        ''' <summary>
        ''' The name of the parent process of the logger. This property comes into play in cases when multiple applications are using the same logger. 
        ''' </summary>
        Private ReadOnly _applicationName As String = String.Empty

        ''' <summary>
        ''' The <see cref="FileSystem.FileInformation"/> for the current log file.
        ''' </summary>
        Private _currentLogFile As FileInformation

        ''' <summary>
        ''' The <see cref="StreamWriter"/> used to write log messages into the log file.
        ''' </summary>
        <NonSerialized()> _
        Private _streamWriter As StreamWriter

        ''' <summary>
        ''' A flag which controls the logging state of the logger.
        ''' </summary>
        Private _loggingEnabled As Boolean

#End Region

        ''' <summary>
        ''' The collection of groups. Each group must have a unique ID.
        ''' </summary>
        Private ReadOnly Property GroupsDictionary As Dictionary(Of Integer, Util.Group) Implements IGroupManager.GroupsDictionary
            Get
                Return _groupsDictionary
            End Get
        End Property

        ''' <summary>
        ''' Add a new group.
        ''' </summary>
        ''' <param name="g">The group to be added.</param>
        ''' <returns>Whether the group has been added successfully or not.</returns>
        Public Function TryAddGroup(ByVal g As Util.Group, Optional link As Boolean = True) As Boolean Implements IGroupManager.TryAddGroup
            If g Is Nothing Then Return False
            If Not GroupsDictionary.Keys.Contains(g.Id) Then
                GroupsDictionary.Add(g.Id, CType(g.Clone(), Util.Group))
                If link Then LinkGroups()
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Try to add a collection of groups to the group manager.
        ''' </summary>
        ''' <param name="groups">The collection of groups to be added.</param>
        ''' <returns>Whether all the groups have been added successfully.</returns>
        Public Function TryAddGroup(ByVal groups As IEnumerable(Of Util.Group), Optional link As Boolean = True) As Boolean Implements IGroupManager.TryAddGroup
            If groups Is Nothing Then Return False
            Dim allSuccess = True
            For Each g In groups
                If Not TryAddGroup(g, False) Then allSuccess = False
            Next
            If link Then LinkGroups()
            Return allSuccess
        End Function

        ''' <summary>
        ''' Try to remove a group.
        ''' </summary>
        ''' <returns>Whether the group has been removed successfully.</returns>
        Public Function TryRemoveGroup(ByVal id As Integer) As Boolean Implements IGroupManager.TryRemoveGroup
            Return _groupsDictionary.Remove(id)
        End Function

        ''' <summary>
        ''' Try to remove a group.
        ''' </summary>
        ''' <param name="g">The group to be removed.</param>
        ''' <returns>Whether the group has been removed successfully.</returns>
        Public Function TryRemoveGroup(ByVal g As Util.Group) As Boolean Implements IGroupManager.TryRemoveGroup
            For Each p In _groupsDictionary
                If p.Value = g Then
                    _groupsDictionary.Remove(p.Key)
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Identify whether the group of the child key is the group of the parent key or one of its descendants.
        ''' </summary>
        ''' <param name="cId">The key of the child group.</param>
        ''' <param name="pId">The key of the parent.</param>
        ''' <returns>Whether the group belonging to the <paramref name="cId"/> key is, or descends from, the group belonging to the <paramref name="pId"/> key. If
        ''' groups relating to keys do not exist, an <see cref="ArgumentOutOfRangeException"></see> is raised</returns>
        Public Function IsChildOrEqual(ByVal cId As Integer, ByVal pId As Integer) As Boolean Implements IGroupManager.IsChildOrEqual
            If Not _groupsDictionary.ContainsKey(cId) Then
                Throw New ArgumentOutOfRangeException("cId", String.Format("{0} is not a valid group id.", cId))
            End If
            If Not _groupsDictionary.ContainsKey(pId) Then
                Throw New ArgumentOutOfRangeException("pId", String.Format("{0} is not a valid group id.", pId))
            End If
            Dim cGrp = _groupsDictionary(cId)
            Dim pGrp = _groupsDictionary(pId)
            Return IsChildOrEqual(cGrp, pGrp)
        End Function

        ''' <summary>
        ''' Identify whether parent and child groups belong to one another. Two groups are considered to belong to one another if their IDs are equal, or
        ''' the parent group exists in the child's ancestors lineage.
        ''' </summary>
        ''' <param name="cg">The child group.</param>
        ''' <param name="pg">The parent group.</param>
        ''' <returns>Whether the <paramref name="cg"/> group is the <paramref name="pg"/> group or a child of it</returns>
        Public Function IsChildOrEqual(ByVal cg As Util.Group, ByVal pg As Util.Group) As Boolean Implements IGroupManager.IsChildOrEqual
            If cg Is Nothing Then Throw New ArgumentNullException("cg")
            If pg Is Nothing Then Throw New ArgumentNullException("pg")
            Dim ancestor = cg
            While ancestor IsNot Nothing
                If ancestor.Id = pg.Id Then Return True
                ancestor = ancestor.ParentGroup
            End While
            Return False
        End Function

        ''' <summary>
        ''' Link the groups by giving them their parent group references.
        ''' </summary>
        Private Sub LinkGroups() Implements IGroupManager.LinkGroups
            For Each pair In GroupsDictionary
                If pair.Value.ParentGroupId <> 0 AndAlso GroupsDictionary.ContainsKey(pair.Value.ParentGroupId) Then
                    pair.Value.ParentGroup = GroupsDictionary(pair.Value.ParentGroupId)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The current location of the <see cref="Logger"></see>.
        ''' </summary>
        ''' <value>A <see cref="System.String"></see> which represents the current location of the <see cref="Logger"></see></value>
        Public ReadOnly Property CurrentLocation As String
            Get
                Return _currentLocation
            End Get
        End Property

        ''' <summary>
        ''' The logging state of the <see cref="Logger"></see>. A <see cref="Logger"></see> instance is able to create its set of logs if and only if the value of this property
        ''' is equal to  the <b>True</b> value.
        ''' </summary>
        ''' <value>A <see cref="System.Boolean"></see> which represents the logging state of the <see cref="Logger"></see></value>
        Public Property LoggingEnabled As Boolean
            Get
                Return _loggingEnabled
            End Get
            Set(ByVal value As Boolean)
                If _loggingEnabled = value Then
                    Return
                End If
                _loggingEnabled = value
            End Set
        End Property

        ''' <summary>
        ''' Whenever a new <see cref="LogMessage"/> is added into the storage, this event is fired.
        ''' </summary>
        Public Event NewLogMessage(ByVal sender As Object,
                                   ByVal e As LogMessageEventArgs)

        ''' <summary>
        ''' An instance of the <see cref="Logger"></see> class is constructed with the location of its log's root directory. 
        ''' </summary>
        Public Sub New(
            Optional ByVal groups As IEnumerable(Of Util.Group) = Nothing,
            Optional appName As String = "",
            Optional ByVal root As String = "\Logs\",
            Optional ByVal loggingState As Boolean = True
        )
            _applicationName = appName
            _root = root
            TryAddGroup(groups, True)
            _loggingEnabled = loggingState
        End Sub

        ''' <summary>
        ''' Sets the logging to the active state.
        ''' </summary>
        Public Sub EnableLogging()
            _loggingEnabled = True
        End Sub

        ''' <summary>
        ''' Sets the logging to the disabled state.
        ''' </summary>
        Public Sub DisableLogging()
            _loggingEnabled = False
        End Sub

        ''' <summary>
        ''' Update the log file information and existence, creating the file for the current day when it does not exist yet, and open the stream to it.
        ''' </summary>
        ''' <returns>Whether the log file was prepared and its stream opened successfully.</returns>
        Private Function UpdateOrCreateCurrentLogFile() As Boolean
            _currentLogFile = GetFileInfo(DateTime.Now)
            If Not _currentLogFile.Exists Then
                If Not _currentLogFile.ParentDirectoryExists Then
                    _currentLogFile.CreateParentDirectory()
                End If
                File.Create(_currentLogFile.FullPath).Dispose()
            End If
            Return SwitchStreams()
        End Function

        ''' <summary>
        ''' The reason for the existence of this procedure relates to the fact that <see cref="Logger"></see>s work with date variable change. Once, the date changes the
        ''' logger will create a new log file for that day and will write the new log message in it.
        ''' </summary>
        Private Function SwitchStreams() As Boolean
            If _streamWriter IsNot Nothing AndAlso _streamWriter.BaseStream IsNot Nothing Then
                _streamWriter.Close()
                _streamWriter = Nothing
            End If
            Try
                _streamWriter = New StreamWriter(File.Open(_currentLogFile.FullPath, FileMode.Append, FileAccess.Write))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function


        Public Function Log(ByVal msg As String, ByVal ParamArray groups As Integer()) As Boolean
            Dim dispatcher = System.Windows.Application.Current?.Dispatcher
            If dispatcher Is Nothing Then Return Log(New LogMessage(msg, groups))
            Return dispatcher.Invoke(Function() Log(New LogMessage(msg, groups)))
        End Function

        ''' <summary>
        ''' Creates a log message to be stored in the current log file.
        ''' </summary>
        ''' <param name="msg">A <see cref="LogMessage"></see> representation of the log message to be added. If this value is Nothing, the return value of the method will be False</param>
        ''' <returns>True if logging is disabled or the message was written to the log file, else False if the message is Nothing or the log file could not be prepared.</returns>
        Public Function Log(ByVal msg As LogMessage) As Boolean
            If Not _loggingEnabled Then
                Return True
            ElseIf msg Is Nothing Then
                Return False
            ElseIf UpdateOrCreateCurrentLogFile() Then
                _streamWriter.WriteLine(msg.ToString())
                _streamWriter.Flush()
                RaiseEvent NewLogMessage(Me, New LogMessageEventArgs(msg))
                Return True
            Else
                Return False
            End If
        End Function

        Private Function GetFileInfo(ByVal d As DateTime) As FileInformation
            Dim curDateStr = $"{d.Day}-{d.Month}-{d.Year}"
            If String.IsNullOrWhiteSpace(_applicationName) Then
                Return New FileInformation(_currentLocation + _root + curDateStr + ".txt")
            End If
            Return New FileInformation(_currentLocation + _root + _applicationName + " " + curDateStr + ".txt")
        End Function

        Public Function GetLogMsgsToday() As List(Of LogMessage)
            Return If(_currentLogFile Is Nothing, New List(Of LogMessage), GetLogMsgs(TimeSpan.Zero))
        End Function

        ''' <summary>
        ''' Function which converts the stored messages within a text file in the <see cref="Logger"/>'s root into a list of messages. The function opens the text file
        ''' which corresponds to the date of the file. If the time span functions takes in is greater than <see cref="TimeSpan.Zero"/>, a file corresponding to a previous
        ''' point in time will be opened instead, namely the log file of the day on which the current time minus <paramref name="ts"/> falls.
        ''' </summary>
        ''' <param name="ts">A <see cref="TimeSpan"/> unit which associates with how far in the past does the file we wish to open corresponds</param>
        ''' <returns>The messages that could be parsed from the log file.</returns>
        Public Function GetLogMsgs(ByVal ts As TimeSpan) As List(Of LogMessage)
            Dim fi = GetFileInfo(DateTime.Now - ts)
            Dim output = New List(Of LogMessage)
            If Not fi.Exists Then Return output
            Using fs = File.Open(fi.FullPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sr = New StreamReader(fs)
                    While Not sr.EndOfStream
                        Dim line As LogMessage = Parse(sr.ReadLine())
                        If line IsNot Nothing Then output.Add(line)
                    End While
                End Using
            End Using
            Return output
        End Function

        ''' <summary>
        ''' <para>
        ''' Function which converts a string object into a <see cref="LogMessage"/> instance. The function's values of success is whether the function actually returned a non-null
        ''' reference. Since the parsing expects a specific log message format, we want to be able to singe out the cases in which the string could not be parsed.
        ''' </para>
        ''' </summary>
        ''' <param name="logMsgLine">The string we want to convert into a <see cref="LogMessage" /> instance</param>
        ''' <returns>A parsed <see cref="LogMessage"></see> if the parsing can be accomplished, else a Nothing reference.</returns>
        ''' <remarks>
        ''' <para>
        ''' The function expects a specific <see cref="LogMessage.ToString()"></see> output. An illustrative example:
        ''' <example><code>&lt;12-03-2013 20:36:10&gt;: LogMessage - 1, 2</code></example>
        ''' </para>
        ''' </remarks>
        Public Shared Function Parse(logMsgLine As String) As LogMessage
            Dim rg = PatternsTable("LogMessage").Match(logMsgLine)
            If Not rg.Success Then Return Nothing
            Dim timestamp = rg.Groups("TimeStamp").Value
            Dim dt As DateTime = Nothing
            Dim message As String = String.Empty
            Dim groups = New List(Of Integer)
            If Not DateTime.TryParseExact(timestamp, "dd-MM-yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then Return Nothing
            If rg.Groups("Message") IsNot Nothing Then message = rg.Groups("Message").Value
            If rg.Groups("Groups").Success Then
                Dim gStrs = rg.Groups("Groups").Value.Split(",")
                For Each gStr In gStrs
                    groups.Add(CInt(gStr))
                Next
            End If
            Return New LogMessage(message, groups.ToArray(), dt)
        End Function

        ''' <summary>
        ''' The <see cref="Logger"></see>s need to create a <see cref="FileStream"></see> instance for the log file in order to write messages to the log. In order to prevent the preservation
        ''' of a handle of the log file after the <see cref="Logger"></see> is done for the day, it is vital that when the application is closing, we grant extra time for the logger
        ''' to release the <see cref="StreamWriter"/> resource. This gives the logger the power to release the handle to the log file in a seamless fashion, without forcing it to free
        ''' its resources before the garbage collector does.
        ''' </summary>
        Public Sub OnClosing()
            If _streamWriter IsNot Nothing AndAlso _streamWriter.BaseStream IsNot Nothing Then
                _streamWriter.Close()
                _streamWriter = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Returns a string representation of the <see cref="Logger"></see>. The function yields the name with which the current log file is saved as.
        ''' </summary>
        ''' <returns>A string representation of the <see cref="Logger"></see> instance.</returns>
        ''' <remarks>To be used as a point of realization of the linkage between the <see cref="Logger"></see> and the physically stored log file.</remarks>
        Public Overrides Function ToString() As String
            Return If(_currentLogFile Is Nothing, String.Empty, _currentLogFile.NameAndExtension)
        End Function

        Private Shared ReadOnly PatternsTable As New Dictionary(Of String, Regex) From {
                {"LogMessage", New Regex("^\<(?<TimeStamp>.*)\>: (?<Message>.*?)( - (?<Groups>\d+(, \d+)*))?$", RegexOptions.Compiled)}
            }
    End Class


End Namespace
