' Finds a solar system name and ship names inside a chat message. System lookup works in stages:
' exact full names first, then short-name prefixes, then narrowing by the region of the home or
' current local system, and finally by jump distance. On success the matched token is removed from
' msg, which is lowercased and handed back through ByRef. The ship and system-name overloads wrap
' the main methods and flatten their results into strings.
Imports System.ServiceModel
Imports System.Text.RegularExpressions
Imports Essence.Core
Imports Essence.EntityFramework
Imports Essence.Tables.Map
Imports Exceptionless
Imports Exceptionless.Logging
Imports Near.Core.Entities.IntelEntities
Imports Talmedor.Util

Namespace Core
Partial Public Class ChatLogsManager
    Inherits NotifyPropertyChangedExtObject

#Region "CoreObjects"
#End Region

#Region "MonitorChatLogs"

    ''' <summary>
    ''' Returns True and a clone of the matched system only when exactly one system is settled on.
    ''' On success msg comes back lowercased with the matched token removed. On failure system is
    ''' not assigned, though msg may already carry the leading space added below.
    ''' </summary>
    Public Function TryFindSystem(ByRef msg As String, ByRef system As IntelSolarSystem) As Boolean
        If String.IsNullOrWhiteSpace(msg) Then
            Return False
        Else
            ' The leading space lets a name at the very start of the message match the same "
            ' name" patterns as one in the middle.
            If Not msg.StartsWith(" ") Then
                msg = " " & msg
            End If
        End If

        ' First pass, over full names. The first entry of ParseSystemsView that matches in any of
        ' the three forms wins, and later entries are not checked.
        For Each checkSystem As IntelSolarSystem In _userSettings.ParseSystemsView
            If checkSystem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(checkSystem.Name) Then
                If msg.ToLower.Contains(" " + checkSystem.Name.ToLower + " ") Then
                    system = checkSystem.Clone
                    ' The lookahead removes only whole-token occurrences and keeps the following
                    ' space. For example, " 1dq1-a hostile" becomes " hostile".
                    msg = Regex.Replace(msg.ToLower, " " & Regex.Escape(system.Name.ToLower) & "(?= |\z)", String.Empty)
                    Return True
                ElseIf msg.ToLower.Contains(" " + checkSystem.Name.ToLower + "*") Then
                    system = checkSystem.Clone
                    msg = msg.ToLower.Replace(" " + system.Name.ToLower + "*", String.Empty)
                    Return True
                ElseIf msg.ToLower.EndsWith(" " + checkSystem.Name.ToLower) Then
                    system = checkSystem.Clone
                    msg = Regex.Replace(msg.ToLower, " " & Regex.Escape(system.Name.ToLower) & "(?= |\z)", String.Empty)
                    Return True
                End If
            End If
        Next

        ' Keys are full names, so two candidates with the same name would make Add throw an
        ' ArgumentException.
        Dim possibleSystems As New Dictionary(Of String, IntelSolarSystem)

        For Each checkSystem As IntelSolarSystem In _userSettings.ParseSystemsView
            ' This Contains test is a cheap pre-filter before building a regex. A candidate needs
            ' both a short name and a full name.
            If checkSystem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(checkSystem.ShortName) AndAlso Not String.IsNullOrWhiteSpace(checkSystem.Name) AndAlso msg.ToLower.Contains(" " + checkSystem.ShortName.ToLower) Then

                Dim match As Match
                Dim extra As String

                Try
                    ' The short name is used as pattern text. The match is the first occurrence
                    ' anywhere in msg, not only after a space, and extra captures the rest of that
                    ' token.
                    Dim shortNamePattern As New Regex($"{checkSystem.ShortName.ToLower}(?<extra>[^\s]*)", RegexOptions.Compiled)
                    match = shortNamePattern.Match(msg.ToLower)

                    If match.Success Then
                        extra = match.Groups("extra").Value
                        ' Keeps the system only if the typed token is part of the full name. With
                        ' short name "1dq" and msg " 1dq1 red", extra is "1" and "1dq1-a" contains
                        ' "1dq1", so it is kept. A token "1dqx" would be rejected.
                        If checkSystem.Name.ToLower.Contains($"{checkSystem.ShortName.ToLower}{extra}") Then
                            possibleSystems.Add(checkSystem.Name, checkSystem)
                        End If
                    End If

                Catch ex As RegexMatchTimeoutException
                    ' A timeout skips only this candidate, and the loop goes on with the next one.
                    Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                    ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Warn).Submit()
                End Try

            End If
        Next

        ' A single short-name candidate is accepted with no region or distance check.
        If possibleSystems.Count = 1 Then

            system = possibleSystems.Values(0).Clone
            Dim match As Match
            Dim extra As String

            If msg.ToLower.Contains($" {possibleSystems.Values(0).ShortName.ToLower}*") Then
                msg = msg.ToLower.Replace($" {possibleSystems.Values(0).ShortName.ToLower}*", String.Empty)
            ElseIf msg.ToLower.Contains($" {possibleSystems.Values(0).ShortName.ToLower} ") Then
                ' Removes " short" but leaves the following space, so " 1dq red" becomes " red".
                msg = msg.ToLower.Replace($" {possibleSystems.Values(0).ShortName.ToLower}", String.Empty)
            Else
                ' The token carries extra characters. " 1dq1 red" has no " 1dq*" and no " 1dq ",
                ' so extra is "1" and " 1dq1" is removed, giving " red".
                Try
                    Dim shortNamePattern As New Regex($"{possibleSystems.Values(0).ShortName.ToLower}(?<extra>[^\s]*)", RegexOptions.Compiled)
                    match = shortNamePattern.Match(msg.ToLower)

                    If match.Success Then
                        extra = match.Groups("extra").Value
                        msg = msg.ToLower.Replace($" {possibleSystems.Values(0).ShortName.ToLower}{extra}", String.Empty)
                    End If

                Catch ex As RegexMatchTimeoutException
                    Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                    ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Warn).Submit()
                End Try
            End If

            ' Returns True even when nothing was stripped, for example when the short name was not
            ' preceded by a space.
            Return True
        ElseIf possibleSystems.Count > 1 Then

            Dim fineFilteredPossibleSystems As New Dictionary(Of String, IntelSolarSystem)

            If possibleSystems.Count > 1 Then
                For Each possibleSystem As KeyValuePair(Of String, IntelSolarSystem) In possibleSystems
                    ' Keeps the candidates in the home system's region or in the current local
                    ' system's region.
                    If (_userSettings.HomeSystem IsNot Nothing AndAlso possibleSystem.Value.RegionName = _userSettings.HomeSystem.RegionName) OrElse (_intelMngr.CurrentLocalSystem IsNot Nothing AndAlso possibleSystem.Value.RegionName = _intelMngr.CurrentLocalSystem.Region.Name) Then
                        fineFilteredPossibleSystems.Add(possibleSystem.Value.Name, possibleSystem.Value)
                    End If
                Next possibleSystem
            End If

            ' The nearest-system fallback runs only when no candidate passed the region filter.
            ' Distances are taken from the current local system, else from the home system.
            ' Without either it gives up, and msg is not stripped.
            If fineFilteredPossibleSystems.Count = 0 Then
                If _intelMngr.CurrentLocalSystem Is Nothing AndAlso _userSettings.HomeSystem Is Nothing Then
                    Return False
                Else
                    Dim candidateSystem As SolarSystem = Nothing
                    Dim nearestSystem As SolarSystem = Nothing
                    Dim candidateRange As Integer

                    ' -1 means no range has been recorded yet. Because only a strictly smaller
                    ' range replaces the best, the first candidate found wins a tie. A negative
                    ' range (unreachable or beyond 100 jumps) is kept only until a candidate
                    ' with a jump count is found.
                    Dim nearestRange = -1

                    For Each possibleSystem As KeyValuePair(Of String, IntelSolarSystem) In possibleSystems
                        If Not String.IsNullOrWhiteSpace(possibleSystem.Value.Name) Then
                            If _myCore.Browser.TryFindSolarSystemByName(possibleSystem.Value.Name, candidateSystem) Then

                                If _intelMngr.CurrentLocalSystem IsNot Nothing Then
                                    ' When a current local system exists, it takes precedence over
                                    ' the home system as the distance origin.
                                    candidateRange = _intelMngr.CurrentLocalSystem.RangeTo(candidateSystem)
                                ElseIf _userSettings.HomeSystem IsNot Nothing Then
                                    Dim homeSystem As SolarSystem = Nothing
                                    ' The result of this lookup is ignored, so homeSystem stays
                                    ' Nothing if the home name is not found.
                                    _myCore.Browser.TryFindSolarSystemByName(_userSettings.HomeSystem.Name, homeSystem)
                                    candidateRange = candidateSystem.RangeTo(homeSystem)
                                End If

                                If nearestRange = -1 Then
                                    nearestRange = candidateRange
                                    nearestSystem = candidateSystem
                                ElseIf candidateRange >= 0 AndAlso (nearestRange < 0 OrElse candidateRange < nearestRange) Then
                                    nearestRange = candidateRange
                                    nearestSystem = candidateSystem
                                End If
                            End If
                        End If
                    Next possibleSystem

                    ' Maps the nearest map system back to its candidate entry by name.
                    If nearestSystem IsNot Nothing Then
                        For Each possibleSystem As KeyValuePair(Of String, IntelSolarSystem) In possibleSystems
                            If nearestSystem.Name = possibleSystem.Value.Name Then
                                fineFilteredPossibleSystems.Add(possibleSystem.Value.Name, possibleSystem.Value)
                            End If
                        Next possibleSystem
                    End If
                End If
            End If

            ' Exactly one survivor is stripped from msg the same way as the single short-name
            ' candidate above.
            If fineFilteredPossibleSystems.Count = 1 Then
                system = fineFilteredPossibleSystems.Values(0).Clone
                ' With no short name there is nothing to strip, so msg is left as it is.
                If fineFilteredPossibleSystems.Values(0).ShortName Is Nothing Then
                    Return True
                Else


                    Dim match As Match
                    Dim extra As String

                    If msg.ToLower.Contains($" {fineFilteredPossibleSystems.Values(0).ShortName.ToLower}*") Then
                        msg = msg.ToLower.Replace($" {fineFilteredPossibleSystems.Values(0).ShortName.ToLower}*", String.Empty)
                    ElseIf msg.ToLower.Contains($" {fineFilteredPossibleSystems.Values(0).ShortName.ToLower} ") Then
                        msg = msg.ToLower.Replace($" {fineFilteredPossibleSystems.Values(0).ShortName.ToLower}", String.Empty)
                    Else
                        Try
                            Dim shortNamePattern As New Regex($"{fineFilteredPossibleSystems.Values(0).ShortName.ToLower}(?<extra>[^\s]*)", RegexOptions.Compiled)
                            match = shortNamePattern.Match(msg.ToLower)

                            If match.Success Then
                                extra = match.Groups("extra").Value
                                msg = msg.ToLower.Replace($" {fineFilteredPossibleSystems.Values(0).ShortName.ToLower}{extra}", String.Empty)
                            End If

                        Catch ex As RegexMatchTimeoutException
                            Log($"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'")
                            ExceptionlessClient.Default.CreateLog(_appName, $"Match timed out after: {ex.MatchTimeout.TotalSeconds} seconds - Pattern: '{ex.Pattern}' - Input: '{ex.Input}'", LogLevel.Warn).Submit()
                        End Try
                    End If

                    Return True
                End If
            ElseIf fineFilteredPossibleSystems.Count > 1 Then
                ' When several candidates share the region, no distance fallback is tried and the
                ' method returns False.
                Log("Discarded intel due to multiple possible systems.")
            End If
        End If

        ' Also reached when the region filter and the distance fallback leave nothing.
        Return False
    End Function

    ''' <summary>
    ''' systemName is written only on success, because the main overload assigns system only on its
    ''' True paths. On failure it keeps whatever the caller passed in.
    ''' </summary>
    Public Function TryFindSystem(ByRef msg As String, ByRef systemName As String) As Boolean
        Dim system As IntelSolarSystem = Nothing
        Dim returnValue = TryFindSystem(msg, system)

        If system IsNot Nothing Then
            systemName = system.Name
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Returns True when any ship was found. msg gets the same leading space so the helper's
    ''' lookups see a leading space even before the first word.
    ''' </summary>
    Public Function TryFindShips(ByRef msg As String, ByRef s As List(Of IntelShip)) As Boolean
        If Not msg.StartsWith(" ") Then
            msg = " " & msg
        End If

        ' The same dictionary is passed to both helper calls, so matches from the ship list and
        ' from the extra identifiers end up in one collection.
        Dim ships As New Dictionary(Of String, IntelShip)

        TryFindShipsHelper(msg, ships, _userSettings.Ships)
        TryFindShipsHelper(msg, ships, _userSettings.ExtraShipIdentifiersList)

        s = ships.Values.ToList

        If s Is Nothing Then
            s = New List(Of IntelShip)
        End If

        Return s.Count <> 0
    End Function

    ''' <summary>
    ''' Joins the found ship names with "; ". For example, Rifter and Merlin give "Rifter; Merlin".
    ''' </summary>
    Public Function TryFindShips(ByRef msg As String, ByRef ships As String) As Boolean
        Dim listOfIntelShips As New List(Of IntelShip)
        Dim returnValue = TryFindShips(msg, listOfIntelShips)

        For Each s As IntelShip In listOfIntelShips
            ' If ships already holds text, the new names are appended to it rather than replacing
            ' it.
            If String.IsNullOrWhiteSpace(ships) Then
                ships = s.Name
            Else
                ships = ships & "; " & s.Name
            End If
        Next s

        Return returnValue
    End Function

#End Region

End Class
End Namespace
