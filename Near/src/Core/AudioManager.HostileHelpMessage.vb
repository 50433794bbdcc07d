' Builds the spoken text-to-speech prompt for a help request or a tackle in a solar system, and
' supplies a small logging helper for the class. GenerateHostileHelpMessage opens a voice taken
' from the given AudioRadius and draws one of five phrasings at random, or the first one when
' message variation is off. It then looks up the system through the core browser and appends
' wording that depends on whether the system is null-security. Localized wording comes from WPF
' application resources. A fixed English sentence with an en-US prompt culture replaces it for an
' English voice under a non-English language, or whenever building the localized text throws. The
' caller gets back a prompt whose voice element is already closed.
Imports System.Globalization
Imports System.Speech.Synthesis
Imports Essence.Tables.Enums
Imports Exceptionless
Imports Near.Core.Entities.AudioEntities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.IntelEntities
Imports Talmedor.Communications.Interprocess
Imports Talmedor.Deployment
Imports Talmedor.FileSystem
Imports Talmedor.Util

Namespace Core

    ''' <summary>
    ''' 	Handles all sounds played by the application and also the text-to-speech functions.
    ''' </summary>
    Partial Public Class AudioManager
        Inherits NotifyPropertyChangedExtObject

#Region "Fields"


#End Region

#Region "Routines"

        ''' <summary>
        ''' 	Generates a random message for informing users of a help request or someone tackled in a system.
        ''' </summary>
        ''' <param name="intelligence">The intelligence report to base the basic information off.</param>
        ''' <param name="a">The audio radius to copy the notification settings of.</param>
        ''' <param name="name">The name of the user requesting help, or the tackler name</param>
        ''' <returns>A prompt containing the message to play in TTS.</returns>
        Private Function GenerateHostileHelpMessage(intelligence As SystemIntel, a As AudioRadius, name As String) As PromptBuilder
            ' The prompt culture comes straight from the voice's stored culture string, so a tag
            ' that CultureInfo cannot parse throws here, before any of the Try blocks below can
            ' catch it.
            Dim pb = New PromptBuilder(New CultureInfo(a.CurrentVoice.Culture))
            'we currently only support english, american english, for help messages
            pb.StartVoice(a.CurrentVoice.Name)

            ' Random.Next excludes its upper bound, so the draw is 0 through 4, one value per Case
            ' below; for example, a draw of 3 selects the "awesomeness" wording.
            Dim choice = _randomGenerator.Next(0, 5)
            ' With variation disabled the random draw is still made but then overridden. Users
            ' then always hear Case 0, which adds no security-status wording.
            If Not _userSettings.VaryMessages Then
                choice = 0
            End If

            ' Filled in by TryFindSolarSystemByName and read only inside the If, after a
            ' successful lookup, where its SecurityStatus picks the branch.
            Dim sys As Essence.Tables.Map.SolarSystem = Nothing
            ' When the system name is not found, no Case runs and the returned prompt holds only
            ' the opened and closed voice, with nothing spoken.
            If _myCore.Browser.TryFindSolarSystemByName(intelligence.SystemName, sys) Then

                ' The random draw chooses only the opening phrase. In Cases 1 to 4 the system's
                ' security status decides whether the name is spelled out.
                Select Case choice

                    Case 0   ' Help has been requested.
                        Try
                            ' Voices other than en-US and en-GB, and any voice while the language
                            ' is English, get the wording from application resources. An English
                            ' voice under another language gets the fixed English text in the Else
                            ' branch.
                            If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                ' FindResource throws when the key is missing and DirectCast
                                ' throws when the resource is not a String. Either one lands in
                                ' the Catch below, which falls back to English.
                                pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_60"), String)) 'help has been requested in
                                ' SpellOut makes the synthesizer read the system name one
                                ' character at a time instead of pronouncing it as a word; in Case
                                ' 0 this happens whatever the security status.
                                pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                            Else
                                ' ClearContent empties the whole prompt, including the voice
                                ' opened at the top, so the voice is started again before any
                                ' text. Without this, the EndVoice after the Select would have no
                                ' open voice to close.
                                pb.ClearContent()
                                pb.StartVoice(a.CurrentVoice.Name)
                                ' The prompt culture is forced to en-US to match the fixed English
                                ' sentence, whatever culture the selected voice reports.
                                pb.Culture = New CultureInfo("en-US")
                                ' Unlike the resource branch, this English form of Case 0 names no
                                ' system at all.
                                pb.AppendText("Help has been requested.")
                            End If
                        Catch ex As Exception
                            ' A failure part-way through the resource branch may already have
                            ' appended some text, so the prompt is wiped and rebuilt in English
                            ' from an empty state.
                            pb.ClearContent()
                            pb.StartVoice(a.CurrentVoice.Name)
                            pb.Culture = New CultureInfo("en-US")
                            pb.AppendText("Help has been requested.")
                        End Try
                        Exit Select

                    Case 1   ' help has been requested in 
                        ' Null-security systems get their name spelled out; every other status
                        ' reads the name as ordinary words.
                        If sys.SecurityStatus = SecurityStatuses.NullSec Then
                            Try
                                ' Same voice-and-language test as in Case 0: resource wording is
                                ' used unless the voice is en-US or en-GB while the application
                                ' language is neither of those.
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_60"), String)) 'help has been requested in
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_63"), String)) 'nullsec system
                                    pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                Else
                                    pb.ClearContent()
                                    pb.StartVoice(a.CurrentVoice.Name)
                                    pb.Culture = New CultureInfo("en-US")
                                    ' The English fallback omits the A_63 text and keeps only the
                                    ' opening phrase followed by the spelled-out name.
                                    pb.AppendText("Help has been requested in")
                                    pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                End If
                            Catch ex As Exception
                                pb.ClearContent()
                                pb.StartVoice(a.CurrentVoice.Name)
                                pb.Culture = New CultureInfo("en-US")
                                pb.AppendText("Help has been requested in")
                                pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                            End Try
                        Else
                            ' This branch also appends A_60 and A_63, so in the localized wording
                            ' the only audible difference from the null-sec branch is whether the
                            ' system name is spelled out.
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_60"), String)) 'help has been requested in
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_63"), String)) 'system
                                    ' Plain AppendText lets the synthesizer pronounce the name as
                                    ' a normal word.
                                    pb.AppendText(intelligence.SystemName)
                                Else
                                    pb.ClearContent()
                                    pb.StartVoice(a.CurrentVoice.Name)
                                    pb.Culture = New CultureInfo("en-US")
                                    pb.AppendText("Help has been requested in")
                                    pb.AppendText(intelligence.SystemName)
                                End If
                            Catch ex As Exception
                                pb.ClearContent()
                                pb.StartVoice(a.CurrentVoice.Name)
                                pb.Culture = New CultureInfo("en-US")
                                pb.AppendText("Help has been requested in")
                                pb.AppendText(intelligence.SystemName)
                            End Try
                        End If
                        Exit Select

                    Case 2   ' someone has been tackled in
                        ' Cases 2 and 3 repeat the structure of Case 1 with a different opening
                        ' resource, A_61 here and A_62 in Case 3. Each has a matching English
                        ' fallback sentence and the same spell-out rule for null-sec.
                        If sys.SecurityStatus = SecurityStatuses.NullSec Then
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_61"), String)) 'someone has been tackled in
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_63"), String)) 'nullsec system
                                    pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                Else
                                    pb.ClearContent()
                                    pb.StartVoice(a.CurrentVoice.Name)
                                    pb.Culture = New CultureInfo("en-US")
                                    pb.AppendText("Someone has been tackled in")
                                    pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                End If
                            Catch ex As Exception
                                pb.ClearContent()
                                pb.StartVoice(a.CurrentVoice.Name)
                                pb.Culture = New CultureInfo("en-US")
                                pb.AppendText("Someone has been tackled in")
                                pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                            End Try
                        Else
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_61"), String)) 'someone has been tackled in
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_63"), String)) 'system
                                    pb.AppendText(intelligence.SystemName)
                                Else
                                    pb.ClearContent()
                                    pb.StartVoice(a.CurrentVoice.Name)
                                    pb.Culture = New CultureInfo("en-US")
                                    pb.AppendText("Someone has been tackled in")
                                    pb.AppendText(intelligence.SystemName)
                                End If
                            Catch ex As Exception
                                pb.ClearContent()
                                pb.StartVoice(a.CurrentVoice.Name)
                                pb.Culture = New CultureInfo("en-US")
                                pb.AppendText("Someone has been tackled in")
                                pb.AppendText(intelligence.SystemName)
                            End Try
                        End If
                        Exit Select

                    Case 3  ' your awesomeness is needed in x
                        ' The English fallback in both branches of this case uses the same
                        ' sentence. Only the way the name is read changes.
                        If sys.SecurityStatus = SecurityStatuses.NullSec Then
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_62"), String)) 'Your awesomeness is needed in
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_63"), String)) 'nullsec system
                                    pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                Else
                                    pb.ClearContent()
                                    pb.StartVoice(a.CurrentVoice.Name)
                                    pb.Culture = New CultureInfo("en-US")
                                    pb.AppendText("Your awesomeness is needed in")
                                    pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                End If
                            Catch ex As Exception
                                pb.ClearContent()
                                pb.StartVoice(a.CurrentVoice.Name)
                                pb.Culture = New CultureInfo("en-US")
                                pb.AppendText("Your awesomeness is needed in")
                                pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                            End Try
                        Else
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_62"), String)) 'Your awesomeness is needed in
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_63"), String)) 'system
                                    pb.AppendText(intelligence.SystemName)
                                Else
                                    pb.ClearContent()
                                    pb.StartVoice(a.CurrentVoice.Name)
                                    pb.Culture = New CultureInfo("en-US")
                                    pb.AppendText("Your awesomeness is needed in")
                                    pb.AppendText(intelligence.SystemName)
                                End If
                            Catch ex As Exception
                                pb.ClearContent()
                                pb.StartVoice(a.CurrentVoice.Name)
                                pb.Culture = New CultureInfo("en-US")
                                pb.AppendText("Your awesomeness is needed in")
                                pb.AppendText(intelligence.SystemName)
                            End Try
                        End If
                        Exit Select

                    Case 4   ' a newbie requires your help in
                        ' Only the null-sec branch of Case 4 uses the A_64 opening. The other
                        ' branch appends A_60 and uses the "Help has been requested in" fallback,
                        ' so outside null-sec it sounds the same as Case 1.
                        If sys.SecurityStatus = SecurityStatuses.NullSec Then
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_64"), String)) 'A newbie needs your help in
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_63"), String)) 'nullsec system
                                    pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                Else
                                    pb.ClearContent()
                                    pb.StartVoice(a.CurrentVoice.Name)
                                    pb.Culture = New CultureInfo("en-US")
                                    pb.AppendText("A noob needs your help in")
                                    pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                End If
                            Catch ex As Exception
                                pb.ClearContent()
                                pb.StartVoice(a.CurrentVoice.Name)
                                pb.Culture = New CultureInfo("en-US")
                                pb.AppendText("A noob needs your help in")
                                pb.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                            End Try
                        Else
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_60"), String)) 'help has been requested in
                                    pb.AppendText(DirectCast(System.Windows.Application.Current.FindResource("A_63"), String)) 'system
                                    pb.AppendText(intelligence.SystemName)
                                Else
                                    pb.ClearContent()
                                    pb.StartVoice(a.CurrentVoice.Name)
                                    pb.Culture = New CultureInfo("en-US")
                                    pb.AppendText("Help has been requested in")
                                    pb.AppendText(intelligence.SystemName)
                                End If
                            Catch ex As Exception
                                pb.ClearContent()
                                pb.StartVoice(a.CurrentVoice.Name)
                                pb.Culture = New CultureInfo("en-US")
                                pb.AppendText("Help has been requested in")
                                pb.AppendText(intelligence.SystemName)
                            End Try
                        End If
                        Exit Select
                End Select
            End If

            ' Closes the voice opened at the top or reopened by a fallback branch. Each completed
            ' branch above leaves exactly one voice open at this point.
            pb.EndVoice()
            Return pb
        End Function

        ''' <summary>
        ''' Writes only when a logger has been assigned. Messages logged before then are dropped,
        ''' with no error raised.
        ''' </summary>
        Private Sub Log(ByVal msg As String)
            If Not _logger Is Nothing Then
                _logger.Log(msg, {22, 3})
            End If
        End Sub

#End Region

    End Class

End Namespace
