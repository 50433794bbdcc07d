' Builds spoken alerts with System.Speech. Two routines turn a game log event, a faction spawn or
' the end of combat, into a prompt and queue it on the shared synthesizer. A third builds a
' status-request prompt for a location and returns it to the caller. Each one picks a phrasing
' with the shared random generator, lets user settings pin it to the first phrasing, and wraps the
' text in a StartVoice/EndVoice pair for the radius's chosen voice. Text comes from WPF
' application resources when the voice and language cultures allow it. Otherwise, or when a lookup
' throws, it falls back to fixed English text with an en-US culture.
Imports System.Globalization
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Threading
Imports System.Windows
Imports System.Xml.Serialization
Imports Essence.Core
Imports Essence.Tables.Enums
Imports Near.Core.Entities.GameLogEntities
Imports Near.Core.Entities.IntelEntities
Imports Near.Util
Imports Talmedor
Imports Talmedor.Util

Namespace Core

    ''' <summary>
    ''' Responsible for identifying and generating audio messages. Singleton not thread safe.
    ''' </summary>
    Partial Public Class AudioManager
        Inherits NotifyPropertyChangedExtObject

#Region "Fields"

#Region "Synthesizers"

#End Region

#End Region 'Fields

#Region "Properties"

#End Region

#Region "Privates"

#Region "PlayVoice"

        ''' <summary>
        ''' Call for a faction spawn.
        ''' </summary>
        ''' <param name="gamelogInstance">The game log.</param>
        ''' <param name="a">The Audio.</param>
        ''' <remarks></remarks>
        Private Sub PlayVoiceFactionSpawn(ByVal gamelogInstance As GameLog, ByVal a As Entities.AudioEntities.AudioRadius)
            ' Holds the phrasing index, 0 to 3; each Select Case branch below builds one phrasing.
            Dim voiceOptionNumber As Integer
            ' Without a voice there is no culture or voice name to build the prompt from, so the
            ' event is dropped silently.
            If a.CurrentVoice Is Nothing Then
                Exit Sub
            End If
            ' The upper bound of Next is exclusive, so this yields 0, 1, 2 or 3, one value for
            ' each of the four Case branches.
            voiceOptionNumber = _randomGenerator.Next(0, 4)
            'Alternately we have the options to playing only one message or disabling messages after the first selection.
            'We'll start with the first option and make it so.
            If Not _userSettings.VaryMessages OrElse _userSettings.PlayRatSpecificNotification Then
                ' Phrasing 0 is the one that names the spawn type. It is forced when variation is
                ' off or when the rat-specific setting is on, so VaryMessages True with
                ' PlayRatSpecificNotification True still gives option 0.
                voiceOptionNumber = 0
            End If
            ' The log records the option after any override, so it shows the phrasing that is
            ' actually built.
            Log(String.Format("Play faction spawn audio message option: {0}!", voiceOptionNumber))
            ' The builder starts in the voice's own culture; the literal-English paths below clear
            ' it and switch to en-US.
            Dim promptString As New PromptBuilder(New CultureInfo(a.CurrentVoice.Culture))
            ' Opens the voice element that the EndVoice after the Select closes, which is why
            ' every path that clears content opens it again.
            promptString.StartVoice(a.CurrentVoice.Name)
            Select Case voiceOptionNumber
                Case 0
                    'We can add new speech by MessageID. 
                    'Insert sentences such as "Knock Knock {Whos's Their?} it's a faction class!!
                    Try
                        ' Resources are used when the voice is not English or when the user
                        ' language is English; only an English voice with a non-English language
                        ' gets literal English. Example: voice de-DE with language fr-FR takes
                        ' resources, while voice en-GB with language de-DE takes the literal text.
                        If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then 'Defaults to building statement with pre-recorded elements.
                            ' The flags are tested in a fixed order, so if several are set the
                            ' first wins: capital, then commander, hauler and officer, with the
                            ' generic faction text when none is set.
                            If gamelogInstance.IsCapitalSpawnMsg Then
                                promptString.AppendText(CType(Application.Current.FindResource("A_46"), String))
                            ElseIf gamelogInstance.IsCommanderSpawnMsg Then
                                promptString.AppendText(CType(Application.Current.FindResource("A_47"), String))
                            ElseIf gamelogInstance.IsHaulerSpawnMsg Then
                                promptString.AppendText(CType(Application.Current.FindResource("A_48"), String))
                            ElseIf gamelogInstance.IsOfficerSpawnMsg Then
                                promptString.AppendText(CType(Application.Current.FindResource("A_49"), String))
                            Else
                                promptString.AppendText(CType(Application.Current.FindResource("A_50"), String))
                            End If
                            ' The shared suffix is appended after whichever type-specific resource
                            ' was chosen above.
                            promptString.AppendText(CType(Application.Current.FindResource("A_45"), String))
                        Else 'Otherwise it builds the statement dynamically.
                            ' ClearContent also discards the voice opened earlier, so the voice is
                            ' started again before any text is added.
                            promptString.ClearContent()
                            promptString.StartVoice(a.CurrentVoice.Name)
                            ' The literal sentences are English, so the builder culture is set to
                            ' en-US to match them, whatever the voice's own culture is.
                            promptString.Culture = New CultureInfo("en-US")
                            If gamelogInstance.IsCapitalSpawnMsg Then
                                promptString.AppendText("Capital")
                            ElseIf gamelogInstance.IsCommanderSpawnMsg Then
                                promptString.AppendText("Commander")
                            ElseIf gamelogInstance.IsHaulerSpawnMsg Then
                                promptString.AppendText("Hauler")
                            ElseIf gamelogInstance.IsOfficerSpawnMsg Then
                                promptString.AppendText("Officer")
                            Else
                                promptString.AppendText("Faction")
                            End If
                            promptString.AppendText("spawn detected!")
                        End If
                    Catch ex As Exception 'Fail back on dynamic build
                        ' Any failure lands here, such as a missing resource key or a resource
                        ' that is not a string. The builder is wiped because the type resource may
                        ' already be appended when the suffix lookup fails; without the wipe the
                        ' fallback would follow half a sentence.
                        promptString.ClearContent()
                        promptString.StartVoice(a.CurrentVoice.Name)
                        promptString.Culture = New CultureInfo("en-US")
                        If gamelogInstance.IsCapitalSpawnMsg Then
                            promptString.AppendText("Capital")
                        ElseIf gamelogInstance.IsCommanderSpawnMsg Then
                            promptString.AppendText("Commander")
                        ElseIf gamelogInstance.IsHaulerSpawnMsg Then
                            promptString.AppendText("Hauler")
                        ElseIf gamelogInstance.IsOfficerSpawnMsg Then
                            promptString.AppendText("Officer")
                        Else
                            promptString.AppendText("Faction")
                        End If
                        promptString.AppendText("spawn detected!")
                    End Try
                ' Fixed phrasing with no event detail. It uses the same culture rule and the same
                ' fallback as option 0.
                Case 1
                    Try
                        If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                            promptString.AppendText(CType(Application.Current.FindResource("A_41"), String))
                        Else
                            promptString.ClearContent()
                            promptString.StartVoice(a.CurrentVoice.Name)
                            promptString.Culture = New CultureInfo("en-US")
                            promptString.AppendText("Something shiny is shooting at you!")
                        End If
                    Catch ex As Exception
                        ' A single append precedes any failure here, but the builder is still
                        ' reset so the fallback always gets an en-US culture.
                        promptString.ClearContent()
                        promptString.StartVoice(a.CurrentVoice.Name)
                        promptString.Culture = New CultureInfo("en-US")
                        promptString.AppendText("Something shiny is shooting at you!")
                    End Try
                ' Another fixed phrasing, reachable only when variation is allowed and the
                ' rat-specific setting is off.
                Case 2
                    Try
                        If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                            promptString.AppendText(CType(Application.Current.FindResource("A_43"), String))
                        Else
                            promptString.ClearContent()
                            promptString.StartVoice(a.CurrentVoice.Name)
                            promptString.Culture = New CultureInfo("en-US")
                            promptString.AppendText("My precious, mine, mine, mine!")
                        End If
                    Catch ex As Exception
                        promptString.ClearContent()
                        promptString.StartVoice(a.CurrentVoice.Name)
                        promptString.Culture = New CultureInfo("en-US")
                        promptString.AppendText("My precious, mine, mine, mine!")
                    End Try
                ' The only phrasing that speaks the game log's own classification text, followed
                ' by a resource suffix or a literal one.
                Case 3
                    Try
                        If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                            ' SpawnClassificationStr is appended unchanged on every path, so it is
                            ' spoken in whatever language the game log holds, not the resource
                            ' language.
                            promptString.AppendText(gamelogInstance.SpawnClassificationStr)
                            promptString.AppendText(CType(Application.Current.FindResource("A_44"), String))
                        Else
                            promptString.ClearContent()
                            promptString.StartVoice(a.CurrentVoice.Name)
                            promptString.Culture = New CultureInfo("en-US")
                            promptString.AppendText(gamelogInstance.SpawnClassificationStr)
                            promptString.AppendText("is shooting at you!")
                        End If
                    Catch ex As Exception
                        promptString.ClearContent()
                        promptString.StartVoice(a.CurrentVoice.Name)
                        promptString.Culture = New CultureInfo("en-US")
                        promptString.AppendText(gamelogInstance.SpawnClassificationStr)
                        promptString.AppendText("is shooting at you!")
                    End Try
            End Select
            ' Closes the single voice left open by every branch, whether it was opened at the top
            ' or again after a reset.
            promptString.EndVoice()
            ' SpeakAsync queues the prompt and returns at once, so this method neither waits for
            ' playback nor interrupts speech already queued.
            _synth.SpeakAsync(promptString)
        End Sub


        ''' <summary>
        ''' Call for a player leaving combat 30 seconds prior.
        ''' </summary>
        ''' <param name="gamelogInstance">The game log.</param>
        ''' <param name="a">The Audio.</param>
        ''' <remarks></remarks>
        Private Sub PlayVoiceAfkRatting(ByVal gamelogInstance As GameLog, ByVal a As Entities.AudioEntities.AudioRadius)
            ' Both the voice and the log entry are required; if either is missing, the alert is
            ' dropped without a log line.
            If a.CurrentVoice Is Nothing OrElse gamelogInstance Is Nothing Then
                Exit Sub
            End If
            ' Because the upper bound is exclusive, Next(0, 1) always returns 0, so only the
            ' single phrasing below is ever built.
            Dim voiceOptionNumber = _randomGenerator.Next(0, 1)
            'Alternately we have the options to playing only one message or disabling messages after the first selection.
            'We'll start with the first option and make it so.
            If Not _userSettings.VaryMessages OrElse _userSettings.PlayRatSpecificNotification Then
                ' Kept in the same shape as the other alerts; with only option 0 possible, it
                ' changes nothing.
                voiceOptionNumber = 0
            End If
            Log(String.Format("Play afk ratting audio message option: {0}!", voiceOptionNumber))
            Dim promptString As New PromptBuilder(New CultureInfo(a.CurrentVoice.Culture))
            ' Opened here and closed by the EndVoice at the end, whether or not text was added
            ' between them.
            promptString.StartVoice(a.CurrentVoice.Name)
            'Ultimately you will be able to toggle between numeric and statement messages.

            If voiceOptionNumber = 0 Then 'We can add new speech by MessageID. "60"
                Try
                    ' Same culture rule as the faction spawn alert: resource A_51 is used unless
                    ' the voice is en-US or en-GB while the user language is neither.
                    If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then 'Defaults to building statement with pre-rec element.
                        promptString.AppendText(CType(Application.Current.FindResource("A_51"), String))
                    Else 'Otherwise it should build the statement dynamically.
                        ' Reset so the literal sentence is spoken under en-US and still sits
                        ' inside a freshly opened voice.
                        promptString.ClearContent()
                        promptString.StartVoice(a.CurrentVoice.Name)
                        promptString.Culture = New CultureInfo("en-US")
                        promptString.AppendText("Attention, no longer in combat!")
                    End If
                Catch ex As Exception
                    ' Reached when the A_51 lookup or its cast to String fails; the same literal
                    ' sentence as the English branch is built instead.
                    promptString.ClearContent()
                    promptString.StartVoice(a.CurrentVoice.Name)
                    promptString.Culture = New CultureInfo("en-US")
                    promptString.AppendText("Attention, no longer in combat!")
                End Try
            End If
            promptString.EndVoice()
            ' Queued without waiting, so a prompt already queued on the synthesizer plays first.
            _synth.SpeakAsync(promptString)
        End Sub

#End Region 'PlayVoice

#Region "PlayRadiusNotifications"

        ''' <summary>
        ''' Generates a prompt builder describing the system status report.
        ''' Is not responsible for talking over other speech requests.
        ''' </summary>
        ''' <param name="intelligence"></param>
        ''' <param name="a">The audio subject. Must not be null.</param>
        Private Function GenerateStatusMessage(ByVal intelligence As SystemIntel, ByVal a As Entities.AudioEntities.AudioRadius) As PromptBuilder
            ' Reads a.CurrentVoice without a check, so the caller must ensure a voice is set
            ' before calling.
            Dim promptString As New PromptBuilder(New CultureInfo(a.CurrentVoice.Culture))
            promptString.StartVoice(a.CurrentVoice.Name)
            ' A radius of 0 means the current location: no system lookup is done and intelligence
            ' is never read, so it may be Nothing there. Any other radius speaks the named system.
            If a.Radius = 0 Then
                ' Four generic phrasings, 0 to 3, since the upper bound is exclusive.
                Dim VoiceOptionNumber = _randomGenerator.Next(0, 4)
                'Alternately we have the options to playing only one message or disabling messages after the first selection.
                'We'll start with the first option and make it so.
                If Not _userSettings.VaryMessages Then
                    ' Only VaryMessages pins the choice here; unlike the two Play routines, the
                    ' rat-specific setting is not consulted.
                    VoiceOptionNumber = 0
                End If
                Select Case VoiceOptionNumber
                    Case 0
                        Try
                            ' Reverse form of the Play routines' test: resources are used only
                            ' when the voice is en-US or en-GB and the user language is one of
                            ' those too. Example: voice en-US with language de-DE gets the literal
                            ' sentence.
                            If (a.CurrentVoice.Culture = "en-US" OrElse a.CurrentVoice.Culture = "en-GB") AndAlso (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then 'Defaults to building statement with pre-record elements.
                                promptString.AppendText(CType(Application.Current.FindResource("A_2"), String))
                            Else 'Otherwise it builds the statement dynamically.
                                ' Appended without a reset, so the builder keeps the voice's own
                                ' culture; nothing has been appended yet, so nothing needs
                                ' clearing.
                                promptString.AppendText("The status of your current location has been requested.")
                            End If
                        Catch ex As Exception 'Fail back on dynamic build
                            ' A failed lookup throws before anything is appended, so the fallback
                            ' can append straight away.
                            promptString.AppendText("The status of your current location has been requested.")
                        End Try
                    Case 1
                        Try
                            If (a.CurrentVoice.Culture = "en-US" OrElse a.CurrentVoice.Culture = "en-GB") AndAlso (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then 'Defaults to building statement with pre-record elements.
                                promptString.AppendText(CType(Application.Current.FindResource("A_3"), String))
                                ' Both the word and its pronunciation come from resources, so each
                                ' language can control how that word is voiced.
                                promptString.AppendTextWithPronunciation(CType(Application.Current.FindResource("A_Broadcast"), String), CType(Application.Current.FindResource("A_BroadcastPronunciation"), String))
                            Else 'Otherwise it builds the statement dynamically.
                                ' Option 1 appends two pieces, so its literal path resets the
                                ' builder, opens the voice again and uses en-US.
                                promptString.ClearContent() 'if we got a fail early get a fresh start.
                                promptString.StartVoice(a.CurrentVoice.Name)
                                promptString.Culture = New CultureInfo("en-US")
                                promptString.AppendText("A status request for your current location has been ")
                                ' The IPA pronunciation fixes how this one word is spoken, apart
                                ' from the synthesizer's own reading.
                                promptString.AppendTextWithPronunciation("broadcast", "ˈbrɔːdkɑːst")
                            End If
                        Catch ex As Exception 'Fail back on dynamic build
                            ' A_3 may already be appended when the A_Broadcast lookup fails, so
                            ' the builder is cleared to avoid a partial sentence before the
                            ' fallback.
                            promptString.ClearContent() 'if we got a fail early or later in the TaskList get a fresh start.
                            promptString.StartVoice(a.CurrentVoice.Name)
                            promptString.Culture = New CultureInfo("en-US")
                            promptString.AppendText("A status request for your current location has been ")
                            promptString.AppendTextWithPronunciation("broadcast", "ˈbrɔːdkɑːst")
                        End Try
                    Case 2
                        Try
                            If (a.CurrentVoice.Culture = "en-US" OrElse a.CurrentVoice.Culture = "en-GB") AndAlso (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then 'Defaults to building statement with pre-record elements.
                                promptString.AppendText(CType(Application.Current.FindResource("A_4"), String))
                            Else 'Otherwise it builds the statement dynamically.
                                promptString.AppendText("Please report the status of your current location.")
                            End If
                        Catch ex As Exception 'Fail back on dynamic build
                            promptString.AppendText("Please report the status of your current location.")
                        End Try

                    Case 3
                        Try
                            If (a.CurrentVoice.Culture = "en-US" OrElse a.CurrentVoice.Culture = "en-GB") AndAlso (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then 'Defaults to building statement with pre-record elements.
                                promptString.AppendText(CType(Application.Current.FindResource("A_5"), String))
                            Else 'Otherwise it builds the statement dynamically.
                                promptString.AppendText("Do you see any hostiles?")
                            End If
                        Catch ex As Exception 'Fail back on dynamic build
                            promptString.AppendText("Do you see any hostiles?")
                        End Try
                End Select
            Else
                ' Receives the lookup result; it stays Nothing when the name is not found.
                Dim solarSystem As Essence.Tables.Map.SolarSystem = Nothing
                ' When the system name is unknown, nothing is appended, and the returned prompt
                ' holds only the empty voice element.
                If (_myCore.Browser.TryFindSolarSystemByName(intelligence.SystemName, solarSystem)) Then
                    ' Two phrasings here, 0 or 1, since the upper bound is exclusive.
                    Dim VoiceOptionNumber = _randomGenerator.Next(0, 2)
                    'Alternately we have the options to playing only one message or disabling messages after the first selection.
                    'We'll start with the first option and make it so.
                    If Not _userSettings.VaryMessages Then
                        VoiceOptionNumber = 0
                    End If
                    Select Case VoiceOptionNumber
                        Case 0
                            ' Null-sec names are read with SayAs.SpellOut, character by character.
                            ' The name is therefore its own hinted element between the resource
                            ' texts rather than part of one string.
                            If solarSystem.SecurityStatus = SecurityStatuses.NullSec Then
                                Try
                                    If (a.CurrentVoice.Culture = "en-US" OrElse a.CurrentVoice.Culture = "en-GB") AndAlso (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        promptString.AppendText(CType(Application.Current.FindResource("A_6"), String))
                                        ' The hint applies only to the system name; the
                                        ' surrounding resource texts are read normally.
                                        promptString.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                        promptString.AppendText(CType(Application.Current.FindResource("A_7"), String))
                                    Else
                                        promptString.ClearContent()
                                        promptString.StartVoice(a.CurrentVoice.Name)
                                        promptString.Culture = New CultureInfo("en-US")
                                        promptString.AppendText("The status of ")
                                        promptString.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                        promptString.AppendText(" has been requested.")
                                    End If
                                Catch ex As Exception
                                    ' A_6 and the spelled-out name may already be in the builder
                                    ' when the A_7 lookup fails, so it is cleared before the
                                    ' literal sentence is rebuilt.
                                    promptString.ClearContent()
                                    promptString.StartVoice(a.CurrentVoice.Name)
                                    promptString.Culture = New CultureInfo("en-US")
                                    promptString.AppendText("The status of ")
                                    promptString.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                    promptString.AppendText(" has been requested.")
                                End Try
                            Else
                                Try
                                    If (a.CurrentVoice.Culture = "en-US" OrElse a.CurrentVoice.Culture = "en-GB") AndAlso (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        ' Other systems embed the name in a single interpolated
                                        ' string between A_6 and A_7, so the synthesizer reads the
                                        ' name as ordinary text.
                                        promptString.AppendText($"{CType(Application.Current.FindResource("A_6"), String)}{intelligence.SystemName}{CType(Application.Current.FindResource("A_7"), String)}")
                                    Else
                                        promptString.ClearContent()
                                        promptString.StartVoice(a.CurrentVoice.Name)
                                        promptString.Culture = New CultureInfo("en-US")
                                        promptString.AppendText($"The status of {intelligence.SystemName} has been requested.")
                                    End If
                                Catch ex As Exception
                                    ' Every lookup in the line above runs before anything is
                                    ' appended, but the reset still gives the fallback an en-US
                                    ' culture.
                                    promptString.ClearContent()
                                    promptString.StartVoice(a.CurrentVoice.Name)
                                    promptString.Culture = New CultureInfo("en-US")
                                    promptString.AppendText($"The status of {intelligence.SystemName} has been requested.")
                                End Try
                            End If

                        ' This phrasing announces the request as broadcast and ends with the
                        ' pronunciation-hinted word, in both the null-sec and other forms.
                        Case 1
                            If solarSystem.SecurityStatus = SecurityStatuses.NullSec Then 'Defaults to building statement with pre-record elements.
                                Try
                                    If (a.CurrentVoice.Culture = "en-US" OrElse a.CurrentVoice.Culture = "en-GB") AndAlso (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        promptString.AppendText(CType(Application.Current.FindResource("A_8"), String))
                                        promptString.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                        promptString.AppendText(CType(Application.Current.FindResource("A_9"), String))
                                        ' Appended last, so a failure here leaves three pieces in
                                        ' the builder; the catch below clears them.
                                        promptString.AppendTextWithPronunciation(CType(Application.Current.FindResource("A_Broadcast"), String), CType(Application.Current.FindResource("A_BroadcastPronunciation"), String))
                                    Else
                                        promptString.ClearContent()
                                        promptString.StartVoice(a.CurrentVoice.Name)
                                        promptString.Culture = New CultureInfo("en-US")
                                        promptString.AppendText("A status request for ")
                                        promptString.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                        promptString.AppendText(" has been")
                                        promptString.AppendTextWithPronunciation("broadcast", "ˈbrɔːdkɑːst")
                                    End If
                                Catch ex As Exception
                                    promptString.ClearContent()
                                    promptString.StartVoice(a.CurrentVoice.Name)
                                    promptString.Culture = New CultureInfo("en-US")
                                    promptString.AppendText("A status request for ")
                                    promptString.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                    promptString.AppendText(" has been")
                                    promptString.AppendTextWithPronunciation("broadcast", "ˈbrɔːdkɑːst")
                                End Try
                            Else
                                Try
                                    If (a.CurrentVoice.Culture = "en-US" OrElse a.CurrentVoice.Culture = "en-GB") AndAlso (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        ' Same single-string embedding as option 0 for systems
                                        ' that are not null-sec, with the broadcast word appended
                                        ' separately for its pronunciation.
                                        promptString.AppendText($"{CType(Application.Current.FindResource("A_8"), String)}{intelligence.SystemName}{CType(Application.Current.FindResource("A_9"), String)}")
                                        promptString.AppendTextWithPronunciation(CType(Application.Current.FindResource("A_Broadcast"), String), CType(Application.Current.FindResource("A_BroadcastPronunciation"), String))
                                    Else
                                        promptString.ClearContent()
                                        promptString.StartVoice(a.CurrentVoice.Name)
                                        promptString.Culture = New CultureInfo("en-US")
                                        promptString.AppendText($"A status request for {intelligence.SystemName} has been")
                                        promptString.AppendTextWithPronunciation("broadcast", "ˈbrɔːdkɑːst")
                                    End If
                                Catch ex As Exception
                                    ' Any lookup failure in the two lines above rebuilds the whole
                                    ' English sentence from a cleared builder.
                                    promptString.ClearContent()
                                    promptString.StartVoice(a.CurrentVoice.Name)
                                    promptString.Culture = New CultureInfo("en-US")
                                    promptString.AppendText($"A status request for {intelligence.SystemName} has been")
                                    promptString.AppendTextWithPronunciation("broadcast", "ˈbrɔːdkɑːst")
                                End Try
                            End If
                    End Select
                End If
            End If
            ' Reached on every path, including an unknown system, and closes the voice opened at
            ' the top or after the last reset.
            promptString.EndVoice()
            ' The caller decides when to speak the returned prompt; this method neither speaks nor
            ' interrupts other speech.
            Return promptString
        End Function

#End Region 'PlayRadiusNotifications


#End Region 'Privates

    End Class

End Namespace
