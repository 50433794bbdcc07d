' Extracts ship names, ship counts and character names from the text of an intel chat message, and
' reacts to a cleanup timer and to log-directory setting changes. TryFindShipsHelper makes three
' passes over the ByRef message, working on lowercased text throughout. The first pass finds
' candidate ships and counts written next to their names. The second pairs leftover loose counts
' with ships that still have none. The third adds a count for each bare repetition of a ship name.
' Each pass strips what it has counted, so the message that comes back holds only text no pass
' claimed. TryFindNames turns a message into character names by splitting it on double spaces.
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports Essence.Util
Imports Exceptionless
Imports Exceptionless.Logging
Imports Near.Core.CachingFramework.CachesCaretaker
Imports Near.Core.Entities
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.NigsEntities
Imports Near.Core.Extensions
Imports Near.Core.Interfaces
Imports Near.Essence.UserSettings
Imports Talmedor.Util
Imports Talmedor.Util.EventArguments
Imports Near.Util

Namespace Core
Partial Public Class ChatLogsManager
    Inherits NotifyPropertyChangedExtObject



    ''' <summary>
    ''' Fills shipDic with the ships from iterateList found in msg and sets msg to the leftover
    ''' text. Two working strings are kept. msg is stripped of every ship mention so the next step
    ''' only sees unclaimed text. msgCopy loses only the fragments whose counts were recorded, so
    ''' bare names stay in it for the final counting pass. Any exception other than a regex timeout
    ''' ends in the outer Catch, which empties msg and clears shipDic.
    ''' </summary>
    Private Sub TryFindShipsHelper(ByRef msg As String,
                               ByRef shipDic As Dictionary(Of String, IntelShip), iterateList As IEnumerable(Of IntelShip))

        Try
            ' The ByRef dictionary is created here so the caller always gets a usable instance
            ' back, even if it passed Nothing.
            If shipDic Is Nothing Then
                shipDic = New Dictionary(Of String, IntelShip)
            End If
            ' msgCopy tracks the text with only the counted fragments removed; msg is reset to it
            ' before the second pass and again at the very end.
            Dim msgCopy As String = msg
            For Each ship In iterateList
                ' This is a plain substring test, so it also passes when the name is buried inside
                ' a longer word. The regex and the boundary checks below decide whether the name
                ' really counts.
                If True AndAlso msg.ToLower.Contains(ship.Name.ToLower) Then
                    Dim match As Match
                    'Look for typical patterns with a number in the beginning
                    Try
                        ' The Complete group needs a leading space or comma. It then allows an
                        ' optional 1 to 4 digit count, with an optional +, x or = before or after
                        ' it. Next come an optional space, the ship name, an optional asterisk, an
                        ' optional space and the same optional count form again. Because both
                        ' counts are optional, a match only needs the name to follow a space or
                        ' comma. For example, " 5x rifter" gives ShipCount 5 and Symbol2 "x".
                        Dim intelSingleNumberRegex = New Regex(
                                "(?<Complete>( |,)((?<Symbol>(\+|x|=))?(?<ShipCount>\d{1,4})(?<Symbol2>(\+|x|=))?)?[ ]?" & ship.Name.ToLower &
                                "[*]?[ ]?((?<Symbol3>(\+|x|=))?(?<ShipCount2>\d{1,4})(?<Symbol4>(\+|x|=))?)?)",
                                RegexOptions.Compiled)
                        ' Both the pattern and the input are lowercased, so matching ignores case
                        ' without needing RegexOptions.IgnoreCase.
                        match = intelSingleNumberRegex.Match(msg.ToLower)
                        ' Failure means no space or comma precedes the name, for example when the
                        ' name opens the message.
                        If Not match.Success Then
                            If Not (msg.ToLower.Contains(" " & ship.Name.ToLower & " ") OrElse msg.ToLower.Contains(" " & ship.Name.ToLower & "*") OrElse msg.ToLower.Contains(" " & ship.Name.ToLower & ",")) Then
                                ' The name is still accepted when it ends the message. The length
                                ' guard keeps Substring from getting a negative start index on a
                                ' message shorter than the name.
                                If (msg.Length < ship.Name.Length OrElse msg.ToLower.Substring(msg.Length - ship.Name.Length) <> ship.Name.ToLower) Then Continue For
                            End If
                            'No match for a number before the ship name - find count of how many times the ship name appear in the message
                            If msg.ToLower.Contains(" " & ship.Name.ToLower & "*") Then
                                ' Only msg is stripped here; msgCopy keeps the mention so the
                                ' final pass can count it. After this assignment msg is
                                ' lowercased.
                                msg = msg.ToLower.Replace(" " & ship.Name.ToLower & "*", String.Empty)
                            ElseIf msg.ToLower.Contains(" " & ship.Name.ToLower & ",") Then
                                msg = msg.ToLower.Replace(" " & ship.Name.ToLower & ",", String.Empty)
                            Else
                                msg = msg.ToLower.Replace(" " & ship.Name.ToLower, String.Empty)
                            End If
                            ' The entry is added with whatever count the constructor gives it. The
                            ' later passes treat a Count of 0 as "no count yet".
                            If Not shipDic.ContainsKey(ship.Name) Then
                                shipDic.Add(ship.Name, New IntelShip(ship.Name, ship.TypeId, ship.MarketGroupId, ship.MarketGroupName))
                            End If
                        Else
                            ' The entry must exist before the count logic below reads or adds to
                            ' shipDic(ship.Name).
                            If Not shipDic.ContainsKey(ship.Name) Then
                                shipDic.Add(ship.Name, New IntelShip(ship.Name, ship.TypeId, ship.MarketGroupId, ship.MarketGroupName))
                            End If
                            Dim commonPattern As String = String.Empty
                            If match.Groups("Complete") IsNot Nothing Then
                                commonPattern = match.Groups("Complete").Value
                            End If
                            ' The digit groups hold at most 4 digits, so the implicit
                            ' string-to-Integer conversion stays within 0 to 9999.
                            Dim count As Integer = 0
                            If match.Groups("ShipCount") IsNot Nothing AndAlso
                                    Not String.IsNullOrWhiteSpace(match.Groups("ShipCount").Value) Then
                                ' A count before the name wins over a count after it; ShipCount2
                                ' is used only when ShipCount is empty.
                                count = match.Groups("ShipCount").Value
                            ElseIf match.Groups("ShipCount2") IsNot Nothing AndAlso
                                    Not String.IsNullOrWhiteSpace(match.Groups("ShipCount2").Value) Then
                                count = match.Groups("ShipCount2").Value
                            End If
                            ' A match with no digits, or with an explicit 0, falls back to the
                            ' same boundary test and stripping used when the regex fails.
                            If count = 0 Then
                                If Not (msg.ToLower.Contains(" " & ship.Name.ToLower & " ") OrElse msg.ToLower.Contains(" " & ship.Name.ToLower & "*") OrElse msg.ToLower.Contains(" " & ship.Name.ToLower & ",")) Then
                                    If (msg.Length < ship.Name.Length OrElse msg.ToLower.Substring(msg.Length - ship.Name.Length) <> ship.Name.ToLower) Then Continue For
                                End If
                                'No match for a number before the ship name - find count of how many times the ship name appear in the message
                                If msg.ToLower.Contains(" " & ship.Name.ToLower & "*") Then
                                    msg = msg.ToLower.Replace(" " & ship.Name.ToLower & "*", String.Empty)
                                ElseIf msg.ToLower.Contains(" " & ship.Name.ToLower & ",") Then
                                    msg = msg.ToLower.Replace(" " & ship.Name.ToLower & ",", String.Empty)
                                Else
                                    msg = msg.ToLower.Replace(" " & ship.Name.ToLower, String.Empty)
                                End If
                                If Not shipDic.ContainsKey(ship.Name) Then
                                    shipDic.Add(ship.Name, New IntelShip(ship.Name, ship.TypeId, ship.MarketGroupId, ship.MarketGroupName))
                                End If
                            Else
                                'Found count - add it to the IntelShip object
                                Dim symbol As String = String.Empty
                                ' symbolAfter is True only when the symbol sits after the digits
                                ' (Symbol2 or Symbol4), as in "5+" rather than "+5".
                                Dim symbolAfter As Boolean
                                ' The four symbol groups are checked in a fixed order and the
                                ' first one that matched wins. A count with symbols on both sides
                                ' therefore uses the leading one.
                                If match.Groups("Symbol").Success Then
                                    symbol = match.Groups("Symbol").Value
                                ElseIf match.Groups("Symbol2").Success Then
                                    symbol = match.Groups("Symbol2").Value
                                    symbolAfter = True
                                ElseIf match.Groups("Symbol3").Success Then
                                    symbol = match.Groups("Symbol3").Value
                                ElseIf match.Groups("Symbol4").Success Then
                                    symbol = match.Groups("Symbol4").Value
                                    symbolAfter = True
                                End If

                                ' Only a leading "+" or "=" adds to an existing count: " +3
                                ' rifter" raises Count by 3, while " 3+ rifter" sets it to 3.
                                ' Every other case, including "x" and no symbol, replaces the
                                ' count. The add only has an effect when shipDic came in already
                                ' holding this ship.
                                Select Case symbol
                                    Case "+", "="
                                        If symbolAfter Then
                                            shipDic(ship.Name).Count = count
                                        Else
                                            shipDic(ship.Name).Count += count
                                        End If
                                    Case "x"
                                        shipDic(ship.Name).Count = count
                                    Case Else
                                        shipDic(ship.Name).Count = count
                                End Select

                                ' Replace removes every copy of the matched fragment from both
                                ' strings, so the loose-count and occurrence passes cannot count
                                ' it a second time.
                                msg = msg.ToLower.Replace(commonPattern, String.Empty)
                                msgCopy = msgCopy.ToLower.Replace(commonPattern, String.Empty)
                            End If
                        End If
                    Catch ex As RegexMatchTimeoutException
                        ' A timed-out match is written to the local log and sent to Exceptionless
                        ' at Debug level. The loop then moves on to the next candidate ship, and
                        ' that ship gets no entry unless one was added earlier.
                        Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                        ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
                    End Try
                End If
            Next
            ' The later passes run only when at least one ship was found.
            If shipDic.Count <> 0 Then
                ' Restoring msg from msgCopy brings back the bare names stripped in the first
                ' pass. The fragments whose counts were recorded stay removed.
                msg = msgCopy
                Dim foundShipCount As Boolean
                ' Despite its name, foundShipCount becomes True when some ship still has a Count
                ' of 0. The loose-count pass runs only then.
                For Each ship In shipDic
                    If ship.Value.Count = 0 Then
                        foundShipCount = True
                        Exit For
                    End If
                Next
                If foundShipCount Then
                    Dim match As Match
                    Dim patternStart As String = String.Empty
                    Dim continueShip As Boolean
                    Dim looseCount As Integer
                    Dim looseSymbol As String
                    ' Each iteration matches the SoloCountRegexPattern2 entry of
                    ' _intelPatternsTable against msg. The loop repeats only while that match
                    ' succeeds. patternStart remembers which side of the name the first paired
                    ' count was on: "A" for a count after the name, "B" for a count before it.
                    ' Later loose counts are then tried on the same side.
                    Do
                        Try
                            'Look for typical patterns with a number in the beginning
                            continueShip = False
                            match = _intelPatternsTable("SoloCountRegexPattern2").Match(msg)
                            If match.Success Then
                                continueShip = True
                                Dim complete As String = match.Groups("Complete").Value
                                ' Count is preferred over Count2; when neither captured digits the
                                ' loose count is 0.
                                If match.Groups("Count") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(match.Groups("Count").Value) Then
                                    looseCount = match.Groups("Count").Value
                                ElseIf match.Groups("Count2") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(match.Groups("Count2").Value) Then
                                    looseCount = match.Groups("Count2").Value
                                Else
                                    looseCount = 0
                                End If
                                Dim symbolAfter As Boolean
                                ' The symbol groups are read in the same order as in the first
                                ' pass, with symbolAfter marking a symbol that follows the digits.
                                If match.Groups("Symbol").Success Then
                                    looseSymbol = match.Groups("Symbol").Value
                                ElseIf match.Groups("Symbol2").Success Then
                                    looseSymbol = match.Groups("Symbol2").Value
                                    symbolAfter = True
                                ElseIf match.Groups("Symbol3").Success Then
                                    looseSymbol = match.Groups("Symbol3").Value
                                ElseIf match.Groups("Symbol4").Success Then
                                    looseSymbol = match.Groups("Symbol4").Value
                                    symbolAfter = True
                                Else
                                    looseSymbol = String.Empty
                                End If
                                'Find ship names and multiply count
                                If looseSymbol = "x" AndAlso symbolAfter Then
                                    For Each ship In shipDic
                                        Try
                                            ' Only "+" in the fragment is escaped before it is
                                            ' used as pattern text; the name is inserted
                                            ' lowercased.
                                            Dim intelSingleNumberRegex = New Regex(
                                            "(?<Complete>" & complete.Replace("+", "\+") & "[ ]*" & ship.Value.Name.ToLower & "[*]?)",
                                            RegexOptions.Compiled)
                                            match = intelSingleNumberRegex.Match(msg.ToLower)
                                            If match.Success Then
                                                complete = match.Groups("Complete").Value
                                                Select Case looseSymbol
                                                    Case "+", "="
                                                        If symbolAfter Then
                                                            ship.Value.Count = looseCount
                                                        Else
                                                            ship.Value.Count += looseCount
                                                        End If
                                                    Case "x"
                                                        ship.Value.Count = looseCount
                                                    Case Else
                                                        ship.Value.Count = looseCount
                                                End Select
                                                msg = msg.ToLower.Replace(complete, String.Empty)
                                                msgCopy = msgCopy.ToLower.Replace(complete, String.Empty)
                                                'NOTE: this can be a source of problems in the future...
                                                patternStart = "B"
                                                ' Continue Do goes to the Loop While test.
                                                ' continueShip is True at this point, so the next
                                                ' loose count is searched for at once.
                                                Continue Do
                                            End If
                                        Catch ex As RegexMatchTimeoutException
                                            Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                                            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
                                        End Try
                                    Next
                                    ' When no ship could be paired, the fragment's first
                                    ' occurrence is cut out so the next Match call moves on to a
                                    ' different loose count instead of finding this one again.
                                    Dim startIndex = msg.IndexOf(complete, StringComparison.OrdinalIgnoreCase)
                                    msg = msg.Remove(startIndex, complete.Length)
                                Else

                                    ' In VB, And binds tighter than OrElse, so this reads as
                                    ' (leading "x" and not after) OrElse patternStart is "A". Both
                                    ' cases pair the count with the ship name before it: the name,
                                    ' an optional asterisk, spaces, then the fragment.
                                    If (looseSymbol = "x") AndAlso Not symbolAfter OrElse patternStart = "A" Then
                                        ' only happens when there are more than one set (for example Wolfpack 8 Bhaalgorn 2 pode 6)
                                        For Each ship In shipDic
                                            Try
                                                Dim intelSingleNumberRegex = New Regex(
                                            "(?<Complete>" & ship.Value.Name.ToLower & "[*]?[ ]*" & complete.Replace("+", "\+") & ")",
                                            RegexOptions.Compiled)
                                                match = intelSingleNumberRegex.Match(msg.ToLower)
                                                If match.Success Then
                                                    ' complete is replaced with the fuller match that
                                                    ' includes the ship name, so the Replace calls below
                                                    ' remove name and count together.
                                                    complete = match.Groups("Complete").Value

                                                    Select Case looseSymbol
                                                        Case "+", "="
                                                            If symbolAfter Then
                                                                ship.Value.Count = looseCount
                                                            Else
                                                                ship.Value.Count += looseCount
                                                            End If
                                                        Case "x"
                                                            ship.Value.Count = looseCount
                                                        Case Else
                                                            ship.Value.Count = looseCount
                                                    End Select
                                                    msg = msg.ToLower.Replace(complete, String.Empty)
                                                    msgCopy = msgCopy.ToLower.Replace(complete, String.Empty)
                                                    Continue Do
                                                End If
                                            Catch ex As RegexMatchTimeoutException
                                                Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                                                ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
                                            End Try
                                        Next
                                        Dim startIndex = msg.IndexOf(complete, StringComparison.OrdinalIgnoreCase)
                                        msg = msg.Remove(startIndex, complete.Length)
                                    Else
                                        ' Once a count-before-name pairing has been seen, later
                                        ' loose counts are tried only in that same order.
                                        If patternStart = "B" Then
                                            For Each ship In shipDic
                                                Try
                                                    Dim intelSingleNumberRegex = New Regex(
                                                "(?<Complete>" & complete.Replace("+", "\+") & "[ ]*" & ship.Value.Name.ToLower & "[*]?)",
                                                RegexOptions.Compiled)
                                                    match = intelSingleNumberRegex.Match(msg.ToLower)
                                                    If match.Success Then
                                                        complete = match.Groups("Complete").Value
                                                        Select Case looseSymbol
                                                            Case "+", "="
                                                                If symbolAfter Then
                                                                    ship.Value.Count = looseCount
                                                                Else
                                                                    ship.Value.Count += looseCount
                                                                End If
                                                            Case "x"
                                                                ship.Value.Count = looseCount
                                                            Case Else
                                                                ship.Value.Count = looseCount
                                                        End Select
                                                        msg = msg.ToLower.Replace(complete, String.Empty)
                                                        msgCopy = msgCopy.ToLower.Replace(complete, String.Empty)
                                                        Continue Do
                                                    End If
                                                Catch ex As RegexMatchTimeoutException
                                                    Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                                                    ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
                                                End Try
                                            Next
                                            Dim startIndex = msg.IndexOf(complete, StringComparison.OrdinalIgnoreCase)
                                            msg = msg.Remove(startIndex, complete.Length)
                                        ElseIf String.IsNullOrWhiteSpace(patternStart) Then
                                            For Each ship In shipDic
                                                Try
                                                    Dim intelSingleNumberRegex = New Regex(
                                                "(?<Complete>" & ship.Value.Name.ToLower & "[*]?[ ]*" & complete.Replace("+", "\+") & ")",
                                                RegexOptions.Compiled)
                                                    match = intelSingleNumberRegex.Match(msg.ToLower)
                                                    If match.Success Then
                                                        complete = match.Groups("Complete").Value
                                                        Select Case looseSymbol
                                                            Case "+", "="
                                                                If symbolAfter Then
                                                                    ship.Value.Count = looseCount
                                                                Else
                                                                    ship.Value.Count += looseCount
                                                                End If
                                                            Case "x"
                                                                ship.Value.Count = looseCount
                                                            Case Else
                                                                ship.Value.Count = looseCount
                                                        End Select
                                                        msg = msg.ToLower.Replace(complete, String.Empty)
                                                        msgCopy = msgCopy.ToLower.Replace(complete, String.Empty)
                                                        patternStart = "A"
                                                        Exit For
                                                    End If
                                                Catch ex As RegexMatchTimeoutException
                                                    Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                                                    ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
                                                End Try
                                            Next
                                            ' A pairing was made and the fragment already removed,
                                            ' so skip the fallback search and go straight to the
                                            ' next loose count.
                                            If patternStart = "A" Then Continue Do

                                            For Each ship In shipDic
                                                Try
                                                    Dim intelSingleNumberRegex = New Regex(
                                                "(?<Complete>" & complete.Replace("+", "\+") & "[ ]*" & ship.Value.Name.ToLower & "[*]?)",
                                                RegexOptions.Compiled)
                                                    match = intelSingleNumberRegex.Match(msg.ToLower)
                                                    If match.Success Then
                                                        complete = match.Groups("Complete").Value

                                                        Select Case looseSymbol
                                                            Case "+", "="
                                                                If symbolAfter Then
                                                                    ship.Value.Count = looseCount
                                                                Else
                                                                    ship.Value.Count += looseCount
                                                                End If
                                                            Case "x"
                                                                ship.Value.Count = looseCount
                                                            Case Else
                                                                ship.Value.Count = looseCount
                                                        End Select

                                                        msg = msg.ToLower.Replace(complete, String.Empty)
                                                        msgCopy = msgCopy.ToLower.Replace(complete, String.Empty)
                                                        patternStart = "B"
                                                        Exit For
                                                    End If
                                                Catch ex As RegexMatchTimeoutException
                                                    Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                                                    ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
                                                End Try
                                            Next
                                            ' Same shortcut for a count-before-name pairing.
                                            If patternStart = "B" Then Continue Do
                                            ' Neither order paired the fragment with a ship, so
                                            ' its first occurrence is dropped to let the loop make
                                            ' progress.
                                            Dim startIndex = msg.IndexOf(complete, StringComparison.OrdinalIgnoreCase)
                                            msg = msg.Remove(startIndex, complete.Length)

                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As RegexMatchTimeoutException
                            ' This catch covers the pattern-table match. continueShip is still
                            ' False there, so a timeout ends the loose-count loop.
                            Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Debug).Submit()
                        End Try
                    Loop While continueShip
                End If

                ' The last pass counts how many times each found ship name still appears bare in
                ' the remaining text.
                If Not String.IsNullOrWhiteSpace(msg) Then
                    'No match for a number - find count of how many times the ship name appear in the message
                    For Each ship In shipDic
                        ' The same boundary rule as the first pass applies: the name must be
                        ' followed by a space, an asterisk or a comma after a leading space, or it
                        ' must end the message.
                        If msg.ToLower.Contains(" " & ship.Value.Name.ToLower & " ") OrElse msg.ToLower.Contains(" " & ship.Value.Name.ToLower & "*") OrElse msg.ToLower.Contains(" " & ship.Value.Name.ToLower & ",") OrElse (msg.Length >= ship.Value.Name.Length AndAlso msg.ToLower.Substring(msg.Length - ship.Value.Name.Length) = ship.Value.Name.ToLower) Then
                            If msg.ToLower.Contains(" " & ship.Value.Name.ToLower & "*") Then
                                ' Counts are added, not set, so a ship with an explicit count that
                                ' is also mentioned bare gets both. For example, a count of 0 plus
                                ' two " rifter*" mentions gives 2.
                                ship.Value.Count += ApplicationConstants.CountWordOccurrences(msg.ToLower, " " & ship.Value.Name.ToLower & "*")
                                msg = msg.ToLower.Replace(" " & ship.Value.Name.ToLower & "*", String.Empty)
                                msgCopy = msgCopy.ToLower.Replace(" " & ship.Value.Name.ToLower & "*", String.Empty)
                            ElseIf msg.ToLower.Contains(" " & ship.Value.Name.ToLower & ",") Then
                                ship.Value.Count += ApplicationConstants.CountWordOccurrences(msg.ToLower, " " & ship.Value.Name.ToLower & ",")
                                msg = msg.ToLower.Replace(" " & ship.Value.Name.ToLower & ",", String.Empty)
                                msgCopy = msgCopy.ToLower.Replace(" " & ship.Value.Name.ToLower & ",", String.Empty)
                            Else
                                ' This branch handles the space-follows and end-of-message cases;
                                ' it counts and removes " name" without any trailing character.
                                ship.Value.Count += ApplicationConstants.CountWordOccurrences(msg.ToLower, " " & ship.Value.Name.ToLower)
                                msg = msg.ToLower.Replace(" " & ship.Value.Name.ToLower, String.Empty)
                                msgCopy = msgCopy.ToLower.Replace(" " & ship.Value.Name.ToLower, String.Empty)
                            End If

                        End If
                    Next
                End If
                ' The caller receives msgCopy: every counted fragment and bare name is removed,
                ' and the text is lowercased wherever a replacement ran.
                msg = msgCopy
            End If

        Catch ex As Exception
            ' On failure the message is logged, then both ByRef outputs are reset so the caller
            ' sees no ships and no remaining text.
            Log($"Message: ""{msg}"" failed to parse with exception: {ex.Message} ")
            msg = String.Empty
            shipDic.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Treats msg as a list of character names separated by double spaces. Single spaces stay
    ''' inside a name, so "abc def  ghi" yields "abc def" and "ghi". Each name is trimmed, passed
    ''' through ApplicationConstants.ToProper and appended to the ByRef list. The return value is
    ''' True when the list is non-empty, which also counts entries the caller passed in. An empty or
    ''' whitespace msg returns False, leaving the list as it was apart from being created.
    ''' </summary>
    Private Function TryFindNames(ByRef msg As String,
                               ByRef names As List(Of NigsCharacter)) As Boolean

        If names Is Nothing Then
            names = New List(Of NigsCharacter)
        End If

        If String.IsNullOrWhiteSpace(msg) Then
            Return False
        Else
            ' RemoveEmptyEntries drops the empty pieces produced by runs of four or more spaces.
            Dim namesString As String() = msg.Split(New String() {"  "}, StringSplitOptions.RemoveEmptyEntries)
            For Each str As String In namesString
                names.Add(New NigsCharacter(ApplicationConstants.ToProper(str.Trim)))
                ' Removing each name from msg leaves only separators behind; msg ends up
                ' lowercased once any name was found.
                msg = msg.ToLower.Replace(str.ToLower, String.Empty)
            Next
            Return names.Count <> 0
        End If
    End Function


    ''' <summary>
    ''' On each tick, entries whose PreviousIntelMessage has expired for the
    ''' IntelMessageDuplicateTimeFrame window are removed from _previousMessagesDic. A failed
    ''' removal is only logged, and the entry is tried again on the next tick.
    ''' </summary>
    Private Sub _bagClearTimer_Tick(sender As Object, e As EventArgs) Handles _bagClearTimer.Tick
        ' value only receives the removed entry, as TryRemove requires; it is not used afterwards.
        Dim value As PreviousIntelMessage = Nothing
        ' Entries are removed while the dictionary is being enumerated. This relies on the
        ' concurrent-dictionary behaviour implied by the TryRemove call and not on a snapshot.
        For Each m In _previousMessagesDic
            If m.Value.HasExpired(ApplicationConstants.IntelMessageDuplicateTimeFrame) AndAlso
                Not _previousMessagesDic.TryRemove(m.Key, value) Then
                Log("Failed to remove a previous message from the dictionary...")
            End If
        Next
    End Sub

    ''' <summary>
    ''' A new chat log directory re-runs Initialize so the manager works from the new location; the
    ''' event's new value is not read here.
    ''' </summary>
    Private Sub _userSettings_ChatLogDirectoryChanged(sender As Object, e As PropertyChangedExtEventArgs(Of String)) Handles _userSettings.ChatLogDirectoryChanged
        Initialize()
    End Sub
    ''' <summary>
    ''' A change to the game log directory re-runs the same full Initialize as a chat log directory
    ''' change.
    ''' </summary>
    Private Sub _userSettings_GameLogDirectoryChanged(sender As Object, e As PropertyChangedExtEventArgs(Of String)) Handles _userSettings.GameLogDirectoryChanged
        Initialize()
    End Sub

End Class
End Namespace
