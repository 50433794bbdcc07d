' Turns one chat-log line into an Intel record and hands it to _intelMngr when one of several
' parsers recognises it. ParseIntel drops MOTD lines and pulls the timestamp, sender and message
' from the generic pattern. It then skips text already seen in _previousMessagesDic and runs
' ParseLinks, ParseKills, ConvertRussianToDigits, ParseStatus, ParseFullRegex and ParseBruteForce
' in that order, stopping at the first parser that returns True. The parsers share the message
' text by reference, and each strips what it consumed, so later parsers see only the remainder and
' the partly filled Intel. Each regex step here catches RegexMatchTimeoutException, logs it
' locally and to Exceptionless, and carries on with the next step.
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports Exceptionless
Imports Exceptionless.Logging
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities
Imports Talmedor.Util

Namespace Core
Partial Public Class ChatLogsManager
    Inherits NotifyPropertyChangedExtObject

    ''' <summary>
    ''' Returns without adding intel when the line is a MOTD, has no message, or was already handled
    ''' through another listener; otherwise the parser chain decides whether an Intel reaches
    ''' _intelMngr.
    ''' </summary>
    Private Sub ParseIntel(logFileLine As String, logFile As LogFileInfo)

        Dim currentMatch As Match

        #Region "MOTD detection"
        ' The MOTD check comes before the dedupe dictionary, so MOTD lines never take a dictionary
        ' slot. A timeout here lets the line continue as an ordinary message.
        Try
            currentMatch = _patternsTable("MOTDPattern").Match(logFileLine)
            If currentMatch.Success Then
                Log(String.Format("Discarded intel: MOTD - {0}", logFile.ChannelName))
                Return
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
            ' No need to return or use the default parsing, just continue after logging.
        End Try
        #End Region

        Dim finalIntelMsg As String = Nothing
        ' Only the listener and channel come from the log file; the timestamp, sender, message and
        ' every parsed field are filled in below or by the parsers.
        Dim intel As New Intel With {.ChannelListener = logFile.ListenerName, .ChannelName = logFile.ChannelName}

        #Region "TimeStamp and msg hack"
        Try
            currentMatch = _intelPatternsTable("GenericMessagePattern").Match(logFileLine)
            If currentMatch.Success Then
                ' The timestamp must be in year.month.day hours:minutes:seconds form with a
                ' 24-hour clock under the invariant culture. On failure TryParseExact writes
                ' DateTime's default into IntelTimeStamp, and parsing still continues.
                If Not DateTime.TryParseExact(currentMatch.Groups("TimeStamp").Value, "yyyy.MM.dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Nothing, intel.IntelTimeStamp) Then
                    Log("Unable to parse the log date time...")
                    ExceptionlessClient.Default.CreateLog(_appName, $"Could not parse the log date time: '{logFileLine}'", LogLevel.Debug).Submit()
                End If
                ' An unknown group name gives an empty, unsuccessful Group rather than Nothing, so
                ' a missing group leaves an empty string here.
                If currentMatch.Groups("Name") IsNot Nothing Then
                    intel.IntelProviderName = currentMatch.Groups("Name").Value
                End If
                If currentMatch.Groups("Message") IsNot Nothing Then
                    ' Trailing whitespace is trimmed, so lines that differ only in trailing spaces
                    ' share one dedupe key.
                    finalIntelMsg = currentMatch.Groups("Message").Value.TrimEnd()
                End If
                intel.Message = finalIntelMsg
            End If

        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try

        ' This catches a non-matching line, a blank message and a timed-out match alike, because
        ' finalIntelMsg is still Nothing or blank in each case.
        If String.IsNullOrWhiteSpace(finalIntelMsg) Then
            Log(String.Format("Discarded msg: '{0}' - {1}", logFileLine, logFile.ChannelName))
            Return
        End If
        #End Region

        #Region "Intel already dealt with? lets ignore"
        Dim existingMsg As PreviousIntelMessage = Nothing
        ' Dedupe is keyed on the exact message text. If listener A stored "x" and listener B now
        ' sees "x", B's copy is dropped. If A sees "x" again, the old entry is removed and
        ' re-added below, so A's repeat is parsed again as new intel.
        If _previousMessagesDic.TryGetValue(finalIntelMsg, existingMsg) Then
            If existingMsg.ListenerName <> intel.ChannelListener Then
                ' Message was already parsed and dealt with no need to log it and use all this processing power.
                Return
            End If
            Dim tempObj As PreviousIntelMessage = Nothing
            ' TryRemove can fail when another thread has already removed the entry. That is only
            ' logged, and the TryAdd below then decides whether this thread continues.
            If Not _previousMessagesDic.TryRemove(finalIntelMsg, tempObj) Then
                Log("Failed to remove a previous message from the dictionary...")
            End If
        End If

        ' Strings are immutable, so previousMsg keeps the pre-parse text while the parsers
        ' reassign finalIntelMsg by reference. This lets the out-of-memory log show both the
        ' original and the parsed form.
        Dim previousMsg As String = finalIntelMsg
        ' The entry is stored before any parsing, so text that later fails every parser is still
        ' remembered. TryAdd fails when another thread added the same text after the lookup
        ' check above, and that thread is then left to handle it.
        If Not _previousMessagesDic.TryAdd(finalIntelMsg, New PreviousIntelMessage(finalIntelMsg, intel.ChannelListener)) Then
            Log("Failed to add the intel message to the dictionary...")
            Return
        End If
        #End Region

        ' Each parser takes finalIntelMsg ByRef and may shorten it. ParseLinks' return value is
        ' ignored, but if it leaves the message blank, ParseKills' blank check returns True and
        ' the chain ends without adding intel.
        Try

        ParseLinks(finalIntelMsg)

        If ParseKills(finalIntelMsg, intel) Then
            Return
        End If

        ' This runs after kill parsing and before status parsing, so kill names and ships are
        ' matched against the text as ParseLinks left it.
        ConvertRussianToDigits(finalIntelMsg)

        If ParseStatus(finalIntelMsg, intel) Then
            Return
        End If

        If ParseFullRegex(finalIntelMsg, intel) Then
            Return
        End If

        ' We have tried everything else, time to brute force parsing
        ParseBruteForce(finalIntelMsg, intel)

        #Region "catch System.OutOfMemoryException"
        Catch ex As OutOfMemoryException
            ' The message is already stored in _previousMessagesDic, so the same text from another
            ' listener is still skipped after this failure.
            GC.Collect()
            Log(String.Format("The message '{0}' caused an out of memory exception! It got parsed to '{1}'.", previousMsg, finalIntelMsg))
            ExceptionlessClient.Default.CreateLog(_appName, $"The message '{previousMsg}' caused an out of memory exception! It got parsed to '{finalIntelMsg}'.", LogLevel.Debug).Submit()
        End Try
        #End Region

    End Sub

    ''' <summary>
    ''' Adds a valid status intel if parsing was successful.
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <param name="intelInstance"></param>
    ''' <returns></returns>
    Private Function ParseStatus(ByRef msg As String, intelInstance As Intel) As Boolean
        ' Returning True on blank text makes the caller stop the chain; nothing is added in that
        ' case.
        If String.IsNullOrWhiteSpace(msg) Then
            Return True
        End If

        #Region "CLeanup status syntax and get system name"
        Dim currentMatch As Match
        Dim currentSystem As IntelSolarSystem = Nothing

        ' The two request patterns are tried in turn. A match whose SystemNameStr fails
        ' TryFindSystem does not return; it falls through to the next pattern. Only a resolved
        ' system produces a SystemStatus intel.
        Try
            currentMatch = _intelPatternsTable("StatusRequestPattern1").Match(msg)

            If currentMatch.Success Then
                Dim sysNameStr As String = currentMatch.Groups("SystemNameStr").Value
                ' see if can get a valid answer.
                If TryFindSystem(sysNameStr, currentSystem) Then
                    intelInstance.Classification = IntelClassifications.SystemStatus
                    intelInstance.System = currentSystem
                    _intelMngr.AddIntel(intelInstance)
                    Return True
                End If
            End If

        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try

        Try
            currentMatch = _intelPatternsTable("StatusRequestPattern2").Match(msg)

            If currentMatch.Success Then
                Dim sysNameStr As String = currentMatch.Groups("SystemNameStr").Value
                ' see if can get a valid answer.
                If TryFindSystem(sysNameStr, currentSystem) Then
                    intelInstance.Classification = IntelClassifications.SystemStatus
                    intelInstance.System = currentSystem
                    _intelMngr.AddIntel(intelInstance)
                    Return True
                End If
            End If

        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        #Region "Parse status clear and get system name"
        ' This is the same flow as the request patterns, but a resolved system gives a SystemClear
        ' classification.
        Try
            currentMatch = _intelPatternsTable("StatusClearPattern").Match(msg)

            If currentMatch.Success Then
                Dim sysNameStr As String = currentMatch.Groups("SystemNameStr").Value
                ' see if can get a valid answer.
                If TryFindSystem(sysNameStr, currentSystem) Then
                    intelInstance.Classification = IntelClassifications.SystemClear
                    intelInstance.System = currentSystem
                    _intelMngr.AddIntel(intelInstance)
                    Return True
                End If
            End If

        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        #Region "Parse status clear without system and use location"
        ' No system is looked up on this path, so intelInstance.System is not assigned here; the
        ' intel is added as SystemClear with whatever System it already had.
        Try
            currentMatch = _intelPatternsTable("StatusClearPattern2").Match(msg)

            If currentMatch.Success Then
                intelInstance.Classification = IntelClassifications.SystemClear
                _intelMngr.AddIntel(intelInstance)
                Return True
            End If

        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        #Region "Parse nothing but identifiers"
        Try
            ' A message holding only identifiers becomes a HostileCountUpdate. ExtraHostileCount
            ' is assigned 1, not incremented.
            currentMatch = _intelPatternsTable("EnemyCountPattern2").Match(msg)
            If currentMatch.Success Then
                intelInstance.Classification = IntelClassifications.HostileCountUpdate
                intelInstance.ExtraHostileCount = 1
                _intelMngr.AddIntel(intelInstance)
                Return True
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        ' ParseStatus never changes msg, so ParseFullRegex receives the text exactly as
        ' ParseStatus got it.
        Return False

    End Function

    ''' <summary>
    ''' Parses links into the intel class and cleans them from the message.
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <returns>True if there is nothing left to parse.</returns>
    Private Function ParseLinks(ByRef msg As String) As Boolean

        ' For non-blank input the method returns False whether or not links were found, so the
        ' boolean result only signals blank input.
        If String.IsNullOrWhiteSpace(msg) Then
            Return True
        End If

        #Region "Parse links and remove them from msg"
        Try
            Dim linkPattern As Regex = _intelPatternsTable("LinkPattern")
            Dim currentMatch As Match = linkPattern.Match(msg)
            While currentMatch.Success
                Dim link As String = currentMatch.Groups("Link").Value
                If Not String.IsNullOrWhiteSpace(link) Then
                    ' The whole message is lowercased at the first removal. From then on every
                    ' later parser, and the Intel's kill and name text, see lower-case input.
                    ' Messages without links keep their original case.
                    msg = msg.ToLower.Replace(link.ToLower, String.Empty)
                End If
                ' The pattern is rerun on the shortened text rather than using NextMatch, because
                ' earlier match positions are no longer valid after Replace.
                currentMatch = linkPattern.Match(msg)
            End While

        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try

        #End Region

        Return False
    End Function

    ''' <summary>
    ''' Parses kill mails and adds a valid kill mail intel if parsing was successful.
    ''' </summary>
    ''' <param name="msg"></param>
    ''' <param name="intelInstance"></param>
    ''' <returns></returns>
    Private Function ParseKills(ByRef msg As String, intelInstance As Intel) As Boolean

        If String.IsNullOrWhiteSpace(msg) Then
            Return True
        End If

        #Region "Parse killmail and remove it"
        ' killFound becomes True on the first match and stays True even if a later match times
        ' out. Kills collected before a timeout are still added below.
        Dim killFound As Boolean
        Try
            Dim killMailPattern As Regex = _intelPatternsTable("KillMailPattern")
            Dim currentMatch As Match = killMailPattern.Match(msg)
            While currentMatch.Success
                killFound = True
                ' Name and ship come straight from the capture groups and are stored through
                ' AddKill before the text is removed.
                Dim name As String = currentMatch.Groups("Name").Value ' The name is unique that's why we can retrieve all the info from the name even if the name has spaces.
                Dim ship As String = currentMatch.Groups("ShipName").Value
                intelInstance.Classification = IntelClassifications.KillMail
                intelInstance.AddKill(name, ship)
                ' The removal expects a leading space and either "Kill:" or "kill:". For example "
                ' Kill: Abc (Def) hi" becomes " hi". If neither literal form is present, rerunning
                ' the pattern on unchanged text would find the same kill again, so the loop exits
                ' instead.
                If msg.Contains($" Kill: {name} ({ship})") Then
                    msg = msg.Replace($" Kill: {name} ({ship})", String.Empty)
                ElseIf msg.Contains($" kill: {name} ({ship})") Then
                    msg = msg.Replace($" kill: {name} ({ship})", String.Empty)
                Else
                    Exit While
                End If
                currentMatch = killMailPattern.Match(msg)
            End While

        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try

        ' One kill is enough to classify the whole line as KillMail and end the chain. Any text
        ' left after the removals is not parsed further.
        If Not killFound Then
            Return False
        End If

        _intelMngr.AddIntel(intelInstance)
        Return True

        #End Region
    End Function

    ''' <summary>
    ''' Strips recognised segments in a fixed order (alliance, extras, help, characters, ships,
    ''' system) and fills intelInstance from them. It reports success and adds the intel only when
    ''' nothing is left of msg. Every removal uses String.Replace, so all occurrences of the matched
    ''' text are removed, not just the matched span.
    ''' </summary>
    Private Function ParseFullRegex(ByRef msg As String, intelInstance As Intel) As Boolean

        If String.IsNullOrWhiteSpace(msg) Then
            Return True
        End If

        #Region "Parse alliance"
        ' must happen before characters
        Try
            Dim allianceRegexPattern As Regex = _intelPatternsTable("AllianceRegexPattern")
            Dim currentMatch As Match = allianceRegexPattern.Match(msg)
            ' The alliance segment is only removed; nothing from it is stored on the intel.
            If currentMatch.Success Then
                Dim dirtyRegex As String = currentMatch.Groups("AllianceRegex").Value
                msg = msg.Replace(dirtyRegex, "")
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        #Region "Remove 'Extras' from text"
        Try
            Dim extraRegexPattern As Regex = _intelPatternsTable("ExtraRegexPattern")
            Dim currentMatch As Match = extraRegexPattern.Match(msg)
            ' Extras are discarded without being recorded on the intel.
            If currentMatch.Success Then
                Dim dirtyRegex As String = currentMatch.Groups("ExtrasRegex").Value
                msg = msg.Replace(dirtyRegex, "")
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        #Region "Find help regexes"
        Try
            Dim helpRegexPattern As Regex = _intelPatternsTable("HelpRegexPattern")
            Dim currentMatch As Match = helpRegexPattern.Match(msg)
            ' A help segment both sets IsHelpRequested and is removed from the message.
            If currentMatch.Success Then
                Dim dirtyRegex As String = currentMatch.Groups("HelpRegex").Value
                msg = msg.Replace(dirtyRegex, "")
                intelInstance.IsHelpRequested = True
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        #Region "Find Characters regex"
        Try
            Dim charactersRegexPattern As Regex = _intelPatternsTable("CharactersRegexPattern")
            Dim currentMatch As Match = charactersRegexPattern.Match(msg)
            If currentMatch.Success Then
                Dim foundChars As New List(Of NigsCharacter)
                Dim charactersRegex As String = currentMatch.Groups("CharacterNames").Value
                Dim dirtyRegex As String = currentMatch.Groups("CharacterRegex").Value
                ' Known names are matched case-insensitively and must be bounded by spaces or the
                ' end of the text. For example, " bob smith x" with the known name "Bob Smith"
                ' adds Bob Smith and leaves " x". A name at the very start with no leading space
                ' is not found by this check.
                For Each item As KnownName In _nis.GetKnownNamesList
                    If charactersRegex.ToLower.Contains(" " & item.CharacterName.ToLower & " ") _
                        OrElse charactersRegex.ToLower.EndsWith(" " & item.CharacterName.ToLower) Then
                        ' Found a known name.

                        intelInstance.Enemies.Add(New NigsCharacter(item.CharacterName))

                        ' Every occurrence followed by a space or the end is removed, so a
                        ' repeated known name is added only once. The remaining text is left
                        ' lower-case for TryFindNames.
                        charactersRegex = Regex.Replace(charactersRegex.ToLower, " " & Regex.Escape(item.CharacterName.ToLower) & "(?= |$)", String.Empty)
                    End If
                Next
                ' The character segment is removed from msg only when TryFindNames succeeds on the
                ' leftover text. Enemies added from known names stay on the intel either way.
                If TryFindNames(charactersRegex, foundChars) Then
                    For Each character As NigsCharacter In foundChars
                        intelInstance.Enemies.Add(character)
                    Next
                    msg = msg.Replace(dirtyRegex, "")
                End If
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        #Region "Find Ships regex"
        Try
            Dim shipsRegexPattern As Regex = _intelPatternsTable("ShipsRegexPattern")
            Dim currentMatch As Match = shipsRegexPattern.Match(msg)
            If currentMatch.Success Then
                Dim foundShips As New List(Of IntelShip)
                Dim shipsRegex As String = currentMatch.Groups("ShipNames").Value
                Dim dirtyRegex As String = currentMatch.Groups("ShipsRegex").Value
                ' Ships are added and their segment removed only when TryFindShips succeeds.
                ' Otherwise the segment stays in msg, which keeps the method from succeeding.
                If TryFindShips(shipsRegex, foundShips) Then
                    For Each ship As IntelShip In foundShips
                        intelInstance.Ships.Add(ship)
                    Next
                    msg = msg.Replace(dirtyRegex, "")
                End If
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        #Region "Find System regex"
        Try
            Dim systemNamesRegex As Regex = _intelPatternsTable("SystemNamesRegexPattern")
            Dim currentMatch As Match = systemNamesRegex.Match(msg)
            If currentMatch.Success AndAlso currentMatch.Groups("SystemNames") IsNot Nothing Then
                Dim systemNames As String = currentMatch.Groups("SystemNames").Value
                Dim dirtyRegex As String = currentMatch.Groups("SystemsRegex").Value
                Dim futurIntelSystem As IntelSolarSystem = Nothing
                ' The whole captured SystemNames text is passed to TryFindSystem as one candidate,
                ' and its segment is removed only on a match.
                If TryFindSystem(systemNames, futurIntelSystem) Then
                    intelInstance.System = futurIntelSystem
                    msg = msg.Replace(dirtyRegex, "")
                End If
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
        End Try
        #End Region

        ' Ships beyond the unvalidated hostile count are added as extra hostiles on top of any
        ' existing ExtraHostileCount. For example, 2 unvalidated hostiles and 5 ships add 3.
        If intelInstance.UnValidatedHostileCount < intelInstance.ShipCount Then
            intelInstance.ExtraHostileCount += intelInstance.ShipCount - intelInstance.UnValidatedHostileCount
        End If
        ' Only a fully consumed message is accepted. HandleKnownNamesIgnore runs before
        ' classification so classification sees its result.
        If String.IsNullOrWhiteSpace(msg) Then

            #Region "Handle Known Names Ignore with hostiles"
            HandleKnownNamesIgnore(intelInstance)
            #End Region

            DetermineIntelClassification(intelInstance)

            _intelMngr.AddIntel(intelInstance)
            Return True
        End If

        ' On False, ParseIntel passes the shortened msg and the partly filled intelInstance on to
        ' ParseBruteForce.
        Return False
    End Function

End Class
End Namespace
