Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Essence.Tables.Map
Imports Exceptionless
Imports Near.Core.Entities
Imports Near.Models

Namespace Core
Partial Public Class ChatLogsManager
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Members/Properties"
#Region "Members"
    Private Const _appName As String = "N.E.A.R. 2"
#End Region


#End Region

#Region "Methods"
#Region "Implemented From Interfaces"

#End Region

#Region "Overriden From Base Class"

#End Region

    ''' <summary>
    ''' Reads a local chat log in full and extracts the solar system id, channel name, listener,
    ''' session start and latest system change. Returns Nothing if the file cannot be opened, is
    ''' empty, belongs to a character not in lNames, or has no resolvable system change.
    ''' </summary>
    Public Function ParseLocalLogFile(ByVal filePath As String,
                                      Optional ByRef lNames As List(Of Listener) = Nothing) As Entities.LogFileInfo
        ' Creating a file stream to read from the log file.
        Dim chatLogFs As FileStream = Nothing

        ' Allows up to 3 open attempts, 50 ms apart. The loop ends when limit reaches 0, either
        ' after a successful open or after the third failure.
        Dim limit As UInt32 = 3

        Do
            Try
                ' FileShare.ReadWrite lets the file be opened while the game still has it open for
                ' writing.
                chatLogFs = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                limit = 0
            Catch ex As Exception
                Threading.Thread.Sleep(50)
                limit -= 1UI
                Log(String.Format("Local file stream couldn't be created... - {0}", ex.Message))
            End Try
        Loop Until limit = 0UI

        ' chatLogFs is only still Nothing here if all three attempts failed.
        If chatLogFs Is Nothing Then
            Log("Local file stream couldn't be created after retrying 3 times...")
            Return Nothing
        End If

        ' Creating a List(Of String) object to store the log data read from the stream.
        Dim logDataList As New List(Of String)

        ' Reading the file through the stream.
        Using chatLogSR As New StreamReader(chatLogFs)
            ' If file is empty just exit the function with returning Nothing. 
            If chatLogSR.BaseStream.Length = 0L Then
                ' Returning inside Using still disposes the reader, which also closes the
                ' underlying file stream.
                Return Nothing
            End If

            Do Until chatLogSR.EndOfStream
                ' Read a line from the file stream.
                logDataList.Add(chatLogSR.ReadLine)
            Loop
        End Using

        ' Defining the variables that will be parsed from the log file. 
        Dim channelID As Int64 ' Solar System's Id where the log file has been created in.
        Dim channelName As String = Nothing ' Channel name where the logs are tailed.
        Dim listenerName As String = Nothing ' Listener character name who creates the logs.
        Dim sessionStartDate As Date = Nothing ' The session start time of listener.
        Dim lSolarSystems As New List(Of String)

        ' Regex match object to store the state and results.
        Dim rMatchLCID As Match
        Dim rMatchCN As Match
        Dim rMatchLN As Match
        Dim rMatchSSD As Match
        Dim matchCI As Boolean
        Dim matchCN As Boolean
        Dim matchLN As Boolean
        Dim matchSSD As Boolean
        Dim rMatchLSC As Match

        ' The probes run in a fixed order, and a header match ends work on that line with Continue
        ' For. A line that matches a header pattern is therefore never tested by the later probes,
        ' including the system-change probe. Each header keeps its first match, because its probe
        ' is skipped once found.
        For Each line As String In logDataList

            ' If line is empty just bypass this line.
            If String.IsNullOrWhiteSpace(line) Then Continue For

            ' Probing the data read from the log files if the Channel ID value can be found. If found, assigning it to
            ' the channelId variable.
            If Not matchCI Then
                Try
                    rMatchLCID = _patternsTable.Item("LocalChannelIdPattern").Match(line)
                    If rMatchLCID.Success Then
                        ' Uses en-US with NumberStyles.Number, so group separators are accepted.
                        ' For example, "1,234" parses as 1234.
                        If Not Int64.TryParse(rMatchLCID.Groups.Item("SolarSystemId").Value,
                                              NumberStyles.Number,
                                              New CultureInfo("en-US"),
                                              channelID) Then
                            ' This exception is not a RegexMatchTimeoutException, so the catch
                            ' below does not handle it and it leaves the method.
                            Throw New Exception("Invalid string number format.")
                        End If
                        matchCI = True
                        Continue For
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ' A timeout is logged locally and also sent to Exceptionless at Debug level.
                    ' The line then continues to the next probe instead of being skipped.
                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' Probing the data read from the log files if the Channel Name value can be found. If found, assigning it to
            ' the channelName variable.
            If Not matchCN Then
                Try
                    rMatchCN = _patternsTable.Item("ChannelNamePattern").Match(line)
                    If rMatchCN.Success Then
                        channelName = rMatchCN.Groups.Item("ChannelName").Value
                        matchCN = True
                        Continue For
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' Probing the data read from the log files if the Listener Name value can be found. If found, assigning 
            ' it to the listenerName variable.
            If Not matchLN Then
                Try
                    rMatchLN = _patternsTable.Item("ListenerPattern").Match(line)
                    If rMatchLN.Success Then
                        listenerName = rMatchLN.Groups.Item("Name").Value

                        ' Control to check if the file belongs to an available listener character.
                        If lNames IsNot Nothing Then
                            Dim isMatch1 As Boolean = False

                            ' Checking if the content of the log file belongs to a recognized/available listener 
                            ' character.
                            For Each listenerItem In lNames
                                If listenerItem.CharacterName = listenerName Then
                                    isMatch1 = True
                                    Exit For
                                End If
                            Next

                            ' If the log file doesn't belong to a recognized/available listener character, then 
                            ' return a null value for this log file.
                            If Not isMatch1 Then
                                Return Nothing
                            End If
                        End If

                        matchLN = True
                        Continue For
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' Probing the data read from the log files if the Session Start text can be found. If found, assigning it 
            ' to the sessionStartDate variable.
            If Not matchSSD Then
                Try
                    rMatchSSD = _patternsTable.Item("SessionStartPattern").Match(line)
                    If rMatchSSD.Success Then
                        ' ParseExact throws a FormatException on a value that doesn't fit the
                        ' format. Only regex timeouts are caught here, so that exception leaves
                        ' the method.
                        sessionStartDate = Date.ParseExact(s:=rMatchSSD.Groups.Item("SessionStart").Value,
                                                           format:="yyyy.MM.dd HH:mm:ss",
                                                           provider:=CultureInfo.InvariantCulture)
                        matchSSD = True
                        Continue For
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' Probing the data read from the log files if the Local System changed string can be found. 
            ' If found, adding it to the lSolarSystems list.
            Try
                ' This probe runs on every line, with no found flag, so every system change in the
                ' file is collected. The last one is taken as the current system.
                rMatchLSC = _patternsTable.Item("LocalSystemChangedPattern").Match(line)
                If rMatchLSC.Success Then
                    lSolarSystems.Add(rMatchLSC.Groups.Item("SolarSystemName").Value)
                End If
            Catch ex As RegexMatchTimeoutException
                Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                  ex.MatchTimeout.TotalSeconds,
                                  ex.Pattern,
                                  ex.Input))

                ExceptionlessClient.Default.CreateLog(_appName,
                                                      String.Format(
                                                          "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                          ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                      Logging.LogLevel.Debug).Submit()
            End Try
        Next

        ' The result of TryFind is not checked. If no id line matched, channelID is still 0 and
        ' channelIdSs stays Nothing when no system has that id.
        Dim channelIdSs As SolarSystem = Nothing
        _myCore.Browser.TryFind(Essence.Core.Enums.DataTables.SolarSystems,
                                channelID,
                                channelIdSs)

        Dim curSs As SolarSystem = Nothing
        ' Returns a LocalLogFileInfo only when at least one system change was found and the latest
        ' name resolves. Otherwise the result is Nothing even if all headers matched. This means
        ' any LocalLogFileInfo from here always has a non-null CurrentSolarSystem.
        If lSolarSystems.Count <> 0 AndAlso
           _myCore.Browser.TryFindSolarSystemByName(lSolarSystems(lSolarSystems.Count - 1),
                                                    curSs) Then
            ' Populating a LogFileInfo object with the data parsed from the log.
            Return New LocalLogFileInfo(filePath,
                                        listenerName,
                                        sessionStartDate,
                                        channelIdSs,
                                        channelName,
                                        curSs)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads an intel chat log header: channel name, listener and session start. Returns Nothing
    ''' only if the file cannot be opened, is empty, or belongs to a character not in lNames.
    ''' </summary>
    Public Function ParseLogFile(ByVal filePath As String, Optional ByRef lNames As List(Of Listener) = Nothing) _
    As Entities.LogFileInfo
        ' Creating a file stream to read from the log file.
        Dim chatLogFs As FileStream = Nothing
        Try
            chatLogFs = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Catch ex As Exception
            Log(String.Format("Chat log file failed to open: {0} - {1}", filePath, ex.Message))
        End Try
        If chatLogFs Is Nothing Then
            Return Nothing
        End If

        ' Creating a List(Of String) object to store the log data read from the stream.
        Dim logDataList As New List(Of String)

        ' Reading the file through the stream.
        Using chatLogSR As New StreamReader(chatLogFs)
            ' If file is empty just exit the function with returning Nothing. 
            If chatLogSR.BaseStream.Length = 0L Then
                Return Nothing
            End If

            Do Until chatLogSR.EndOfStream
                ' Read a line from the file stream.
                logDataList.Add(chatLogSR.ReadLine)
            Loop
        End Using

        ' Defining the variables that will be parsed from the log file. 
        Dim channelName As String = Nothing ' Channel bane where the logs tailed.
        Dim listenerName As String = Nothing ' Listener character name who creates the logs.
        Dim sessionStartDate As Date = Nothing ' The session start time of listener.

        ' Regex match object to store the state and results.
        Dim rMatchCN As Match
        Dim rMatchLN As Match
        Dim rMatchSSD As Match
        Dim matchCN As Boolean
        Dim matchLN As Boolean
        Dim matchSSD As Boolean

        For Each line As String In logDataList
            ' If line is empty just bypass this line.
            If String.IsNullOrWhiteSpace(line) Then Continue For

            ' Probing the data read from the log files if the Channel Name value can be found. If found, assigning it to
            ' the channelName variable.
            If Not matchCN Then
                Try
                    rMatchCN = _patternsTable.Item("ChannelNamePattern").Match(line)
                    If rMatchCN.Success Then
                        channelName = rMatchCN.Groups.Item("ChannelName").Value
                        matchCN = True
                        Continue For
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' Probing the data read from the log files if the Listener Name value can be found. If found, assigning it 
            ' to the listenerName variable. 
            If Not matchLN Then
                Try
                    rMatchLN = _patternsTable.Item("ListenerPattern").Match(line)
                    If rMatchLN.Success Then
                        listenerName = rMatchLN.Groups.Item("Name").Value

                        ' Control to check if the file belongs to an available listener character.
                        If lNames IsNot Nothing Then
                            Dim isMatch1 As Boolean = False

                            ' Checking if the content of the log file belongs to a recognized/available listener 
                            ' character.
                            For Each listenerItem In lNames
                                If listenerItem.CharacterName = listenerName Then
                                    isMatch1 = True
                                    Exit For
                                End If
                            Next

                            ' If the log file doesn't belong to a recognized/available listener character, then 
                            ' return a null value  for this log file.
                            If Not isMatch1 Then
                                Return Nothing
                            End If
                        End If

                        matchLN = True
                        Continue For
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' Probing the data read from the log files if the Session Start text can be found. If found, assigning it 
            ' to the sessionStartDate variable.
            If Not matchSSD Then
                Try
                    rMatchSSD = _patternsTable.Item("SessionStartPattern").Match(line)
                    If rMatchSSD.Success Then
                        ' Unlike the local and game log parsers, a session start that fails to
                        ' parse is not an error here. The flag stays False, and later lines are
                        ' still probed for a valid one.
                        If Date.TryParseExact(s:=rMatchSSD.Groups.Item("SessionStart").Value,
                                          format:="yyyy.MM.dd HH:mm:ss",
                                          provider:=CultureInfo.InvariantCulture,
                                          style:=DateTimeStyles.AssumeLocal,
                                          result:=sessionStartDate) Then
                            matchSSD = True
                            Continue For
                        End If
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' If all the wanted regex matches are done, then exit the For-Each loop to improve the performance. 
            If matchSSD AndAlso matchCN AndAlso matchLN Then
                Exit For
            End If
        Next

        ' Populating a LogFileInfo object with the data parsed from the log.
        Return New LogFileInfo(filePath,
                               listenerName,
                               sessionStartDate,
                               channelName,
                               Enums.LogFileTypes.Intel)
    End Function

    ''' <summary>
    ''' Same as ParseLogFile, but for game logs, which identify the channel with a different pattern
    ''' and are tagged as GameLog.
    ''' </summary>
    Public Function ParseGameLogFile(ByVal filePath As String, Optional ByRef lNames As List(Of Listener) = Nothing) _
    As Entities.LogFileInfo
        ' Creating a file stream to read from the log file.
        Dim chatLogFs As FileStream = Nothing
        Try
            chatLogFs = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Catch ex As Exception
            Log(String.Format("Game log file failed to open: {0} - {1}", filePath, ex.Message))
        End Try
        If chatLogFs Is Nothing Then
            Return Nothing
        End If

        ' Creating a List(Of String) object to store the log data read from the stream.
        Dim logDataList As New List(Of String)

        ' Reading the file through the stream.
        Using chatLogSR As New StreamReader(chatLogFs)
            ' If file is empty just exit the function with returning Nothing. 
            If chatLogSR.BaseStream.Length = 0L Then
                Return Nothing
            End If

            Do Until chatLogSR.EndOfStream
                ' Read a line from the file stream.
                logDataList.Add(chatLogSR.ReadLine)
            Loop
        End Using

        ' Defining the variables that will be parsed from the log file. 
        Dim channelName As String = Nothing ' Channel bane where the logs tailed.
        Dim listenerName As String = Nothing ' Listener character name who creates the logs.
        Dim sessionStartDate As Date = Nothing ' The session start time of listener.

        ' Regex match object to store the state and results.
        Dim rMatchCN As Match
        Dim rMatchLN As Match
        Dim rMatchSSD As Match
        Dim matchCN As Boolean
        Dim matchLN As Boolean
        Dim matchSSD As Boolean

        For Each line As String In logDataList
            ' If line is empty just bypass this line.
            If String.IsNullOrWhiteSpace(line) Then Continue For

            ' Probing the data read from the log files if the Channel Name value can be found. If found, assigning it to
            ' the channelName variable.
            If Not matchCN Then
                Try
                    ' Game logs use GamelogNamePattern instead of ChannelNamePattern. The header
                    ' word of every client language names the one channel listeners subscribe
                    ' to, "GameLog".
                    rMatchCN = _patternsTable.Item("GamelogNamePattern").Match(line)
                    If rMatchCN.Success Then
                        channelName = "GameLog"
                        matchCN = True
                        Continue For
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' Probing the data read from the log files if the Listener Name value can be found. If found, assigning it 
            ' to the listenerName variable. 
            If Not matchLN Then
                Try
                    rMatchLN = _patternsTable.Item("ListenerPattern").Match(line)
                    If rMatchLN.Success Then
                        listenerName = rMatchLN.Groups.Item("Name").Value

                        ' Control to check if the file belongs to an available listener character.
                        If lNames IsNot Nothing Then
                            Dim isMatch1 As Boolean = False

                            ' Checking if the content of the log file belongs to a recognized/available listener 
                            ' character.
                            For Each listenerItem In lNames
                                If listenerItem.CharacterName = listenerName Then
                                    isMatch1 = True
                                    Exit For
                                End If
                            Next

                            ' If the log file doesn't belong to a recognized/available listener character, then 
                            ' return a null value  for this log file.
                            If Not isMatch1 Then
                                Return Nothing
                            End If
                        End If

                        matchLN = True
                        Continue For
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' Probing the data read from the log files if the Session Start text can be found. If found, assigning it 
            ' to the sessionStartDate variable.
            If Not matchSSD Then
                Try
                    rMatchSSD = _patternsTable.Item("SessionStartPattern").Match(line)
                    If rMatchSSD.Success Then
                        sessionStartDate = Date.ParseExact(s:=rMatchSSD.Groups.Item("SessionStart").Value,
                                                           format:="yyyy.MM.dd HH:mm:ss",
                                                           provider:=CultureInfo.InvariantCulture)
                        matchSSD = True
                        Continue For
                    End If
                Catch ex As RegexMatchTimeoutException
                    Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                      ex.MatchTimeout.TotalSeconds,
                                      ex.Pattern,
                                      ex.Input))

                    ExceptionlessClient.Default.CreateLog(_appName,
                                                          String.Format(
                                                              "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                              ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                          Logging.LogLevel.Debug).Submit()
                End Try
            End If

            ' If all the wanted regex matches are done, then exit the For-Each loop to improve the performance. 
            If matchSSD AndAlso matchCN AndAlso matchLN Then
                Exit For
            End If
        Next

        ' Populating a LogFileInfo object with the data parsed from the log.
        Return New LogFileInfo(filePath,
                               listenerName,
                               sessionStartDate,
                               channelName,
                               Enums.LogFileTypes.GameLog)
    End Function

    ''' <summary>
    ''' Rereads the whole local log from the start and re-derives the current system from the last
    ''' change line. lfi must be a LocalLogFileInfo with CurrentSolarSystem set, or the cast or name
    ''' comparison throws.
    ''' </summary>
    Public Sub SyncLocalLogfile(ByVal lfi As LogFileInfo)
        Dim logEntries As New List(Of String)

        Dim rMatchLSC As Match

        With lfi.LogFileStreamReader
            .BaseStream.Position = 0L
            Do Until .EndOfStream
                logEntries.Add(.ReadLine)
            Loop

            ' Recording the length after a full read makes the next incremental pass start at the
            ' end, so lines read here are not processed again.
            lfi.PreviousStreamLength = .BaseStream.Length
        End With

        Dim lSolarSystems As New List(Of String)
        For Each line As String In logEntries
            Try
                rMatchLSC = _patternsTable.Item("LocalSystemChangedPattern").Match(line)
                If rMatchLSC.Success Then
                    lSolarSystems.Add(rMatchLSC.Groups.Item("SolarSystemName").Value)
                End If
            Catch ex As RegexMatchTimeoutException
                Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                  ex.MatchTimeout.TotalSeconds,
                                  ex.Pattern,
                                  ex.Input))

                ExceptionlessClient.Default.CreateLog(_appName,
                                                      String.Format(
                                                          "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                          ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                      Logging.LogLevel.Debug).Submit()
            End Try
        Next

        Dim curSs As SolarSystem = Nothing
        If lSolarSystems.Count <> 0 AndAlso
           _myCore.Browser.TryFindSolarSystemByName(lSolarSystems(lSolarSystems.Count - 1),
                                                    curSs) Then
            ' Compares by name and only assigns and logs when the system actually differs.
            If DirectCast(lfi, LocalLogFileInfo).CurrentSolarSystem.Name <> curSs.Name Then
                Log(String.Format("Local log current system synced to: {0}", curSs.Name))
                DirectCast(lfi, LocalLogFileInfo).CurrentSolarSystem = curSs
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads text appended since the last pass, splits it into complete lines and routes each line
    ''' by log type. Any unterminated tail is left for the next pass.
    ''' </summary>
    Public Sub ParseChangedLogFile(ByVal logFile As LogFileInfo,
                                   ByVal logOfListener As Listener)

        ' Creating a List(Of String) object to store the log data read from the stream.
        Dim logDataList As New List(Of String)

        Dim rMatchLSC As Match

        ' Read new entries and add to the data list
        Dim index As Integer
        Dim [partial] As New StringBuilder
        With logFile.LogFileStreamReader
            ' Starts where the previous pass stopped, so only text appended since then is read.
            .BaseStream.Position = logFile.PreviousStreamLength

            Dim tempChar As Integer
            Do Until .EndOfStream
                tempChar = .Read
                index += 1

                ' Only CR (13) ends a line. LF (10) just resets the index, so a CRLF pair yields
                ' exactly one entry. The byte order mark (U+FEFF) is skipped so it never reaches
                ' the line text.
                Select Case tempChar
                    Case 13
                        ' Resetting the partial log data.
                        If [partial].Length <> 0 AndAlso [partial].ToString <> "<br><br>" Then
                            logDataList.Add([partial].ToString)
                        End If
                        [partial].Clear()
                        ' Resetting the character index.
                        index = 0

                    Case 10
                        ' Resetting the character index.
                        index = 0

                    Case 65279
                        ' Do nothing

                    Case Else
                        [partial].Append(ChrW(tempChar))

                End Select
            Loop

            If [partial].Length <> 0 Then
                ' After 25 passes in a row that end on an unterminated line, the partial text is
                ' dropped. The whole stream is then treated as consumed, so a line that never gets
                ' its CR cannot stall the reader forever.
                If _partialRetry >= 25 Then
                    logFile.PreviousStreamLength = .BaseStream.Length
                    _partialRetry = 0
                Else
                    ' Resetting the stream position to the beginning point of the partial content,
                    ' by its length in bytes (two per character in the UTF-16 chat logs).
                    .BaseStream.Position -= .CurrentEncoding.GetByteCount([partial].ToString)
                    logFile.PreviousStreamLength = .BaseStream.Position

                    Log(String.Format("Partial chat log line encountered: '{0}' - {1}", [partial].ToString, logFile.ChannelName))
                    _partialRetry += 1
                End If
            Else
                ' Everything read ended on a line break, so the next pass starts at the current
                ' end and the retry counter starts over.
                logFile.PreviousStreamLength = .BaseStream.Length
                _partialRetry = 0
            End If

        End With

        ' Lines are only dispatched after the stream position and retry bookkeeping are settled.
        For Each line As String In logDataList

            ' Determining if the logfile type is parsed for intels or local system changes.
            Select Case logFile.LogFileType
                Case Enums.LogFileTypes.Local

                    ' Probing if the current line contains the local system changed text.
                    Try
                        rMatchLSC = _patternsTable.Item("LocalSystemChangedPattern").Match(line)
                        If rMatchLSC.Success Then
                            Dim curSs As SolarSystem = Nothing
                            If _myCore.Browser.TryFindSolarSystemByName(
                                rMatchLSC.Groups.Item("SolarSystemName").Value,
                                curSs) Then
                                ' The current system is set before ChangeLocal so the intel
                                ' manager sees the new value. If a batch holds several changes,
                                ' each one is applied in order and the last one stands.
                                DirectCast(logFile, LocalLogFileInfo).CurrentSolarSystem = curSs
                                ' Is compares references, so only the exact Listener instance held
                                ' as active counts.
                                If logOfListener Is _listeners.ActiveListener Then
                                    ' If the chat log belongs to the active listener only then
                                    ' call the intel manager to change the local parameters of 
                                    ' intel manager.
                                    _intelMngr.ChangeLocal(DirectCast(logFile, LocalLogFileInfo))
                                End If
                                ' Positions are updated for every listener, active or not. The
                                ' flag records whether this one is the active listener.
                                _intelMngr.UpdateCharacterPosition(New CharacterPosition(
                                                                   DirectCast(logFile, LocalLogFileInfo) _
                                                                       .CurrentSolarSystem.Name, logOfListener.CharacterName,
                                                                       logOfListener Is _listeners.ActiveListener))
                            End If
                        End If
                    Catch ex As RegexMatchTimeoutException
                        Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                          ex.MatchTimeout.TotalSeconds,
                                          ex.Pattern,
                                          ex.Input))

                        ExceptionlessClient.Default.CreateLog(_appName,
                                                              String.Format(
                                                                  "Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'",
                                                                  ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input),
                                                              Logging.LogLevel.Debug).Submit()
                    End Try

                Case Enums.LogFileTypes.Intel
                    ' Probing if the current line is recognized as an intel. If recognized as an intel,
                    ' send intel to the intels manager to process.
                    ParseIntel(line, logFile)

                Case Enums.LogFileTypes.GameLog
                    ParseGameLog(line, logFile)

            End Select
        Next
    End Sub

#End Region
End Class
End Namespace
