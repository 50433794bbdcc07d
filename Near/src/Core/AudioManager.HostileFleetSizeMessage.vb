' Builds the spoken hostile alert for one intel report as a System.Speech PromptBuilder, inside a
' single voice element taken from the audio settings. A radius of zero gives an in-system message,
' and a larger radius gives a message saying how many jumps away the hostiles are; each of these
' splits again on whether a pilot name was given. A random draw picks a sentence structure unless
' the VaryMessages setting is off, which fixes one structure for each case. Each structure is
' first built from WPF application resources when the language test allows it. When the test
' fails, or when building throws, the content is cleared and rebuilt in hard-coded English. Radius
' messages look up the reported system through the browser, and a NullSec system name is spelled
' out one character at a time.
Imports System.Globalization
Imports System.Speech
Imports System.Speech.Synthesis
Imports System.Windows
Imports Essence.Tables.Enums
Imports Talmedor.Util

Namespace Core

    Partial Public Class AudioManager
        Inherits NotifyPropertyChangedExtObject

#Region " Generate Helper Methods "

#Region " Generate Hostile "

        ''' <summary>
        ''' Builds the prompt from three inputs. From intelligence it uses the hostile count
        ''' (RefCount), the reporting system name and the fleet classification. From a it uses the
        ''' jump radius and the voice. The name parameter is the reported pilot and may be blank.
        ''' The caller receives the builder with exactly one open-and-closed voice element, which
        ''' may hold no text at all.
        ''' </summary>
        Private Function GenerateHostileFleetSizeMessage(ByVal intelligence As Entities.IntelEntities.SystemIntel, ByVal a As Entities.AudioEntities.AudioRadius, ByVal name As String) As PromptBuilder
            ' The prompt culture comes from the voice's culture name. A name that CultureInfo does
            ' not recognise throws here, before any Try block, so that exception reaches the
            ' caller.
            Dim builder As New PromptBuilder(New CultureInfo(a.CurrentVoice.Culture))
            ' Opens the voice element that the final EndVoice closes. Every ClearContent below
            ' removes this element along with the text, which is why each English rebuild opens
            ' the voice again.
            builder.StartVoice(a.CurrentVoice.Name)
            'return a void message
            If a.Radius = 0 Then

                'load message
                If String.IsNullOrWhiteSpace(name) Then
                    ' Next(0, 100) returns an integer from 0 to 99, and only its position relative
                    ' to 75 matters.
                    Dim type As Integer = _randomGenerator.Next(0, 100)
                    ' With varied messages turned off, an unnamed in-system hostile always gets
                    ' the "entered your system" structure.
                    If _userSettings.VaryMessages = False Then
                        type = 0
                    Else
                        ' Only draws of 76 to 99 select the alternate structure, which is 24 of
                        ' the 100 possible values. A draw of 80 gives structure 1 and a draw of 75
                        ' gives structure 0.
                        type = IIf(type > 75, 1, 0)
                    End If

                    'select the message structure
                    Select Case type
                            'the normal response
                        Case 0 'the hostile entered in my system from who knows where
                            ' The Try covers the resource lookups. FindResource throws when a key
                            ' is missing from the application resources, and the Catch then
                            ' rebuilds the message in English.
                            Try
                                'check if a language is selected
                                If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                           _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                    ' This branch runs for a voice culture other than en-US and
                                    ' en-GB, or for any voice while the language is English. An
                                    ' en-US or en-GB voice under another language takes the Else
                                    ' branch with the hard-coded English text.
                                    builder.AppendText(intelligence.RefCount)
                                    ' IIf evaluates both branches before choosing, so A_21 and
                                    ' A_22 are both looked up on every call. If either key is
                                    ' missing, the English rebuild runs. A count of 0 or 1 takes
                                    ' the singular key; a count of 5 takes A_22.
                                    builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_21"), String), CType(Application.Current.FindResource("A_22"), String)))
                                Else
                                    ' Clearing here throws away the voice element opened at the
                                    ' start, together with the culture-specific setup. The message
                                    ' is then rebuilt from scratch in English.
                                    builder.ClearContent()
                                    builder.StartVoice(a.CurrentVoice.Name)
                                    ' The prompt culture is forced to en-US because the text that
                                    ' follows is English, whatever culture the selected voice has.
                                    builder.Culture = New CultureInfo("en-US")
                                    builder.AppendText(intelligence.RefCount)
                                    ' With RefCount 3, the prompt reads "3" and then "enemies have
                                    ' entered your system!". With RefCount 1, the singular
                                    ' sentence is used.
                                    builder.AppendText(IIf(intelligence.RefCount <= 1, "enemy has entered your system!", "enemies have entered your system!"))
                                End If
                            Catch ex As Exception
                                ' This can be reached after some localized text was already
                                ' appended, for example when the second lookup throws.
                                ' ClearContent makes sure that no partial resource text is mixed
                                ' into the English message.
                                builder.ClearContent()
                                builder.StartVoice(a.CurrentVoice.Name)
                                builder.Culture = New CultureInfo("en-US")
                                builder.AppendText(intelligence.RefCount)
                                builder.AppendText(IIf(intelligence.RefCount <= 1, "enemy has entered your system!", "enemies have entered your system!"))
                            End Try
                        ' Reached on about one draw in four, and only while VaryMessages is on.
                        Case 1 'the hostile party in my space
                            ' The localized sentence is assembled in three appended pieces: the
                            ' count, the enemy noun, and a closing piece.
                            Try
                                'checkif a language is selected
                                If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                           _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                    builder.AppendText(intelligence.RefCount)
                                    ' A_Enemy and A_Enemies are the same noun pair used by the
                                    ' radius messages below, so a change to them affects those
                                    ' messages too.
                                    builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_Enemy"), String), CType(Application.Current.FindResource("A_Enemies"), String)))
                                    ' A second singular or plural choice, made on the same count.
                                    ' Because IIf evaluates both branches, A_17 and A_23 must both
                                    ' exist or the English rebuild runs.
                                    builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_17"), String), CType(Application.Current.FindResource("A_23"), String)))
                                Else
                                    builder.ClearContent()
                                    builder.StartVoice(a.CurrentVoice.Name)
                                    builder.Culture = New CultureInfo("en-US")
                                    builder.AppendText(intelligence.RefCount)
                                    ' With RefCount 2, the prompt reads "2" and then "enemies have
                                    ' come to party!".
                                    builder.AppendText(IIf(intelligence.RefCount <= 1, "enemy has come to party!", "enemies have come to party!"))
                                End If
                            Catch ex As Exception
                                ' Rebuilds the same English sentence as the language branch above,
                                ' so a failed lookup sounds identical to a voice that was not
                                ' given a localized language.
                                builder.ClearContent()
                                builder.StartVoice(a.CurrentVoice.Name)
                                builder.Culture = New CultureInfo("en-US")
                                builder.AppendText(intelligence.RefCount)
                                builder.AppendText(IIf(intelligence.RefCount <= 1, "enemy has come to party!", "enemies have come to party!"))
                            End Try
                        Case Else
                    End Select
                Else
                    'load hostile details
                    Dim type As Integer = _randomGenerator.Next(0, 1)
                    ' A named hostile has one message structure, so Next(0, 1) always returns 0.
                    If _userSettings.VaryMessages = False Then
                        type = 0
                    End If
                    'select the message structure
                    If type = 0 Then
                        ' The named in-system message follows the same pattern: resource text
                        ' first, English on language mismatch or on any exception.
                        Try
                            'check if a language is selected
                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                ' String.Format joins the name and A_16 with nothing between them,
                                ' so any spacing or punctuation after the name has to come from
                                ' the resource text itself.
                                builder.AppendText(String.Format("{0}{1}", name, CType(Application.Current.FindResource("A_16"), String)))
                                ' RefCount includes the named pilot, so the companion clause is
                                ' added only when at least one other hostile is counted.
                                If intelligence.RefCount > 1 Then
                                    builder.AppendText(CType(Application.Current.FindResource("A_24"), String))
                                    ' The spoken number is the companions only. RefCount 4 is read
                                    ' as 3.
                                    builder.AppendText(intelligence.RefCount - 1)
                                    ' The singular test is on the companion count. RefCount 2
                                    ' gives 1 companion and A_Friend, and RefCount 3 gives 2 and
                                    ' A_Friends. Both keys are looked up on every call because of
                                    ' IIf.
                                    builder.AppendText(IIf(intelligence.RefCount - 1 <= 1, CType(Application.Current.FindResource("A_Friend"), String), CType(Application.Current.FindResource("A_Friends"), String)))
                                End If
                            Else
                                builder.ClearContent()
                                builder.StartVoice(a.CurrentVoice.Name)
                                builder.Culture = New CultureInfo("en-US")
                                ' The English form puts the name straight before "in system!", for
                                ' example the name followed by "in system!".
                                builder.AppendText(String.Format("{0} in system!", name))
                                If intelligence.RefCount > 1 Then
                                    ' With RefCount 3, the English tail appends "And it brought",
                                    ' then "2", then "friends.".
                                    builder.AppendText("And it brought")
                                    builder.AppendText(intelligence.RefCount - 1)
                                    builder.AppendText(IIf(intelligence.RefCount - 1 <= 1, "friend.", "friends."))
                                End If
                            End If
                        Catch ex As Exception
                            ' This is the same English text as the language mismatch branch. It
                            ' also discards anything the resource branch appended before it threw.
                            builder.ClearContent()
                            builder.StartVoice(a.CurrentVoice.Name)
                            builder.Culture = New CultureInfo("en-US")
                            builder.AppendText(String.Format("{0} in system!", name))
                            If intelligence.RefCount > 1 Then
                                builder.AppendText("And it brought")
                                builder.AppendText(intelligence.RefCount - 1)
                                builder.AppendText(IIf(intelligence.RefCount - 1 <= 1, "friend.", "friends."))
                            End If
                        End Try
                    End If
                End If

                'return a radius message
            Else
                ' Filled by TryFindSolarSystemByName through its ByRef argument. When the reported
                ' system name is not found, none of the radius branches run, and the prompt holds
                ' only the empty voice element.
                Dim sourceSystem As Essence.Tables.Map.SolarSystem = Nothing
                'get the source system from the browser
                If _myCore.Browser.TryFindSolarSystemByName(intelligence.SystemName, sourceSystem) Then

                    'create the fleet size message
                    If String.IsNullOrWhiteSpace(name) Then 'no character name

                        'load the message type
                        Dim type As Integer = _randomGenerator.Next(0, 3)
                        ' Next(0, 3) gives 0, 1 or 2 with equal odds. With varied messages off,
                        ' the structure is fixed at 1, the one whose wording follows the fleet
                        ' classification.
                        If _userSettings.VaryMessages = False Then
                            type = 1
                        End If

                        'switch the structure
                        Select Case type
                            ' Structure 0 ignores the fleet classification. It speaks the count,
                            ' the radius, the jump noun and the closing A_18 piece, and does not
                            ' name the system.
                            Case 0 'the hostile jumps out, an hostile is jumping out
                                Try
                                    'check if a language is selected
                                    If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                               _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                        ' The count is its own text element, so it is spoken apart
                                        ' from the noun that follows.
                                        builder.AppendText(intelligence.RefCount)
                                        builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_Enemy"), String), CType(Application.Current.FindResource("A_Enemies"), String)))
                                        ' Radius is converted to text explicitly. Any radius of 1
                                        ' or less selects the singular jump word.
                                        builder.AppendText(a.Radius.ToString)
                                        ' Both A_Jump and A_Jumps are looked up on every call,
                                        ' because IIf evaluates both branches.
                                        builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                        builder.AppendText(CType(Application.Current.FindResource("A_18"), String))
                                    Else
                                        builder.ClearContent()
                                        builder.StartVoice(a.CurrentVoice.Name)
                                        builder.Culture = New CultureInfo("en-US")
                                        builder.AppendText(intelligence.RefCount)
                                        ' The English nouns carry a trailing space, unlike the
                                        ' other English pieces in this structure.
                                        builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                        builder.AppendText(a.Radius.ToString)
                                        builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                        ' With RefCount 4 and Radius 2, the English prompt is "4",
                                        ' "Enemies ", "2", "jumps", "out!".
                                        builder.AppendText("out!")
                                    End If
                                Catch ex As Exception
                                    ' This rebuild covers any exception from the resource branch
                                    ' above. It discards whatever that branch had appended.
                                    builder.ClearContent()
                                    builder.StartVoice(a.CurrentVoice.Name)
                                    builder.Culture = New CultureInfo("en-US")
                                    builder.AppendText(intelligence.RefCount)
                                    builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                    builder.AppendText(a.Radius.ToString)
                                    builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                    builder.AppendText("out!")
                                End Try
                            Case 1 'by platoon
                                ' A fleet classification outside the five listed cases appends
                                ' nothing, so the spoken message is empty.
                                Select Case intelligence.FleetClassification
                                    ' Unknown size falls back to the same count-based wording as
                                    ' structure 0.
                                    Case Entities.Enums.FleetSizes.Unknown
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                ' This is the same resource sequence as structure 0,
                                                ' ending with A_18.
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_Enemy"), String), CType(Application.Current.FindResource("A_Enemies"), String)))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                builder.AppendText(CType(Application.Current.FindResource("A_18"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                builder.AppendText("out!")
                                            End If
                                        Catch ex As Exception
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText(intelligence.RefCount)
                                            builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out!")
                                        End Try
                                    ' A solo report leaves the count out, because the wording
                                    ' already implies a single pilot.
                                    Case Entities.Enums.FleetSizes.Solo
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                ' Three fixed pieces, A_25, A_26 and A_27, come
                                                ' before the radius, then the jump noun and A_18.
                                                builder.AppendText(CType(Application.Current.FindResource("A_25"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_26"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_27"), String))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                builder.AppendText(CType(Application.Current.FindResource("A_18"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                ' With Radius 1, the English prompt is "A solo pilot
                                                ' has been spotted", "1", "jump", "out!".
                                                builder.AppendText("A solo pilot has been spotted")
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                builder.AppendText("out!")
                                            End If
                                        Catch ex As Exception
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText("A solo pilot has been spotted")
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out!")
                                        End Try
                                    ' Small gang wording places the count after A_32, then adds
                                    ' A_27 before the radius.
                                    Case Entities.Enums.FleetSizes.SmallGang
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                ' The pieces are A_25, A_28 and A_32, the count,
                                                ' A_27, the radius, the jump noun, and A_18,
                                                ' appended in that order.
                                                builder.AppendText(CType(Application.Current.FindResource("A_25"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_28"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_32"), String))
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(CType(Application.Current.FindResource("A_27"), String))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                builder.AppendText(CType(Application.Current.FindResource("A_18"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                ' With RefCount 6 and Radius 3, the English prompt
                                                ' is "A small gang of", "6", "has been spotted",
                                                ' "3", "jumps", "out!".
                                                builder.AppendText("A small gang of")
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText("has been spotted")
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                builder.AppendText("out!")
                                            End If
                                        Catch ex As Exception
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText("A small gang of")
                                            builder.AppendText(intelligence.RefCount)
                                            builder.AppendText("has been spotted")
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out!")
                                        End Try
                                    ' Fleet wording keeps the small gang order and uses A_29 in
                                    ' place of A_28.
                                    Case Entities.Enums.FleetSizes.Fleet
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                ' Only the second resource piece differs from the
                                                ' small gang sequence. The count, radius and closing
                                                ' pieces are in the same positions.
                                                builder.AppendText(CType(Application.Current.FindResource("A_25"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_29"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_32"), String))
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(CType(Application.Current.FindResource("A_27"), String))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                builder.AppendText(CType(Application.Current.FindResource("A_18"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                ' With RefCount 15 and Radius 1, the English prompt
                                                ' is "A fleet of", "15", "has been spotted", "1",
                                                ' "jump", "out!".
                                                builder.AppendText("A fleet of")
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText("has been spotted")
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                builder.AppendText("out!")
                                            End If
                                        Catch ex As Exception
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText("A fleet of")
                                            builder.AppendText(intelligence.RefCount)
                                            builder.AppendText("has been spotted")
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out!")
                                        End Try
                                    ' Armada wording starts with A_30 and A_31, not A_25 plus a
                                    ' size piece. From A_32 onward it matches the fleet sequence.
                                    Case Entities.Enums.FleetSizes.Armada
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                ' A_30 takes the place of the A_25 piece used by the
                                                ' other sizes, which matters when editing these
                                                ' resource keys.
                                                builder.AppendText(CType(Application.Current.FindResource("A_30"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_31"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_32"), String))
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(CType(Application.Current.FindResource("A_27"), String))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                builder.AppendText(CType(Application.Current.FindResource("A_18"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                ' With RefCount 40 and Radius 4, the English prompt
                                                ' is "An armada of", "40", "has been spotted", "4",
                                                ' "jumps", "out!".
                                                builder.AppendText("An armada of")
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText("has been spotted")
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                builder.AppendText("out!")
                                            End If
                                        Catch ex As Exception
                                            ' This rebuild is used for any exception in the armada
                                            ' resource branch, including a missing A_30 or A_31.
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText("An armada of")
                                            builder.AppendText(intelligence.RefCount)
                                            builder.AppendText("has been spotted")
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out!")
                                        End Try
                                End Select
                            ' Structure 2 repeats the classification split of structure 1. Each
                            ' sentence ends with A_20 or "out in", and the system name is appended
                            ' after the Select.
                            Case 2 'X many, jumps out
                                Select Case intelligence.FleetClassification
                                    ' Unknown size uses the count-based wording, ending so that
                                    ' the system name can follow.
                                    Case Entities.Enums.FleetSizes.Unknown
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_Enemy"), String), CType(Application.Current.FindResource("A_Enemies"), String)))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                ' A_20 replaces the A_18 closing used in structure
                                                ' 1, because the system name is appended right after
                                                ' it.
                                                builder.AppendText(CType(Application.Current.FindResource("A_20"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                ' With RefCount 2 and Radius 5, the English prompt
                                                ' is "2", "Enemies ", "5", "jumps", "out in", then
                                                ' the system name.
                                                builder.AppendText("out in")
                                            End If
                                        Catch ex As Exception
                                            ' Even after this rebuild, the system name is still
                                            ' appended below, outside the Try.
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText(intelligence.RefCount)
                                            builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out in")
                                        End Try
                                    ' Solo wording again leaves the count out and ends with the
                                    ' A_20 piece.
                                    Case Entities.Enums.FleetSizes.Solo
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                builder.AppendText(CType(Application.Current.FindResource("A_25"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_26"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_27"), String))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                ' This has the same fixed pieces as the structure 1
                                                ' solo sentence; only the closing key differs.
                                                builder.AppendText(CType(Application.Current.FindResource("A_20"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                builder.AppendText("A solo pilot has been spotted")
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                ' With Radius 1, the English prompt is "A solo pilot
                                                ' has been spotted", "1", "jump", "out in", then the
                                                ' system name.
                                                builder.AppendText("out in")
                                            End If
                                        Catch ex As Exception
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText("A solo pilot has been spotted")
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out in")
                                        End Try
                                    ' Small gang wording, ending in A_20 so that the system name
                                    ' follows.
                                    Case Entities.Enums.FleetSizes.SmallGang
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                builder.AppendText(CType(Application.Current.FindResource("A_25"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_28"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_32"), String))
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(CType(Application.Current.FindResource("A_27"), String))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                ' This has the same order of pieces as the structure
                                                ' 1 small gang sentence; only the closing key
                                                ' differs.
                                                builder.AppendText(CType(Application.Current.FindResource("A_20"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                builder.AppendText("A small gang of")
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText("has been spotted")
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                ' With RefCount 5 and Radius 2, the English prompt
                                                ' is "A small gang of", "5", "has been spotted",
                                                ' "2", "jumps", "out in", then the system name.
                                                builder.AppendText("out in")
                                            End If
                                        Catch ex As Exception
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText("A small gang of")
                                            builder.AppendText(intelligence.RefCount)
                                            builder.AppendText("has been spotted")
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out in")
                                        End Try
                                    ' Fleet wording, using A_29 as the size piece and A_20 as the
                                    ' closing piece.
                                    Case Entities.Enums.FleetSizes.Fleet
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                builder.AppendText(CType(Application.Current.FindResource("A_25"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_29"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_32"), String))
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(CType(Application.Current.FindResource("A_27"), String))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                ' A_20 is the closing piece, so the spoken system
                                                ' name directly follows the jump count.
                                                builder.AppendText(CType(Application.Current.FindResource("A_20"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                builder.AppendText("A fleet of")
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText("has been spotted")
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                ' With RefCount 12 and Radius 3, the English prompt
                                                ' is "A fleet of", "12", "has been spotted", "3",
                                                ' "jumps", "out in", then the system name.
                                                builder.AppendText("out in")
                                            End If
                                        Catch ex As Exception
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText("A fleet of")
                                            builder.AppendText(intelligence.RefCount)
                                            builder.AppendText("has been spotted")
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out in")
                                        End Try
                                    ' Armada wording, beginning with A_30 and A_31 and ending with
                                    ' A_20.
                                    Case Entities.Enums.FleetSizes.Armada
                                        Try
                                            'check if a language is selected
                                            If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                                       _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                                builder.AppendText(CType(Application.Current.FindResource("A_30"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_31"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_32"), String))
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText(CType(Application.Current.FindResource("A_27"), String))
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                                ' This matches the structure 1 armada sequence
                                                ' except for this closing key.
                                                builder.AppendText(CType(Application.Current.FindResource("A_20"), String))
                                            Else
                                                builder.ClearContent()
                                                builder.StartVoice(a.CurrentVoice.Name)
                                                builder.Culture = New CultureInfo("en-US")
                                                builder.AppendText("An armada of")
                                                builder.AppendText(intelligence.RefCount)
                                                builder.AppendText("has been spotted")
                                                builder.AppendText(a.Radius.ToString)
                                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                                ' With RefCount 30 and Radius 1, the English prompt
                                                ' is "An armada of", "30", "has been spotted", "1",
                                                ' "jump", "out in", then the system name.
                                                builder.AppendText("out in")
                                            End If
                                        Catch ex As Exception
                                            builder.ClearContent()
                                            builder.StartVoice(a.CurrentVoice.Name)
                                            builder.Culture = New CultureInfo("en-US")
                                            builder.AppendText("An armada of")
                                            builder.AppendText(intelligence.RefCount)
                                            builder.AppendText("has been spotted")
                                            builder.AppendText(a.Radius.ToString)
                                            builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                            builder.AppendText("out in")
                                        End Try
                                End Select
                                'check if the system is nullsec and add the necessary logic to read correctly the system name
                                If sourceSystem.SecurityStatus = SecurityStatuses.NullSec Then
                                    ' SayAs.SpellOut asks the synthesizer to read the name one
                                    ' character at a time instead of as a word. This append runs
                                    ' after whichever language branch built the sentence, and it
                                    ' also runs when no classification case matched; in that case
                                    ' the system name is the whole message.
                                    builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                Else
                                    ' Systems that are not NullSec have their names appended as
                                    ' plain text and read normally.
                                    builder.AppendText(intelligence.SystemName)
                                End If
                            Case Else
                        End Select

                    Else

                        'load the message type
                        Dim type As Integer = _randomGenerator.Next(0, 1)
                        If _userSettings.VaryMessages = False Then
                            type = 0
                        End If

                        'switch the structure
                        Select Case type
                            ' A named radius message speaks the name, the radius and jump noun, a
                            ' connector, the system name, and then a suffix based on the fleet
                            ' size.
                            Case 0 'X jumps out in Y and yyyyy fleet

                                ' The Try covers the whole sentence, including the classification
                                ' suffix. A missing key anywhere, even in the suffix, rebuilds the
                                ' entire message in English.
                                Try
                                    'check if a language is selected
                                    If a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB" OrElse
                               _userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB" Then
                                        ' The name is appended as its own element, with no
                                        ' separator text of its own.
                                        builder.AppendText(name)
                                        builder.AppendText(a.Radius.ToString)
                                        builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                        ' A_20 is the connector placed before the system name, the
                                        ' same key that structure 2 uses.
                                        builder.AppendText(CType(Application.Current.FindResource("A_20"), String))
                                        ' This is the same NullSec spell-out rule used for the
                                        ' unnamed message. It is repeated in each branch because
                                        ' the system name sits in the middle of this sentence, not
                                        ' at its end.
                                        If sourceSystem.SecurityStatus = SecurityStatuses.NullSec Then
                                            builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                        Else
                                            builder.AppendText(intelligence.SystemName)
                                        End If
                                        ' With Unknown size, the message ends after the system
                                        ' name. A classification outside the five listed cases
                                        ' also adds no suffix.
                                        Select Case intelligence.FleetClassification
                                            Case Entities.Enums.FleetSizes.Unknown
                                            Case Entities.Enums.FleetSizes.Solo
                                                ' A solo suffix is introduced by A_33 and carries no
                                                ' count.
                                                builder.AppendText(CType(Application.Current.FindResource("A_33"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_25"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_26"), String))
                                            Case Entities.Enums.FleetSizes.SmallGang
                                                ' Group suffixes are introduced by A_34, not A_33,
                                                ' and end with the count.
                                                builder.AppendText(CType(Application.Current.FindResource("A_34"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_25"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_28"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_32"), String))
                                                builder.AppendText(intelligence.RefCount)
                                            Case Entities.Enums.FleetSizes.Fleet
                                                builder.AppendText(CType(Application.Current.FindResource("A_34"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_25"), String))
                                                ' The fleet suffix uses A_29 in place of the small
                                                ' gang's A_28, in the same position.
                                                builder.AppendText(CType(Application.Current.FindResource("A_29"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_32"), String))
                                                builder.AppendText(intelligence.RefCount)
                                            Case Entities.Enums.FleetSizes.Armada
                                                builder.AppendText(CType(Application.Current.FindResource("A_34"), String))
                                                ' The armada suffix uses A_30 and A_31 where the
                                                ' other group sizes use A_25 and a size piece.
                                                builder.AppendText(CType(Application.Current.FindResource("A_30"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_31"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_32"), String))
                                                builder.AppendText(intelligence.RefCount)
                                        End Select
                                    Else
                                        ' The English rebuild follows the same order: name,
                                        ' radius, jump noun, "out in", system name, then the
                                        ' suffix.
                                        builder.ClearContent()
                                        builder.StartVoice(a.CurrentVoice.Name)
                                        builder.Culture = New CultureInfo("en-US")
                                        builder.AppendText(name)
                                        builder.AppendText(a.Radius.ToString)
                                        builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                        builder.AppendText("out in")
                                        ' The NullSec spell-out is applied again because the
                                        ' English rebuild replaces everything appended before it.
                                        If sourceSystem.SecurityStatus = SecurityStatuses.NullSec Then
                                            builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                        Else
                                            builder.AppendText(intelligence.SystemName)
                                        End If
                                        Select Case intelligence.FleetClassification
                                            Case Entities.Enums.FleetSizes.Unknown
                                            Case Entities.Enums.FleetSizes.Solo
                                                ' With Solo size, a name, Radius 2 and a NullSec
                                                ' system, the prompt is the name, "2", "jumps", "out
                                                ' in", the spelled-out system name, and "as a solo
                                                ' pilot.".
                                                builder.AppendText("as a solo pilot.")
                                            Case Entities.Enums.FleetSizes.SmallGang
                                                builder.AppendText("with a small gang of")
                                                ' The count closes the sentence. With RefCount 4,
                                                ' the prompt ends "with a small gang of", "4".
                                                builder.AppendText(intelligence.RefCount)
                                            Case Entities.Enums.FleetSizes.Fleet
                                                builder.AppendText("with a fleet of")
                                                builder.AppendText(intelligence.RefCount)
                                            Case Entities.Enums.FleetSizes.Armada
                                                builder.AppendText("with an armada of")
                                                builder.AppendText(intelligence.RefCount)
                                        End Select
                                    End If
                                Catch ex As Exception
                                    ' This rebuild is used when the resource branch throws, for
                                    ' example on a missing suffix key. It discards any partial
                                    ' text before building the English message.
                                    builder.ClearContent()
                                    builder.StartVoice(a.CurrentVoice.Name)
                                    builder.Culture = New CultureInfo("en-US")
                                    builder.AppendText(name)
                                    builder.AppendText(a.Radius.ToString)
                                    builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                    builder.AppendText("out in")
                                    ' The spell-out rule is repeated inside the Catch, so the
                                    ' English rebuild pronounces a NullSec name the same way as
                                    ' the other branches.
                                    If sourceSystem.SecurityStatus = SecurityStatuses.NullSec Then
                                        builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                    Else
                                        builder.AppendText(intelligence.SystemName)
                                    End If
                                    ' The English suffix logic matches the language mismatch
                                    ' branch, so both paths produce identical text.
                                    Select Case intelligence.FleetClassification
                                        Case Entities.Enums.FleetSizes.Unknown
                                        Case Entities.Enums.FleetSizes.Solo
                                            builder.AppendText("as a solo pilot.")
                                        Case Entities.Enums.FleetSizes.SmallGang
                                            builder.AppendText("with a small gang of")
                                            builder.AppendText(intelligence.RefCount)
                                        Case Entities.Enums.FleetSizes.Fleet
                                            builder.AppendText("with a fleet of")
                                            builder.AppendText(intelligence.RefCount)
                                        Case Entities.Enums.FleetSizes.Armada
                                            builder.AppendText("with an armada of")
                                            builder.AppendText(intelligence.RefCount)
                                    End Select
                                End Try
                        End Select

                    End If

                End If

            End If

            ' Closes the voice element. On every path exactly one is open here: either the one
            ' from the start, or the one reopened after the last ClearContent.
            builder.EndVoice()
            ' The builder is returned as built. When the system was not found or no case matched,
            ' it holds no text.
            Return builder

        End Function

#End Region

#End Region

    End Class

End Namespace
