' Builds the spoken hostile-activity alert as a System.Speech PromptBuilder, reading the class's
' _randomGenerator, _userSettings and _myCore fields. GenerateHostileStatusMessage branches first
' on the alert radius, where zero means the current system and any other value is a distance in
' jumps. It then branches on whether a name was supplied, and then on a random pick among
' phrasings when the user allows varied messages. Each phrasing takes its text from application
' resources, unless the voice is English while the user's language is not, or a lookup fails; in
' those cases fixed English text with an en-US culture is used instead. The builder is opened with
' the voice's culture and name and closed with EndVoice before it is returned.
Imports System.Globalization
Imports System.Speech.Synthesis
Imports System.Windows
Imports Near.Core.Entities.AudioEntities
Imports Near.Core.Entities.IntelEntities

Namespace Core
Partial Public Class AudioManager
    Inherits Talmedor.Util.NotifyPropertyChangedExtObject

#Region "Fields/Properties"

#End Region

#Region "Methods"

#Region "System Status"

#Region "Hostile"

    ''' <summary>
    ''' Returns a prompt for one hostile report. intelligence supplies the reference count and
    ''' system name, a supplies the radius and voice, and name, when not blank, replaces the generic
    ''' enemy wording. The method only builds the prompt; nothing here speaks it.
    ''' </summary>
    Private Function GenerateHostileStatusMessage(intelligence As SystemIntel, a As AudioRadius,
                                                   name As String) As PromptBuilder
        ' The builder's culture comes from the voice, so resource text is read under the voice's
        ' language. Branches that switch to fixed English override this with en-US, but only after
        ' clearing the content.
        Dim message As New PromptBuilder(New CultureInfo(a.CurrentVoice.Culture))
        ' This voice element is paired with the single EndVoice at the end of the method. Branches
        ' that call ClearContent discard it and must reopen it, so the pairing still holds on
        ' every path.
        message.StartVoice(a.CurrentVoice.Name)
        ' A radius of 0 reports the current system. Any other value is spoken as a number of
        ' jumps, so a radius of 3 is appended as "3" followed by the plural jump word.
        Select Case a.Radius
            Case 0
                Dim rand As Integer
                ' A name that is Nothing, empty or whitespace counts as absent, and the wording is
                ' then chosen from the reference count instead.
                If String.IsNullOrWhiteSpace(name) Then
                    ' Picks phrasing 0 or 1. When VaryMessages is off the pick is replaced by 0,
                    ' so a user who disables variety always hears the location-hostile sentence.
                    rand = _randomGenerator.Next(0, 2)
                    If Not _userSettings.VaryMessages Then
                        rand = 0
                    End If

                    'choose a sentence from among those below randomly
                    Select Case rand
                        Case 0 'Current system is hostile.
                            Try
                                ' Resource text is used when the voice is not English, or when the
                                ' user's language is en-US or en-GB. Only an English voice paired
                                ' with a non-English user language skips the resources. For
                                ' example, voice en-GB with language de-DE makes both halves
                                ' false, so the fixed English sentence below is built for the
                                ' English voice.
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    ' FindResource throws when the key is missing, and DirectCast
                                    ' throws when the value is not a String. Either case lands in
                                    ' the Catch below, which builds the same English sentence as
                                    ' the Else branch.
                                    message.AppendText(DirectCast(Application.Current.FindResource("A_15"), String))

                                Else
                                    ' ClearContent removes everything, including the voice element
                                    ' opened at the top. The voice is therefore started again
                                    ' before the culture is switched to en-US for the fixed
                                    ' English text.
                                    message.ClearContent()
                                    message.StartVoice(a.CurrentVoice.Name)
                                    message.Culture = New Globalization.CultureInfo("en-US")
                                    message.AppendText("Your current location has become")
                                    ' The word is appended with an explicit phonetic
                                    ' pronunciation, so the synthesizer uses the given sounds
                                    ' rather than its own reading of the spelling.
                                    message.AppendTextWithPronunciation("hostile", "hɒstaɪl")
                                End If
                            Catch ex As Exception
                                ' Any exception from the resource path ends here. The same English
                                ' sentence is rebuilt from a cleared builder, so a missing or
                                ' wrongly typed resource still produces an audible alert.
                                message.ClearContent()
                                message.StartVoice(a.CurrentVoice.Name)
                                message.Culture = New Globalization.CultureInfo("en-US")
                                message.AppendText("Your current location has become")
                                message.AppendTextWithPronunciation("hostile", "hɒstaɪl")
                            End Try
                        Case 1 'n Enemy in system!
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    ' IIf is an ordinary function, so both the A_Enemy and
                                    ' A_Enemies lookups run before the choice is made. Both keys
                                    ' must exist, or the Catch path is taken even when only one
                                    ' form is needed. A RefCount of 0 or 1 picks the singular
                                    ' form; 2 or more picks the plural.
                                    message.AppendText(CStr(IIf((intelligence.RefCount <= 1),
                                        DirectCast(Application.Current.FindResource("A_Enemy"), String),
                                        DirectCast(Application.Current.FindResource("A_Enemies"), String))))
                                    ' The same A_16 text also follows the supplied name in the
                                    ' named branch, so it is appended after either an enemy word
                                    ' or a name.
                                    message.AppendText(DirectCast(Application.Current.FindResource("A_16"), String))

                                Else
                                    message.ClearContent()
                                    message.StartVoice(a.CurrentVoice.Name)
                                    message.Culture = New Globalization.CultureInfo("en-US")
                                    ' For example, RefCount 3 appends "Enemies " and then " in
                                    ' system!" as two separate segments.
                                    message.AppendText(IIf((intelligence.RefCount <= 1), "Enemy ", "Enemies "))
                                    message.AppendText(" in system!")
                                End If
                            Catch ex As Exception
                                ' The builder is cleared first because the resource path may
                                ' already have appended the enemy word before the A_16 lookup
                                ' failed.
                                message.ClearContent()
                                message.StartVoice(a.CurrentVoice.Name)
                                message.Culture = New Globalization.CultureInfo("en-US")
                                message.AppendText(IIf((intelligence.RefCount <= 1), "Enemy ", "Enemies "))
                                message.AppendText(" in system!")
                            End Try
                    End Select
                Else
                    ' With a name, the draw is collapsed to two phrasings: values above 75 choose
                    ' phrasing 1 and all others choose phrasing 0. For example, 80 gives 1 and 75
                    ' gives 0, so phrasing 0 covers the larger share of values.
                    rand = _randomGenerator.Next(0, 100)
                    ' With VaryMessages off the draw is discarded and phrasing 0 is used, so the
                    ' mapping below is skipped.
                    If Not _userSettings.VaryMessages Then
                        rand = 0
                    Else
                        rand = IIf(rand > 75, 1, 0)
                    End If

                    Select Case rand
                        Case 0
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    ' The name and the resource text are joined with nothing
                                    ' between them, so any separation has to come from the
                                    ' resource text. String.Format finishes before AppendText
                                    ' runs, so a failed lookup appends nothing and the Catch can
                                    ' add its text without clearing.
                                    message.
                                    AppendText(String.Format("{0}{1}", name,
                                        DirectCast(Application.Current.FindResource("A_16"), String)))
                                Else
                                    ' Unlike the unnamed English branches, this one keeps the
                                    ' voice's own culture and the existing voice element. It
                                    ' appends directly, with no ClearContent.
                                    message.AppendText(String.Format("{0} in system!", name))
                                End If
                            Catch ex As Exception
                                message.AppendText(String.Format("{0} in system!", name))
                            End Try
                        ' Phrasing 1 is reached only when VaryMessages is on and the draw exceeded
                        ' 75.
                        Case 1
                            Try
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    ' Same shape as phrasing 0, with A_17 in place of A_16. The
                                    ' English wording used when resources are skipped or fail
                                    ' differs to match.
                                    message.
                                    AppendText(String.Format("{0}{1}", name,
                                        DirectCast(Application.Current.FindResource("A_17"), String)))
                                Else
                                    message.AppendText(String.Format("{0} has come to party!", name))
                                End If
                            Catch ex As Exception
                                message.AppendText(String.Format("{0} has come to party!", name))
                            End Try
                    End Select
                End If
            Case Else
                ' Filled by the lookup below and read later for its security status, when the
                ' phrasing speaks the system name.
                Dim solarSystem As Essence.Tables.Map.SolarSystem = Nothing
                ' If the system name is not found, none of the branches below runs. The returned
                ' prompt then holds only the voice element and no text, whether or not a name was
                ' given.
                If _myCore.Browser.TryFindSolarSystemByName(intelligence.SystemName, solarSystem) Then
                    If String.IsNullOrWhiteSpace(name) Then
                        ' Three phrasings: 0 and 1 leave out the system name and 2 speaks it. With
                        ' VaryMessages off, phrasing 0 is used.
                        Dim rand As Integer = _randomGenerator.Next(0, 3)
                        If Not _userSettings.VaryMessages Then
                            rand = 0
                        End If

                        'choose a sentence from among those below randomly
                        Select Case rand
                            Case 0 'n Enemies in x jumps!
                                Try
                                    If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        ' The resource order is enemy word, jump count, jump word,
                                        ' then A_18. For example, RefCount 2 with Radius 3 yields
                                        ' the A_Enemies text, "3", the A_Jumps text and the A_18
                                        ' text.
                                        message.AppendText(CStr(IIf((intelligence.RefCount <= 1),
                                            DirectCast(Application.Current.FindResource("A_Enemy"),
                                            String), DirectCast(Application.Current.FindResource("A_Enemies"), String))))
                                        message.AppendText(a.Radius.ToString)
                                        ' A radius of 1 or less takes the singular jump word. IIf
                                        ' evaluates both lookups here too, so A_Jump and A_Jumps
                                        ' must both resolve.
                                        message.AppendText(CStr(IIf((a.Radius <= 1), DirectCast(Application.Current.FindResource("A_Jump"),
                                            String),
                                            DirectCast(Application.Current.FindResource("A_Jumps"), String))))
                                        message.AppendText(DirectCast(Application.Current.FindResource("A_18"), String))

                                    Else
                                        ' Same language rule as the current-system phrasings. The
                                        ' voice is reopened after the clear so EndVoice still has
                                        ' an element to close.
                                        message.ClearContent()
                                        message.StartVoice(a.CurrentVoice.Name)
                                        message.Culture = New Globalization.CultureInfo("en-US")
                                        ' In this English wording, RefCount 1 with Radius 2 yields
                                        ' "Enemy ", "2", "jumps", "out!" as separate segments.
                                        message.AppendText(IIf((intelligence.RefCount <= 1), "Enemy ", "Enemies "))
                                        message.AppendText(a.Radius.ToString)
                                        message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                        message.AppendText("out!")
                                    End If
                                Catch ex As Exception
                                    ' Clearing is needed here because the resource path appends
                                    ' the enemy word and the count before later lookups can fail.
                                    message.ClearContent()
                                    message.StartVoice(a.CurrentVoice.Name)
                                    message.Culture = New Globalization.CultureInfo("en-US")
                                    message.AppendText(IIf((intelligence.RefCount <= 1), "Enemy ", "Enemies "))
                                    message.AppendText(a.Radius.ToString)
                                    message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                    message.AppendText("out!")
                                End Try
                            Case 1 'I've intercepted a hostile message x jumps out!
                                Try
                                    If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        ' A_19 replaces the enemy wording, so this phrasing
                                        ' ignores RefCount and uses only the radius.
                                        message.AppendText(DirectCast(Application.Current.FindResource("A_19"), String))
                                        message.AppendText(a.Radius.ToString)
                                        message.
                                        AppendText(CStr(IIf((a.Radius <= 1),
                                            DirectCast(Application.Current.FindResource("A_Jump"), String),
                                            DirectCast(Application.Current.FindResource("A_Jumps"), String))))
                                        ' Both phrasings that omit the system name end with the
                                        ' same A_18 text.
                                        message.AppendText(DirectCast(Application.Current.FindResource("A_18"), String))

                                    Else
                                        message.ClearContent()
                                        message.StartVoice(a.CurrentVoice.Name)
                                        message.Culture = New Globalization.CultureInfo("en-US")
                                        message.AppendText("I've intercepted a hostile message")
                                        message.AppendText(a.Radius.ToString)
                                        message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                        message.AppendText("out!")
                                    End If
                                Catch ex As Exception
                                    ' The builder is cleared first because the A_19 text and the
                                    ' count may already be appended before a later lookup throws.
                                    message.ClearContent()
                                    message.StartVoice(a.CurrentVoice.Name)
                                    message.Culture = New Globalization.CultureInfo("en-US")
                                    message.AppendText("I've intercepted a hostile message")
                                    message.AppendText(a.Radius.ToString)
                                    message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                    message.AppendText("out!")
                                End Try
                            Case 2 'n enemies in x jumps out in y!
                                ' The spoken form of the system name depends on the looked-up
                                ' security status. Null-sec systems get the SpellOut hint, and all
                                ' others are appended as plain text.
                                If solarSystem.SecurityStatus = Essence.Tables.Enums.SecurityStatuses.NullSec Then
                                    Try
                                        If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                            message.AppendText(CStr(IIf((intelligence.RefCount <= 1),
                                                DirectCast(Application.Current.FindResource("A_Enemy"),
                                                String), DirectCast(Application.Current.FindResource("A_Enemies"), String))))
                                            message.AppendText(a.Radius.ToString)
                                            message.
                                            AppendText(CStr(IIf((a.Radius <= 1),
                                                DirectCast(Application.Current.FindResource("A_Jump"), String),
                                                DirectCast(Application.Current.FindResource("A_Jumps"),
                                                            String))))
                                            ' A_20 comes right before the system name in both the
                                            ' null-sec and the other branch. Only the way the name
                                            ' itself is appended differs.
                                            message.AppendText(DirectCast(Application.Current.FindResource("A_20"), String))

                                            ' SpellOut has the synthesizer read the name character
                                            ' by character instead of pronouncing it as a word.
                                            message.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)

                                        Else
                                            ' Same English wording as the distance phrasings,
                                            ' except that "out in" is followed by the spelled-out
                                            ' system name.
                                            message.ClearContent()
                                            message.StartVoice(a.CurrentVoice.Name)
                                            message.Culture = New Globalization.CultureInfo("en-US")
                                            message.AppendText(IIf((intelligence.RefCount <= 1), "Enemy ", "Enemies "))
                                            message.AppendText(a.Radius.ToString)
                                            message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                            message.AppendText("out in")
                                            message.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                        End If
                                    Catch ex As Exception
                                        ' The builder is cleared because the enemy word, count and
                                        ' jump word may already be appended before the failing
                                        ' lookup.
                                        message.ClearContent()
                                        message.StartVoice(a.CurrentVoice.Name)
                                        message.Culture = New Globalization.CultureInfo("en-US")
                                        message.AppendText(IIf((intelligence.RefCount <= 1), "Enemy ", "Enemies "))
                                        message.AppendText(a.Radius.ToString)
                                        message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                        message.AppendText("out in")
                                        message.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                    End Try
                                Else
                                    Try
                                        If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                            message.AppendText(CStr(IIf((intelligence.RefCount <= 1),
                                                DirectCast(Application.Current.FindResource("A_Enemy"),
                                                String), DirectCast(Application.Current.FindResource("A_Enemies"), String))))
                                            message.AppendText(a.Radius.ToString)
                                            message.
                                            AppendText(CStr(IIf((a.Radius <= 1),
                                                DirectCast(Application.Current.FindResource("A_Jump"), String),
                                                DirectCast(Application.Current.FindResource("A_Jumps"),
                                                            String))))
                                            ' Same sequence as the null-sec branch up to A_20, so
                                            ' the two branches differ only in how the name is
                                            ' appended.
                                            message.AppendText(DirectCast(Application.Current.FindResource("A_20"), String))
                                            ' Other systems are appended as plain text, so
                                            ' the synthesizer reads the name as words.
                                            message.AppendText(intelligence.SystemName)
                                        Else
                                            message.ClearContent()
                                            message.StartVoice(a.CurrentVoice.Name)
                                            message.Culture = New Globalization.CultureInfo("en-US")
                                            message.AppendText(IIf((intelligence.RefCount <= 1), "Enemy ", "Enemies "))
                                            message.AppendText(a.Radius.ToString)
                                            message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                            ' The system name follows "out in" as plain text here,
                                            ' with no SpellOut hint.
                                            message.AppendText("out in")
                                            message.AppendText(intelligence.SystemName)
                                        End If
                                    Catch ex As Exception
                                        ' The builder is cleared first because resource text may
                                        ' already be appended before the failure.
                                        message.ClearContent()
                                        message.StartVoice(a.CurrentVoice.Name)
                                        message.Culture = New Globalization.CultureInfo("en-US")
                                        message.AppendText(IIf((intelligence.RefCount <= 1), "Enemy ", "Enemies "))
                                        message.AppendText(a.Radius.ToString)
                                        message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                        message.AppendText("out in")
                                        message.AppendText(intelligence.SystemName)
                                    End Try
                                End If
                        End Select
                    Else
                        ' A named distant report has only one phrasing. Text is built only for a
                        ' pick of 0, and the pick is forced to 0 when VaryMessages is off.
                        Dim rand As Integer = _randomGenerator.Next(0, 1)
                        If Not _userSettings.VaryMessages Then
                            rand = 0
                        End If

                        If rand = 0 Then
                            ' Same security-status split as phrasing 2: null-sec system names are
                            ' spelled out and all others are read as words.
                            If solarSystem.SecurityStatus = Essence.Tables.Enums.SecurityStatuses.NullSec Then
                                Try
                                    If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        ' This path speaks the name, then the jump count, then the
                                        ' jump word, then the A_20 resource, then the system name.
                                        ' A_20 is the same key that precedes the system name in
                                        ' phrasing 2 above.
                                        message.AppendText(name)
                                        ' The supplied name takes the place of the enemy word.
                                        ' RefCount is not used anywhere in this named branch.
                                        message.AppendText(a.Radius.ToString)
                                        message.
                                        AppendText(CStr(IIf((a.Radius <= 1),
                                            DirectCast(Application.Current.FindResource("A_Jump"), String),
                                            DirectCast(Application.Current.FindResource("A_Jumps"),
                                                        String))))
                                        message.AppendText(DirectCast(Application.Current.FindResource("A_20"), String))
                                        message.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)

                                    Else
                                        ' English wording with a name, for example name, "2",
                                        ' "jumps", "out in", then the spelled-out system.
                                        message.ClearContent()
                                        message.StartVoice(a.CurrentVoice.Name)
                                        message.Culture = New Globalization.CultureInfo("en-US")
                                        message.AppendText(name)
                                        message.AppendText(a.Radius.ToString)
                                        message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                        message.AppendText("out in")
                                        message.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                    End If
                                Catch ex As Exception
                                    ' The builder is cleared because the name and count are
                                    ' appended before the jump-word lookups, which may throw.
                                    message.ClearContent()
                                    message.StartVoice(a.CurrentVoice.Name)
                                    message.Culture = New Globalization.CultureInfo("en-US")
                                    message.AppendText(name)
                                    message.AppendText(a.Radius.ToString)
                                    message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                    message.AppendText("out in")
                                    message.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                End Try
                            Else
                                Try
                                    If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        ' Order for other systems: name, count, jump word, A_20,
                                        ' then the system name as plain text.
                                        message.AppendText(name)
                                        message.AppendText(a.Radius.ToString)
                                        message.
                                        AppendText(CStr(IIf((a.Radius <= 1),
                                            DirectCast(Application.Current.FindResource("A_Jump"), String),
                                            DirectCast(Application.Current.FindResource("A_Jumps"), String))))
                                        message.AppendText(DirectCast(Application.Current.FindResource("A_20"), String))
                                        message.AppendText(intelligence.SystemName)
                                    Else
                                        ' Same English wording as the null-sec branch, with the
                                        ' system name appended as ordinary text.
                                        message.ClearContent()
                                        message.StartVoice(a.CurrentVoice.Name)
                                        message.Culture = New Globalization.CultureInfo("en-US")
                                        message.AppendText(name)
                                        message.AppendText(a.Radius.ToString)
                                        message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                        message.AppendText("out in")
                                        message.AppendText(intelligence.SystemName)
                                    End If
                                Catch ex As Exception
                                    ' The builder is cleared for the same reason as above: partial
                                    ' resource text may already be appended.
                                    message.ClearContent()
                                    message.StartVoice(a.CurrentVoice.Name)
                                    message.Culture = New Globalization.CultureInfo("en-US")
                                    message.AppendText(name)
                                    message.AppendText(a.Radius.ToString)
                                    message.AppendText(IIf((a.Radius <= 1), "jump", "jumps"))
                                    message.AppendText("out in")
                                    message.AppendText(intelligence.SystemName)
                                End Try
                            End If
                        End If
                    End If
                End If
        End Select

        ' Closes the voice opened at the start, or reopened after a clear. Every path reaches this
        ' call with exactly one voice element open, including a failed system lookup and a pick
        ' that builds no text.
        message.EndVoice()

        ' The builder is returned unspoken; speaking it is left to the caller.
        Return message
    End Function

#End Region

#End Region

#End Region

End Class
End Namespace
