' Builds the spoken prompt announcing that hostiles have cleared, either from the listener's own
' location (radius 0) or from a named solar system. The prompt opens a voice taken from the radius
' settings and picks one of several sentence variants at random, unless message variation is
' turned off. It closes the voice before returning. Sentence text comes from application
' resources. Built-in English sentences are used instead when the voice is English but the
' interface language is not, or when the resource lookup or cast throws. The code relies on the
' shared _randomGenerator, _userSettings and _myCore fields of the partial AudioManager class.
Imports Essence.Core
Imports Essence.Tables
Imports Essence.Tables.Enums
Imports Essence.Tables.Map
Imports Near.Core.Entities
Imports System.Speech
Imports System.Windows

Namespace Core
Partial Public Class AudioManager
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Private Fields"

    'Holds random number generator instance.

    'Holds essence data instance.

#End Region

#Region "utils"

    ''' <summary>
    ''' Generates clear notification speech text.
    ''' </summary>
    ''' <param name="intelligence">Clear system intelligence.</param>
    ''' <returns>Speech text prompt builder.</returns>
    Private Function GenerateClearMessage(ByVal intelligence As Entities.IntelEntities.SystemIntel, ByVal audioRadius As Entities.AudioEntities.AudioRadius) As Synthesis.PromptBuilder
        ' The builder's culture comes from the voice, so resource text is pronounced in the
        ' voice's language; an unknown culture name makes the CultureInfo constructor throw before
        ' anything is built.
        Dim builder As New Synthesis.PromptBuilder(New Globalization.CultureInfo(audioRadius.CurrentVoice.Culture))

        ' This voice stays open until EndVoice at the end, except where the English fallbacks
        ' below clear the content and open it again.
        builder.StartVoice(audioRadius.CurrentVoice.Name)

        ' Filled only by TryFindSolarSystemByName in the non-zero radius branch; it stays Nothing
        ' and unused when the radius is 0.
        Dim system As SolarSystem = Nothing

        If audioRadius.Radius = 0 Then
            ' Next(0, 3) yields 0, 1 or 2; with VaryMessages off, variant 2 (resource A_14) is
            ' always used.
            Dim n As Integer = _randomGenerator.Next(0, 3)

            If Not _userSettings.VaryMessages Then
                n = 2
            End If

            Select Case n
                Case 0
                    Try
                        ' The resource text is used when the voice is neither en-US nor en-GB, or
                        ' when the interface language is en-US or en-GB. For example, an en-GB
                        ' voice with a de-DE interface falls through to the English sentence, so
                        ' an English voice is not handed another language's text.
                        If ((audioRadius.CurrentVoice.Culture <> "en-US" AndAlso audioRadius.CurrentVoice.Culture <> "en-GB")) OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                            builder.AppendText(CType(Application.Current.FindResource("A_10"), String))
                        Else
                            builder.AppendText("Your current location is now free of any hostiles.")
                        End If
                    Catch ex As Exception
                        builder.AppendText("Your current location is now free of any hostiles.")
                    End Try
                Case 1
                    Try
                        If ((audioRadius.CurrentVoice.Culture <> "en-US" AndAlso audioRadius.CurrentVoice.Culture <> "en-GB")) OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                            builder.AppendText(CType(Application.Current.FindResource("A_11"), String))
                        Else
                            builder.AppendText("Proceed with your business, the enemies are gone.")
                        End If
                    Catch ex As Exception
                        builder.AppendText("Proceed with your business, the enemies are gone.")
                    End Try
                Case 2
                    Try
                        If ((audioRadius.CurrentVoice.Culture <> "en-US" AndAlso audioRadius.CurrentVoice.Culture <> "en-GB")) OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                            builder.AppendText(CType(Application.Current.FindResource("A_14"), String))
                        Else
                            builder.AppendText("Your current location is now clear.")
                        End If
                    Catch ex As Exception
                        builder.AppendText("Your current location is now clear.")
                    End Try
            End Select
        Else
            ' When the system name is not found, nothing is appended, and the returned prompt
            ' holds only the opened and closed voice.
            If _myCore.Browser.TryFindSolarSystemByName(intelligence.SystemName, system) Then
                ' Here Next(0, 2) gives 0 or 1, and with variation disabled, variant 1 is fixed.
                Dim n As Integer = _randomGenerator.Next(0, 2)

                If Not _userSettings.VaryMessages Then
                    n = 1
                End If

                Select Case n
                    Case 0
                        ' Names of null-sec systems are spelled out character by character rather
                        ' than read as words.
                        If system.SecurityStatus = SecurityStatuses.NullSec Then
                            Try
                                If ((audioRadius.CurrentVoice.Culture <> "en-US" AndAlso audioRadius.CurrentVoice.Culture <> "en-GB")) OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    builder.AppendTextWithHint(intelligence.SystemName, Synthesis.SayAs.SpellOut)


                                    ' If this lookup throws, the name has already been appended,
                                    ' so the catch below clears the builder before rebuilding;
                                    ' otherwise the name would be spoken twice.
                                    builder.AppendText(CType(Application.Current.FindResource("A_12"), String))
                                Else
                                    ' ClearContent also removes the voice started earlier, so the
                                    ' voice is started again. The culture is forced to en-US so
                                    ' that the spelled-out name and the English sentence are
                                    ' pronounced in English.
                                    builder.ClearContent()

                                    builder.StartVoice(audioRadius.CurrentVoice.Name)

                                    builder.Culture = New Globalization.CultureInfo("en-US")

                                    builder.AppendTextWithHint(intelligence.SystemName, Synthesis.SayAs.SpellOut)
                                    builder.AppendText(" is now free of any hostiles.")
                                End If
                            Catch ex As Exception
                                builder.ClearContent()

                                builder.StartVoice(audioRadius.CurrentVoice.Name)

                                builder.Culture = New Globalization.CultureInfo("en-US")

                                builder.AppendTextWithHint(intelligence.SystemName, Synthesis.SayAs.SpellOut)
                                builder.AppendText(" is now free of any hostiles.")
                            End Try
                        Else
                            Try
                                If ((audioRadius.CurrentVoice.Culture <> "en-US" AndAlso audioRadius.CurrentVoice.Culture <> "en-GB")) OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    ' The resource string is joined directly to the name with no
                                    ' separator, so it must carry its own leading space.
                                    builder.AppendText(String.Format("{0}{1}", intelligence.SystemName, CType(Application.Current.FindResource("A_12"), String)))
                                Else
                                    builder.AppendText(String.Format("{0} is now free of any hostiles.", intelligence.SystemName))
                                End If
                            Catch ex As Exception
                                builder.AppendText(String.Format("{0} is now free of any hostiles.", intelligence.SystemName))
                            End Try
                        End If
                    Case 1
                        ' Same structure as variant 0, with resource A_13 and "has become clear"
                        ' in place of A_12 and "is now free of any hostiles".
                        If system.SecurityStatus = SecurityStatuses.NullSec Then
                            Try
                                If ((audioRadius.CurrentVoice.Culture <> "en-US" AndAlso audioRadius.CurrentVoice.Culture <> "en-GB")) OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    builder.AppendTextWithHint(intelligence.SystemName, Synthesis.SayAs.SpellOut)


                                    builder.AppendText(CType(Application.Current.FindResource("A_13"), String))
                                Else
                                    builder.ClearContent()

                                    builder.StartVoice(audioRadius.CurrentVoice.Name)

                                    builder.Culture = New Globalization.CultureInfo("en-US")

                                    builder.AppendTextWithHint(intelligence.SystemName, Synthesis.SayAs.SpellOut)
                                    builder.AppendText(" has become clear.")
                                End If
                            Catch ex As Exception
                                builder.ClearContent()

                                builder.StartVoice(audioRadius.CurrentVoice.Name)

                                builder.Culture = New Globalization.CultureInfo("en-US")

                                builder.AppendTextWithHint(intelligence.SystemName, Synthesis.SayAs.SpellOut)
                                builder.AppendText(" has become clear.")
                            End Try
                        Else
                            Try
                                If ((audioRadius.CurrentVoice.Culture <> "en-US" AndAlso audioRadius.CurrentVoice.Culture <> "en-GB")) OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    builder.AppendText(String.Format("{0}{1}", intelligence.SystemName, CType(Application.Current.FindResource("A_13"), String)))
                                Else
                                    builder.AppendText(String.Format("{0} has become clear.", intelligence.SystemName))
                                End If
                            Catch ex As Exception
                                builder.AppendText(String.Format("{0} has become clear.", intelligence.SystemName))
                            End Try
                        End If
                End Select
            End If
        End If

        ' Closes whichever StartVoice is current, either the original one or the one started again
        ' after ClearContent.
        builder.EndVoice()

        ' The builder is returned without being spoken.
        Return builder
    End Function

#End Region
End Class
End Namespace
