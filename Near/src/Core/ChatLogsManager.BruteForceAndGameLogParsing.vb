' Turns raw text into structured records for two feeds. For intel chat lines, ParseBruteForce
' strips configured noise words and known character names, then pulls out a solar system, help
' keywords, ships, an enemy count and remaining names, removing what it recognises from the
' message at each step. Only when nothing is left is the Intel classified and handed to the intel
' manager. For game log lines, ParseGameLog splits a line into timestamp, message type and text,
' lets ParseFactionSpawn tag combat lines that announce a spawn, and forwards each non-empty line
' to the game log manager once. Regex timeouts are logged locally and sent to Exceptionless
' instead of being thrown.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Exceptionless
Imports Exceptionless.Logging
Imports Near.Core.Entities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.GameLogEntities
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities
Imports Talmedor.Util

Namespace Core
Partial Public Class ChatLogsManager
    Inherits NotifyPropertyChangedExtObject

#Region "Constants & Private Members"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns True when the message was blank from the start, or was fully consumed and the intel
    ''' was stored. False means some text was not recognised and the intel was not added. msg is
    ''' ByRef, so the caller sees what is left after each recognised token is removed.
    ''' </summary>
    Private Function ParseBruteForce(ByRef msg As String, ByVal intelInstance As Intel) As Boolean
        If String.IsNullOrWhiteSpace(msg) Then Return True

        ' A garbage word matches only as a whole word with a space before it and a space or the
        ' end of text after it, so a word at the very start of msg never matches. Regex.Replace
        ' runs on the lowercased message, so msg is lowercase from here on whenever something was
        ' removed. For example, 'Jita Red +2 clr' with identifier 'clr' becomes 'jita red +2'.
        For Each garbageIdentifier As String In _userSettings.GarbageIdentifiersList
            If msg.ToLower().Contains(" " & garbageIdentifier.ToLower() & " ") OrElse msg.ToLower().EndsWith(" " & garbageIdentifier.ToLower()) Then
                msg = Regex.Replace(msg.ToLower(), " " & Regex.Escape(garbageIdentifier.ToLower()) & "(?= |\z)", String.Empty)
            End If
        Next

        ' Known names follow the same whole-word rule. Each hit is recorded as an enemy under the
        ' name's stored spelling, not the casing found in the message, and is then removed from
        ' msg.
        For Each knownName As KnownName In _nis.GetKnownNamesList()
            If msg.ToLower().Contains(" " & knownName.CharacterName.ToLower() & " ") OrElse msg.ToLower().EndsWith(" " & knownName.CharacterName.ToLower()) Then
                intelInstance.Enemies.Add(New NigsCharacter(knownName.CharacterName))
                msg = Regex.Replace(msg.ToLower(), " " & Regex.Escape(knownName.CharacterName.ToLower()) & "(?= |\z)", String.Empty)
            End If
        Next

        Dim intelSystem As IntelSolarSystem = Nothing
        Dim foundShips As New List(Of IntelShip)
        ' A system already set on the intel is kept; a newly found one only fills an empty slot.
        If TryFindSystem(msg, intelSystem) Then
            If intelInstance.System Is Nothing Then
                intelInstance.System = intelSystem
            End If
        End If

        ' These are case-sensitive Replace calls, so the lowercase and capitalised forms are
        ' tested separately, and 'tackled' counts as a help request just like 'help'. Only the
        ' keyword is removed, so the spaces around it stay.
        If msg.Contains("help") Then
            msg = msg.Replace("help", "")
            intelInstance.IsHelpRequested = True
        End If

        If msg.Contains("Help") Then
            msg = msg.Replace("Help", "")
            intelInstance.IsHelpRequested = True
        End If

        If msg.Contains("tackled") Then
            msg = msg.Replace("tackled", "")
            intelInstance.IsHelpRequested = True
        End If

        If msg.Contains("Tackled") Then
            msg = msg.Replace("Tackled", "")
            intelInstance.IsHelpRequested = True
        End If

        ' When the intel has no ships yet, the found ships are added as they are. Otherwise they
        ' are merged into the existing entries.
        If TryFindShips(msg, foundShips) Then
            If intelInstance.Ships.Count = 0 Then
                For Each ship As IntelShip In foundShips
                    intelInstance.Ships.Add(ship)
                Next
            Else
                For Each ship As IntelShip In foundShips
                    ' Ships are merged by equal Name. For example, an
                    ' existing entry with Count 1 plus a found ship of the same class with Count 2
                    ' gives a single entry with Count 3.
                    Dim addedSameShip As IntelShip = intelInstance.Ships.FirstOrDefault(Function(is1) is1.Name = ship.Name)
                    If addedSameShip Is Nothing Then
                        intelInstance.Ships.Add(ship)
                    Else
                        addedSameShip.Count += ship.Count
                    End If
                Next
            End If
        End If

        Try
            ' A match through Symbol2 rather than Symbol sets isSymbolSandwiched, which changes
            ' how '+' and '=' are applied below.
            Dim match As Match = _intelPatternsTable("EnemyCountPattern4").Match(msg)
            If match.Success Then
                Dim countSymbolStr As String = String.Empty
                Dim foundCount As String = match.Groups("Complete").Value
                If match.Groups("Count") IsNot Nothing Then
                    countSymbolStr = match.Groups("Count").Value
                End If
                If Not String.IsNullOrWhiteSpace(countSymbolStr) Then
                    Dim actionSymbol As String
                    Dim isSymbolSandwiched As Boolean
                    If match.Groups("Symbol").Success Then
                        actionSymbol = match.Groups("Symbol").Value
                    ElseIf match.Groups("Symbol2").Success Then
                        actionSymbol = match.Groups("Symbol2").Value
                        isSymbolSandwiched = True
                    Else
                        actionSymbol = String.Empty
                    End If
                    ' With '+' or '=' matched through Symbol, the count is added, so two reports
                    ' of +2 give 4. In every other case ('x', a Symbol2 hit, or no symbol), the
                    ' count is taken only while ExtraHostileCount is still 0, so the first such
                    ' count wins. Only RegexMatchTimeoutException is caught around this block, so
                    ' Count must hold text that CUInt or CDbl can convert.
                    Select Case actionSymbol
                        Case "+"
                            If isSymbolSandwiched Then
                                If intelInstance.ExtraHostileCount = 0 Then
                                    intelInstance.ExtraHostileCount = CUInt(countSymbolStr)
                                End If
                            Else
                                intelInstance.ExtraHostileCount += CDbl(countSymbolStr)
                            End If
                        Case "="
                            If isSymbolSandwiched Then
                                If intelInstance.ExtraHostileCount = 0 Then
                                    intelInstance.ExtraHostileCount = CUInt(countSymbolStr)
                                End If
                            Else
                                intelInstance.ExtraHostileCount += CDbl(countSymbolStr)
                            End If
                        Case "x"
                            If intelInstance.ExtraHostileCount = 0 Then
                                intelInstance.ExtraHostileCount = CUInt(countSymbolStr)
                            End If
                        Case Else
                            If intelInstance.ExtraHostileCount = 0 Then
                                intelInstance.ExtraHostileCount = CUInt(countSymbolStr)
                            End If
                    End Select
                    ' The whole count token is removed so the message can still be consumed down
                    ' to empty.
                    msg = msg.Replace(foundCount, String.Empty)
                End If
            End If
        Catch ex As RegexMatchTimeoutException
            ' The count applied so far is kept and parsing goes on with msg unchanged by this
            ' step.
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input), LogLevel.Debug).Submit()
        End Try

        Dim foundEnemies As New List(Of NigsCharacter)()
        ' Remaining words are tried as character names only once a system name is known.
        If Not String.IsNullOrWhiteSpace(intelInstance.SystemName) AndAlso TryFindNames(msg, foundEnemies) Then
            For Each enemy As NigsCharacter In foundEnemies
                intelInstance.Enemies.Add(enemy)
            Next
        End If

        ' Raises the extra hostile count by the shortfall against the ships reported. For example,
        ' ShipCount 3 with UnValidatedHostileCount 1 adds 2 to ExtraHostileCount.
        If intelInstance.UnValidatedHostileCount < intelInstance.ShipCount Then
            intelInstance.ExtraHostileCount += (intelInstance.ShipCount - intelInstance.UnValidatedHostileCount)
        End If

        ' An empty remainder is the acceptance test. Ignore flags and the classification are set
        ' before AddIntel, so the intel manager receives the finished object.
        If String.IsNullOrWhiteSpace(msg) Then
            HandleKnownNamesIgnore(intelInstance)
            DetermineIntelClassification(intelInstance)
            _intelMngr.AddIntel(intelInstance)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Flags enemies whose name exactly equals a known name marked Ignore, rather than removing
    ''' them. The comparison is case-sensitive, which fits the stored spelling used when
    ''' ParseBruteForce added known names.
    ''' </summary>
    Private Sub HandleKnownNamesIgnore(ByVal intelInstance As Intel)
        If intelInstance.Enemies.Count > 0 Then
            For Each knownName As KnownName In _nis.GetKnownNamesList()
                If knownName.Ignore Then
                    Dim ignoreEnemy As NigsCharacter = intelInstance.Enemies.FirstOrDefault(Function(e) e.Name = knownName.CharacterName)
                    If ignoreEnemy IsNot Nothing Then
                        ignoreEnemy.Ignore = True
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A line that does not match GenericMessagePattern, or whose message part is blank, is logged
    ''' as discarded and goes no further.
    ''' </summary>
    Private Sub ParseGameLog(ByVal logfileLine As String, ByVal logFile As LogFileInfo)
        Dim msg As String = Nothing
        Dim classificationStr As String = Nothing
        Dim gameLogInstance As New GameLog() With {.GameLogListener = logFile.ListenerName}
        Try
            Dim match As Match = _gameLogPatternsTable("GenericMessagePattern").Match(logfileLine)
            If match.Success Then
                Dim timeStamp As String = match.Groups("TimeStamp").Value
                ' A property passed ByRef is written back by Visual Basic, so a failed parse
                ' leaves GameLogTimeStamp at DateTime.MinValue while the line is still processed.
                If Not DateTime.TryParseExact(timeStamp, "yyyy.MM.dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, gameLogInstance.GameLogTimeStamp) Then
                    Log("Unable to parse the log date time...")
                End If

                If match.Groups("MsgType") IsNot Nothing Then
                    classificationStr = match.Groups("MsgType").Value.Trim()
                End If
                gameLogInstance.Classification = DetermineGameLogType(classificationStr)

                If match.Groups("Message") IsNot Nothing Then
                    ' Only trailing whitespace is trimmed; leading spaces in the message are kept.
                    msg = match.Groups("Message").Value.TrimEnd()
                End If

                gameLogInstance.Message = msg
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input), LogLevel.Debug).Submit()
        End Try

        If String.IsNullOrWhiteSpace(msg) Then
            Log(String.Format("Discarded msg: '{0}' - {1}", logfileLine, logFile.ChannelName))
            Exit Sub
        End If

        ' When ParseFactionSpawn returns True it has already forwarded the game log, so the empty
        ' Then branch avoids a second ProcessGameLog call. Every other non-empty line is forwarded
        ' here.
        If gameLogInstance.Classification = GameLogMessageType.Combat AndAlso ParseFactionSpawn(msg, gameLogInstance) Then
        Else
            _gameLogsMngr.ProcessGameLog(gameLogInstance)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only after it has passed the game log to the game log manager. Only the first
    ''' piece before a '-' is tested, against the Capital, Commander, Hauler and Officer patterns in
    ''' that order, and the first accepted match decides which flag is set. For example, 'Some
    ''' Capital - 1000 damage' tests 'Some Capital '.
    ''' </summary>
    Private Function ParseFactionSpawn(ByRef msg As String, ByRef gameLogInstance As GameLog) As Boolean
        If String.IsNullOrWhiteSpace(msg) OrElse gameLogInstance.Classification <> GameLogMessageType.Combat Then
            Return False
        End If

        Try
            If Not msg.Contains("-") Then Return False

            ' RemoveEmptyEntries drops empty pieces, so a leading '-' does not give an empty first
            ' piece. A message made only of dashes gives no pieces and returns False.
            Dim msgSplit As String() = msg.Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)
            If msgSplit.Length < 1 Then Return False

            Dim possibleFacSpawnMsg As String = msgSplit(0)
            Dim match As Match = _gameLogPatternsTable("CapitalSpawnPattern").Match(possibleFacSpawnMsg)
            If match.Success Then
                If match.Groups("Capital") IsNot Nothing Then
                    gameLogInstance.SpawnClassificationStr = match.Groups("Capital").Value.Trim()
                    gameLogInstance.IsCapitalSpawnMsg = True
                    _gameLogsMngr.ProcessGameLog(gameLogInstance)
                    Return True
                End If
            End If

            match = _gameLogPatternsTable("CommanderSpawnPattern").Match(possibleFacSpawnMsg)
            If match.Success Then
                If match.Groups("Commander") IsNot Nothing Then
                    ' A commander match is skipped when the full message contains 'Domination
                    ' Alvus', letting the line fall through to the hauler and officer checks.
                    If Not msg.Contains("Domination Alvus") Then
                        gameLogInstance.SpawnClassificationStr = match.Groups("Commander").Value.Trim()
                        gameLogInstance.IsCommanderSpawnMsg = True
                        _gameLogsMngr.ProcessGameLog(gameLogInstance)
                        Return True
                    End If

                End If
            End If

            match = _gameLogPatternsTable("HaulerSpawnPattern").Match(possibleFacSpawnMsg)
            If match.Success Then
                If match.Groups("Hauler") IsNot Nothing Then
                    gameLogInstance.SpawnClassificationStr = match.Groups("Hauler").Value.Trim()
                    gameLogInstance.IsHaulerSpawnMsg = True
                    _gameLogsMngr.ProcessGameLog(gameLogInstance)
                    Return True
                End If
            End If

            match = _gameLogPatternsTable("OfficerSpawnPattern").Match(possibleFacSpawnMsg)
            If match.Success Then
                If match.Groups("Officer") IsNot Nothing Then
                    gameLogInstance.SpawnClassificationStr = match.Groups("Officer").Value.Trim()
                    gameLogInstance.IsOfficerSpawnMsg = True
                    _gameLogsMngr.ProcessGameLog(gameLogInstance)
                    Return True
                End If
            End If
        Catch ex As RegexMatchTimeoutException
            Log(String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input))
            ExceptionlessClient.Default.CreateLog(_appName, String.Format("Match timed out after: {0} seconds - Pattern: '{1}' - Input: '{2}'", ex.MatchTimeout.TotalSeconds, ex.Pattern, ex.Input), LogLevel.Debug).Submit()
        End Try

        Return False
    End Function

    Private Function DetermineGameLogType(ByVal typeStr As String) As GameLogMessageType
        ' The type text is lowercased with the invariant culture, so 'Combat' and 'COMBAT' map the
        ' same way. Blank or unlisted types become Unknown.
        If String.IsNullOrWhiteSpace(typeStr) Then Return GameLogMessageType.Unknown

        Select Case typeStr.ToLowerInvariant()
            Case "combat"
                Return GameLogMessageType.Combat
            Case "none"
                Return GameLogMessageType.None
            Case "notify"
                Return GameLogMessageType.Notify
            Case "question"
                Return GameLogMessageType.Question
            Case Else
                Return GameLogMessageType.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Maps look-alike characters to ASCII digits: the Cyrillic letters О, Ч and Б, and full-width
    ''' digits. No replacement produces a character another one looks for, so the order of the calls
    ''' does not matter.
    ''' </summary>
    Private Sub ConvertRussianToDigits(ByRef msg As String)
        msg = msg.Replace("О", "0")
        msg = msg.Replace("１", "1")
        msg = msg.Replace("２", "2")
        msg = msg.Replace("３", "3")
        msg = msg.Replace("Ч", "4")
        msg = msg.Replace("４", "4")
        msg = msg.Replace("Б", "6")
        msg = msg.Replace("９", "9")
    End Sub

    ''' <summary>
    ''' Branches are checked in order and the first that fits wins, with a help request overriding
    ''' everything. For example, a system and a ship but no hostile names gives
    ''' HostileSystemShipUpdate. With a system, no ship and a hostile count of 0, no branch applies
    ''' and Classification keeps its previous value.
    ''' </summary>
    Private Sub DetermineIntelClassification(ByRef intelInstance As Intel)
        If intelInstance.IsHelpRequested Then
            intelInstance.Classification = IntelClassifications.HostileHelpRequest
        ElseIf Not String.IsNullOrWhiteSpace(intelInstance.SystemName) AndAlso Not String.IsNullOrWhiteSpace(intelInstance.ShipNameStr) AndAlso Not String.IsNullOrWhiteSpace(intelInstance.HostileNames) AndAlso intelInstance.UnValidatedHostileCount <> 0 Then
            intelInstance.Classification = IntelClassifications.HostileFull
        ElseIf Not String.IsNullOrWhiteSpace(intelInstance.SystemName) AndAlso String.IsNullOrWhiteSpace(intelInstance.ShipNameStr) AndAlso intelInstance.UnValidatedHostileCount <> 0 Then
            intelInstance.Classification = IntelClassifications.HostileSystemCountUpdate
        ElseIf Not String.IsNullOrWhiteSpace(intelInstance.SystemName) AndAlso Not String.IsNullOrWhiteSpace(intelInstance.ShipNameStr) Then
            intelInstance.Classification = IntelClassifications.HostileSystemShipUpdate
        ElseIf String.IsNullOrWhiteSpace(intelInstance.SystemName) AndAlso Not String.IsNullOrWhiteSpace(intelInstance.ShipNameStr) Then
            intelInstance.Classification = IntelClassifications.HostileShipUpdate
        ElseIf String.IsNullOrWhiteSpace(intelInstance.SystemName) AndAlso String.IsNullOrWhiteSpace(intelInstance.ShipNameStr) AndAlso intelInstance.UnValidatedHostileCount <> 0 Then
            intelInstance.Classification = IntelClassifications.HostileCountUpdate
        End If
    End Sub

#End Region

#Region "Public Methods & Properties"

#End Region

End Class
End Namespace
