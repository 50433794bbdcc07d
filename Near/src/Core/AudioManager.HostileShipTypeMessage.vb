' Builds the spoken alert for hostile ships reported in intel, as a System.Speech PromptBuilder
' that the caller can hand to a synthesizer. The one function picks a message shape from two
' facts: whether the radius is zero (enemies in your own system) or a jump distance, and whether a
' pilot name was supplied. Each shape is written twice. One version uses WPF application string
' resources in the voice's culture. The other is fixed English text, used when the voice is
' English but the UI language is not, or when anything in the localized path throws. The voice is
' opened once at the top and closed just before returning.
Imports System.Globalization
Imports System.Speech.Synthesis
Imports System.Windows
Imports Essence.Tables.Enums
Imports Near.Core.Entities.AudioEntities
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.IntelEntities

Namespace Core
    Partial Public Class AudioManager
        Inherits Talmedor.Util.NotifyPropertyChangedExtObject


        ''' <summary>
        ''' Reads the reference count, system name, priority classification and ship classification
        ''' from the intel entry, and the jump distance and selected voice from the radius entry.
        ''' The name argument is optional. Also reads the shared random generator, the user settings
        ''' and the core browser. Returns a builder wrapped in the voice's StartVoice and EndVoice.
        ''' When the radius is above zero and the browser cannot find the system name, the builder
        ''' holds that voice wrapper and no text.
        ''' </summary>
        Private Function GenerateHostileShipTypeMessage(intelligence As SystemIntel, a As AudioRadius, name As String) As PromptBuilder
            ' The builder's culture comes from the voice's culture string, so an unrecognised
            ' culture name makes the CultureInfo constructor throw here, before any try block can
            ' catch it.
            Dim builder As New PromptBuilder(New CultureInfo(a.CurrentVoice.Culture))
            ' The voice is opened once for all branches and is closed by EndVoice at the end of
            ' the function.
            builder.StartVoice(a.CurrentVoice.Name)
            ' Radius zero is announced as enemies entering your own system. Any other value is
            ' treated as a jump distance, which is spoken aloud and pluralised.
            If a.Radius = 0 Then
                ' Without a pilot name the message is built around the enemy count. With a name,
                ' the named pilot leads and the rest of the reference count is spoken as
                ' companions.
                If String.IsNullOrWhiteSpace(name) Then
                    ' Random.Next excludes its upper bound, so Next(0, 1) yields only 0, and the
                    ' block below runs whether or not varied messages are enabled.
                    Dim randomMessageLast As Integer = _randomGenerator.Next(0, 1)
                    ' When VaryMessages is off the index is forced to 0, so the first message
                    ' shape is always the one spoken.
                    If Not _userSettings.VaryMessages Then randomMessageLast = 0
                    If randomMessageLast = 0 Then
                        ' Any exception in the localized path goes to the catch block, which
                        ' rebuilds the same message in fixed English. One example is FindResource
                        ' raising for a key it cannot find.
                        Try
                            ' Resource text is used when the voice is not an English voice, or
                            ' when the user's language is US or British English. The remaining
                            ' case is an English voice with a non-English UI language, and it
                            ' takes the fixed English text so the voice never reads strings in
                            ' another language. Example: voice culture en-GB with CurrentLanguage
                            ' de-DE makes both sides false, so the Else branch runs.
                            If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                ' The reference count is spoken first as a number; its integer
                                ' value is converted to text for AppendText.
                                builder.AppendText(intelligence.RefCount)
                                ' IIf evaluates both arguments, so both resource lookups run on
                                ' every call, and a missing key for either form sends control to
                                ' the catch block. A count of 1 or less, zero included, picks the
                                ' singular resource.
                                builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_21"), String), CType(Application.Current.FindResource("A_22"), String)))
                                ' Unknown and Custom share one wording, and so do MarketGroup and
                                ' Ship, except that MarketGroup appends two more resource strings
                                ' after the classification. Any classification value not listed
                                ' appends nothing after the count phrase.
                                Select Case intelligence.PriorityClassification
                                    Case PriorityClassifications.Unknown
                                        builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                        ' The ship classification text from the intel entry is
                                        ' appended as is, with no resource lookup, so it is read
                                        ' in whatever form the intel holds it.
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.MarketGroup
                                        builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                        builder.AppendText(intelligence.ShipClassification)
                                        ' The MarketGroup case is the only one that adds text
                                        ' after the classification, using two separate resource
                                        ' strings in this order.
                                        builder.AppendText(CType(Application.Current.FindResource("A_37"), String))
                                        builder.AppendText(CType(Application.Current.FindResource("A_38"), String))
                                    Case PriorityClassifications.Custom
                                        builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.Ship
                                        builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                        builder.AppendText(intelligence.ShipClassification)
                                End Select
                            Else
                                ' Clearing discards everything the localized path appended so far.
                                ' The voice is then started again so the English text is still
                                ' read by the selected voice.
                                builder.ClearContent()
                                builder.StartVoice(a.CurrentVoice.Name)
                                ' The culture is set to US English to match the fixed English
                                ' strings below, whatever the voice's own culture is.
                                builder.Culture = New CultureInfo("en-US")
                                builder.AppendText(intelligence.RefCount)
                                ' Uses the same singular rule as the localized path: a count of 0
                                ' or 1 says "enemy has", and 2 or more says "enemies have".
                                builder.AppendText(IIf(intelligence.RefCount <= 1, "enemy has entered your system!", "enemies have entered your system!"))
                                ' The English wording mirrors the resource cases one for one:
                                ' Unknown and Custom read "classified as", MarketGroup and Ship
                                ' read "in a".
                                Select Case intelligence.PriorityClassification
                                    Case PriorityClassifications.Unknown
                                        builder.AppendText("classified as ")
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.MarketGroup
                                        builder.AppendText("in a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                        ' MarketGroup wraps the classification as "in a X class
                                        ' ship", while the Ship case stops right after the
                                        ' classification.
                                        builder.AppendText("class ship")
                                    Case PriorityClassifications.Custom
                                        builder.AppendText("classified as ")
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.Ship
                                        builder.AppendText("in a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                End Select
                            End If
                        Catch ex As Exception
                            ' Fallback for any failure in the try block. Content is cleared,
                            ' including whatever was appended before the failing step, and the
                            ' English count message is rebuilt exactly as in the Else branch
                            ' above, so the listener always gets an alert of the same shape.
                            builder.ClearContent()
                            builder.StartVoice(a.CurrentVoice.Name)
                            builder.Culture = New CultureInfo("en-US")
                            builder.AppendText(intelligence.RefCount)
                            builder.AppendText(IIf(intelligence.RefCount <= 1, "enemy has entered your system!", "enemies have entered your system!"))
                            ' The classification wording here must stay in step with the Else
                            ' branch above. The two blocks are separate copies, so a change to one
                            ' is not reflected in the other.
                            Select Case intelligence.PriorityClassification
                                Case PriorityClassifications.Unknown
                                    builder.AppendText("classified as ")
                                    builder.AppendText(intelligence.ShipClassification)
                                Case PriorityClassifications.MarketGroup
                                    builder.AppendText("in a ")
                                    builder.AppendText(intelligence.ShipClassification)
                                    builder.AppendText("class ship")
                                Case PriorityClassifications.Custom
                                    builder.AppendText("classified as ")
                                    builder.AppendText(intelligence.ShipClassification)
                                Case PriorityClassifications.Ship
                                    builder.AppendText("in a ")
                                    builder.AppendText(intelligence.ShipClassification)
                            End Select
                        End Try
                    End If
                Else
                    ' The same Next(0, 1) pick as the unnamed branch, so a named pilot in your own
                    ' system has only message 0.
                    Dim randomMessageLast As Integer = _randomGenerator.Next(0, 1)
                    If Not _userSettings.VaryMessages Then randomMessageLast = 0
                    If randomMessageLast = 0 Then
                        Try
                            ' The same language test as the unnamed branch decides between
                            ' resource text and the fixed English version.
                            If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                ' The pilot name and its resource suffix are joined into one
                                ' string, so they are appended as a single text segment.
                                builder.AppendText($"{name}{CType(Application.Current.FindResource("A_16"), String)}")
                                ' The reference count includes the named pilot, so companions
                                ' number RefCount minus one. Example: RefCount 3 speaks 2 with the
                                ' plural friends resource, RefCount 2 speaks 1 with the singular
                                ' one, and RefCount 1 or less adds no companion clause.
                                If intelligence.RefCount > 1 Then
                                    builder.AppendText(CType(Application.Current.FindResource("A_24"), String))
                                    ' The companion count is passed as an integer expression and
                                    ' converted to text for speaking.
                                    builder.AppendText(intelligence.RefCount - 1)
                                    builder.AppendText(IIf(intelligence.RefCount - 1 <= 1, CType(Application.Current.FindResource("A_Friend"), String), CType(Application.Current.FindResource("A_Friends"), String)))
                                End If
                                ' The pronoun phrase comes after the companion clause and depends
                                ' on the full count: singular for 1 or less, plural otherwise.
                                builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_39"), String), CType(Application.Current.FindResource("A_40"), String)))
                                ' Classification wording follows the same case split as the
                                ' unnamed message, using the same resource keys.
                                Select Case intelligence.PriorityClassification
                                    Case PriorityClassifications.Unknown
                                        builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.MarketGroup
                                        builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                        builder.AppendText(intelligence.ShipClassification)
                                        builder.AppendText(CType(Application.Current.FindResource("A_37"), String))
                                        builder.AppendText(CType(Application.Current.FindResource("A_38"), String))
                                    Case PriorityClassifications.Custom
                                        builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.Ship
                                        builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                        builder.AppendText(intelligence.ShipClassification)
                                End Select
                            Else
                                ' Rebuilds the named message in fixed English after clearing,
                                ' re-opening the voice and setting the US English culture, as in
                                ' the unnamed branch.
                                builder.ClearContent()
                                builder.StartVoice(a.CurrentVoice.Name)
                                builder.Culture = New CultureInfo("en-US")
                                ' Worked example with name "Pilot", RefCount 3 and classification
                                ' Ship. The segments appended are "Pilot in system!", "And it
                                ' brought", "2", "friends.", "They are ", "in a " and then the
                                ' classification.
                                builder.AppendText($"{name} in system!")
                                If intelligence.RefCount > 1 Then
                                    builder.AppendText("And it brought")
                                    builder.AppendText(intelligence.RefCount - 1)
                                    builder.AppendText(IIf(intelligence.RefCount - 1 <= 1, "friend.", "friends."))
                                End If
                                ' "It is " for a single ship and "They are " for a group. Both are
                                ' followed directly by the classification phrase below.
                                builder.AppendText(IIf(intelligence.RefCount <= 1,
                                            "It is ",
                                            "They are "))
                                Select Case intelligence.PriorityClassification
                                    Case PriorityClassifications.Unknown
                                        ' Unlike the unnamed English text, the named message says
                                        ' "classified as a " with the article, because it follows
                                        ' the pronoun phrase.
                                        builder.AppendText("classified as a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.MarketGroup
                                        builder.AppendText("in a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                        builder.AppendText("class ship")
                                    Case PriorityClassifications.Custom
                                        builder.AppendText("classified as a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.Ship
                                        builder.AppendText("in a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                End Select
                            End If
                        Catch ex As Exception
                            ' The catch repeats the English named message word for word, so a
                            ' failure in the localized path still produces a named alert.
                            builder.ClearContent()
                            builder.StartVoice(a.CurrentVoice.Name)
                            builder.Culture = New CultureInfo("en-US")
                            builder.AppendText($"{name} in system!")
                            ' The same companion rule as the main path: RefCount minus one is
                            ' spoken only when the count is above one.
                            If intelligence.RefCount > 1 Then
                                builder.AppendText("And it brought")
                                builder.AppendText(intelligence.RefCount - 1)
                                builder.AppendText(IIf(intelligence.RefCount - 1 <= 1, "friend.", "friends."))
                            End If
                            builder.AppendText(IIf(intelligence.RefCount <= 1,
                                            "It is ",
                                            "They are "))
                            Select Case intelligence.PriorityClassification
                                Case PriorityClassifications.Unknown
                                    builder.AppendText("classified as a ")
                                    builder.AppendText(intelligence.ShipClassification)
                                Case PriorityClassifications.MarketGroup
                                    builder.AppendText("in a ")
                                    builder.AppendText(intelligence.ShipClassification)
                                    builder.AppendText("class ship")
                                Case PriorityClassifications.Custom
                                    builder.AppendText("classified as a ")
                                    builder.AppendText(intelligence.ShipClassification)
                                Case PriorityClassifications.Ship
                                    builder.AppendText("in a ")
                                    builder.AppendText(intelligence.ShipClassification)
                            End Select
                        End Try
                    End If
                End If
            Else
                ' ss is filled by the lookup below. It is read only for its security status, which
                ' decides how the system name is spoken.
                Dim ss As Essence.Tables.Map.SolarSystem = Nothing
                ' If the system name is not found, none of the distance messages are built, and
                ' the returned prompt holds only the voice start and end.
                If _myCore.Browser.TryFindSolarSystemByName(intelligence.SystemName, ss) Then
                    ' An empty or whitespace-only name selects the count-based distance messages;
                    ' otherwise the named distance message below is used.
                    If String.IsNullOrWhiteSpace(name) Then
                        ' Next(0, 2) returns 0 or 1. With VaryMessages on, the unnamed distance
                        ' alert therefore alternates at random between a form without the system
                        ' name and a form that speaks it.
                        Dim randomMessageLast As Integer = _randomGenerator.Next(0, 2)
                        If Not _userSettings.VaryMessages Then randomMessageLast = 0
                        ' Case 0 speaks the count, the distance and the classification. Case 1
                        ' also speaks the system name after the distance.
                        Select Case randomMessageLast
                            Case 0
                                Try
                                    If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        ' Segment order is: count, enemy word, jump distance, jump
                                        ' word, a closing resource phrase, then the
                                        ' classification.
                                        builder.AppendText(intelligence.RefCount)
                                        builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_Enemy"), String), CType(Application.Current.FindResource("A_Enemies"), String)))
                                        ' The radius is spoken as a plain number. A radius of 1 or
                                        ' less picks the singular jump resource. Example: radius 3
                                        ' with RefCount 1 gives 1, the singular enemy form, 3,
                                        ' then the plural jumps form.
                                        builder.AppendText($"{a.Radius.ToString()}")
                                        builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                        builder.AppendText(CType(Application.Current.FindResource("A_18"), String))
                                        Select Case intelligence.PriorityClassification
                                            Case PriorityClassifications.Unknown
                                                builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                                builder.AppendText(intelligence.ShipClassification)
                                            Case PriorityClassifications.MarketGroup
                                                builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                                builder.AppendText(intelligence.ShipClassification)
                                                builder.AppendText(CType(Application.Current.FindResource("A_37"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_38"), String))
                                            Case PriorityClassifications.Custom
                                                builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                                builder.AppendText(intelligence.ShipClassification)
                                            Case PriorityClassifications.Ship
                                                builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                                builder.AppendText(intelligence.ShipClassification)
                                        End Select
                                    Else
                                        ' Fixed English rebuild for an English voice under a
                                        ' non-English UI language, with the same segment order as
                                        ' the resource version.
                                        builder.ClearContent()
                                        builder.StartVoice(a.CurrentVoice.Name)
                                        builder.Culture = New CultureInfo("en-US")
                                        builder.AppendText(intelligence.RefCount)
                                        ' The enemy word carries its own trailing space, so the
                                        ' number before it and the distance after it are read as
                                        ' separate words.
                                        builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                        builder.AppendText($"{a.Radius.ToString()}")
                                        builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                        ' "out!" ends the distance phrase; this shape never names
                                        ' the system.
                                        builder.AppendText("out!")
                                        Select Case intelligence.PriorityClassification
                                            Case PriorityClassifications.Unknown
                                                builder.AppendText("classified as ")
                                                builder.AppendText(intelligence.ShipClassification)
                                            Case PriorityClassifications.MarketGroup
                                                builder.AppendText("in a ")
                                                builder.AppendText(intelligence.ShipClassification)
                                                builder.AppendText("class ship")
                                            Case PriorityClassifications.Custom
                                                builder.AppendText("classified as ")
                                                builder.AppendText(intelligence.ShipClassification)
                                            Case PriorityClassifications.Ship
                                                builder.AppendText("in a ")
                                                builder.AppendText(intelligence.ShipClassification)
                                        End Select
                                    End If
                                Catch ex As Exception
                                    ' Same English count-and-distance message as the Else branch.
                                    ' It is rebuilt from scratch after clearing, so a partly
                                    ' appended resource message is never spoken.
                                    builder.ClearContent()
                                    builder.StartVoice(a.CurrentVoice.Name)
                                    builder.Culture = New CultureInfo("en-US")
                                    builder.AppendText(intelligence.RefCount)
                                    builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                    builder.AppendText($"{a.Radius.ToString()}")
                                    builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                    builder.AppendText("out!")
                                    Select Case intelligence.PriorityClassification
                                        Case PriorityClassifications.Unknown
                                            builder.AppendText("classified as ")
                                            builder.AppendText(intelligence.ShipClassification)
                                        Case PriorityClassifications.MarketGroup
                                            builder.AppendText("in a ")
                                            builder.AppendText(intelligence.ShipClassification)
                                            builder.AppendText("class ship")
                                        Case PriorityClassifications.Custom
                                            builder.AppendText("classified as ")
                                            builder.AppendText(intelligence.ShipClassification)
                                        Case PriorityClassifications.Ship
                                            builder.AppendText("in a ")
                                            builder.AppendText(intelligence.ShipClassification)
                                    End Select
                                End Try
                            ' Reached only when VaryMessages is on and the random pick returns 1.
                            Case 1
                                Try
                                    If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                        builder.AppendText(intelligence.RefCount)
                                        builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_Enemy"), String), CType(Application.Current.FindResource("A_Enemies"), String)))
                                        builder.AppendText($"{a.Radius.ToString()}")
                                        builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                        ' Uses the A_20 resource. The named distance message also
                                        ' places this resource right before the system name.
                                        builder.AppendText(CType(Application.Current.FindResource("A_20"), String))
                                        ' Null-sec systems have their name
                                        ' spelled out character by character instead of being read
                                        ' as a word.
                                        If ss.SecurityStatus = SecurityStatuses.NullSec Then
                                            builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                        Else
                                            builder.AppendText(intelligence.SystemName)
                                        End If
                                        Select Case intelligence.PriorityClassification
                                            Case PriorityClassifications.Unknown
                                                builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                                builder.AppendText(intelligence.ShipClassification)
                                            Case PriorityClassifications.MarketGroup
                                                builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                                builder.AppendText(intelligence.ShipClassification)
                                                builder.AppendText(CType(Application.Current.FindResource("A_37"), String))
                                                builder.AppendText(CType(Application.Current.FindResource("A_38"), String))
                                            Case PriorityClassifications.Custom
                                                builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                                builder.AppendText(intelligence.ShipClassification)
                                            Case PriorityClassifications.Ship
                                                builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                                builder.AppendText(intelligence.ShipClassification)
                                        End Select
                                    Else
                                        ' English version of the message that includes the system
                                        ' name. It follows the resource order: count, enemy word,
                                        ' distance, jump word, then the system name.
                                        builder.ClearContent()
                                        builder.StartVoice(a.CurrentVoice.Name)
                                        builder.Culture = New CultureInfo("en-US")
                                        builder.AppendText(intelligence.RefCount)
                                        builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                        builder.AppendText($"{a.Radius.ToString()}")
                                        builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                        ' "out in" leads straight into the system name appended
                                        ' next.
                                        builder.AppendText("out in")
                                        ' The same null-sec spell-out rule as the resource
                                        ' version, so the system name is pronounced the same way
                                        ' in both languages.
                                        If ss.SecurityStatus = SecurityStatuses.NullSec Then
                                            builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                        Else
                                            builder.AppendText(intelligence.SystemName)
                                        End If
                                        ' After the system name comes the classification phrase,
                                        ' with the same case wording as the other unnamed English
                                        ' messages.
                                        Select Case intelligence.PriorityClassification
                                            Case PriorityClassifications.Unknown
                                                builder.AppendText("classified as ")
                                                builder.AppendText(intelligence.ShipClassification)
                                            Case PriorityClassifications.MarketGroup
                                                builder.AppendText("in a ")
                                                builder.AppendText(intelligence.ShipClassification)
                                                builder.AppendText("class ship")
                                            Case PriorityClassifications.Custom
                                                builder.AppendText("classified as ")
                                                builder.AppendText(intelligence.ShipClassification)
                                            Case PriorityClassifications.Ship
                                                builder.AppendText("in a ")
                                                builder.AppendText(intelligence.ShipClassification)
                                        End Select
                                    End If
                                Catch ex As Exception
                                    ' Same reset as above. This rebuilt message also speaks the
                                    ' system name, with the same SpellOut rule for null-sec
                                    ' systems.
                                    builder.ClearContent()
                                    builder.StartVoice(a.CurrentVoice.Name)
                                    builder.Culture = New CultureInfo("en-US")
                                    builder.AppendText(intelligence.RefCount)
                                    builder.AppendText(IIf(intelligence.RefCount <= 1, "Enemy ", "Enemies "))
                                    builder.AppendText($"{a.Radius.ToString()}")
                                    builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                    builder.AppendText("out!")
                                    If ss.SecurityStatus = SecurityStatuses.NullSec Then
                                        builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                    Else
                                        builder.AppendText(intelligence.SystemName)
                                    End If
                                    Select Case intelligence.PriorityClassification
                                        Case PriorityClassifications.Unknown
                                            builder.AppendText("classified as ")
                                            builder.AppendText(intelligence.ShipClassification)
                                        Case PriorityClassifications.MarketGroup
                                            builder.AppendText("in a ")
                                            builder.AppendText(intelligence.ShipClassification)
                                            builder.AppendText("class ship")
                                        Case PriorityClassifications.Custom
                                            builder.AppendText("classified as ")
                                            builder.AppendText(intelligence.ShipClassification)
                                        Case PriorityClassifications.Ship
                                            builder.AppendText("in a ")
                                            builder.AppendText(intelligence.ShipClassification)
                                    End Select
                                End Try
                        End Select
                    Else
                        ' Next(0, 1) again yields only 0, so the named distance alert has a single
                        ' shape.
                        Dim randomMessageLast As Integer = _randomGenerator.Next(0, 1)
                        If Not _userSettings.VaryMessages Then randomMessageLast = 0
                        If randomMessageLast = 0 Then
                            Try
                                ' The same language test decides between resource text and fixed
                                ' English for the named distance alert.
                                If (a.CurrentVoice.Culture <> "en-US" AndAlso a.CurrentVoice.Culture <> "en-GB") OrElse (_userSettings.CurrentLanguage = "en-US" OrElse _userSettings.CurrentLanguage = "en-GB") Then
                                    ' Named distance order is: pilot name, distance, jump word, a
                                    ' resource phrase, the system name, the companion clause, the
                                    ' pronoun phrase, and the classification. Unlike the named
                                    ' message for your own system, no suffix is joined to the
                                    ' name.
                                    builder.AppendText($"{name}")
                                    builder.AppendText($"{a.Radius.ToString()}")
                                    builder.AppendText(IIf(a.Radius <= 1, CType(Application.Current.FindResource("A_Jump"), String), CType(Application.Current.FindResource("A_Jumps"), String)))
                                    builder.AppendText(CType(Application.Current.FindResource("A_20"), String))
                                    ' Null-sec system names are spelled out here as well, after
                                    ' the A_20 phrase.
                                    If ss.SecurityStatus = SecurityStatuses.NullSec Then
                                        builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                    Else
                                        builder.AppendText(intelligence.SystemName)
                                    End If
                                    ' The companion clause follows the system name and uses
                                    ' RefCount minus one, as in the named message for your own
                                    ' system.
                                    If intelligence.RefCount > 1 Then
                                        builder.AppendText(CType(Application.Current.FindResource("A_24"), String))
                                        builder.AppendText(intelligence.RefCount - 1)
                                        builder.AppendText(IIf(intelligence.RefCount - 1 <= 1, CType(Application.Current.FindResource("A_Friend"), String), CType(Application.Current.FindResource("A_Friends"), String)))
                                    End If
                                    ' The pronoun resource is chosen by the full count: 1 or less
                                    ' takes the singular form.
                                    builder.AppendText(IIf(intelligence.RefCount <= 1, CType(Application.Current.FindResource("A_39"), String), CType(Application.Current.FindResource("A_40"), String)))
                                    Select Case intelligence.PriorityClassification
                                        Case PriorityClassifications.Unknown
                                            builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                            builder.AppendText(intelligence.ShipClassification)
                                        Case PriorityClassifications.MarketGroup
                                            builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                            builder.AppendText(intelligence.ShipClassification)
                                            builder.AppendText(CType(Application.Current.FindResource("A_37"), String))
                                            builder.AppendText(CType(Application.Current.FindResource("A_38"), String))
                                        Case PriorityClassifications.Custom
                                            builder.AppendText(CType(Application.Current.FindResource("A_35"), String))
                                            builder.AppendText(intelligence.ShipClassification)
                                        Case PriorityClassifications.Ship
                                            builder.AppendText(CType(Application.Current.FindResource("A_36"), String))
                                            builder.AppendText(intelligence.ShipClassification)
                                    End Select
                                Else
                                    ' English rebuild of the named distance alert after clearing,
                                    ' with the voice re-opened and the culture set to US English.
                                    builder.ClearContent()
                                    builder.StartVoice(a.CurrentVoice.Name)
                                    builder.Culture = New CultureInfo("en-US")
                                    builder.AppendText($"{name}")
                                    builder.AppendText($"{a.Radius.ToString()}")
                                    builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                    builder.AppendText("out in")
                                    If ss.SecurityStatus = SecurityStatuses.NullSec Then
                                        builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                    Else
                                        builder.AppendText(intelligence.SystemName)
                                    End If
                                    ' Example: RefCount 2 appends "And it brought", "1" and
                                    ' "friend.", then "They are " from the step below.
                                    If intelligence.RefCount > 1 Then
                                        builder.AppendText("And it brought")
                                        builder.AppendText(intelligence.RefCount - 1)
                                        builder.AppendText(IIf(intelligence.RefCount - 1 <= 1, "friend.", "friends."))
                                    End If
                                    ' The pronoun is chosen by the full reference count, not by
                                    ' the companion count. With RefCount 2 it is "They are ", even
                                    ' though the companion count is 1.
                                    builder.AppendText(IIf(intelligence.RefCount <= 1,
                                            "It is ",
                                            "They are "))
                                    Select Case intelligence.PriorityClassification
                                        Case PriorityClassifications.Unknown
                                            builder.AppendText("classified as a ")
                                            builder.AppendText(intelligence.ShipClassification)
                                        Case PriorityClassifications.MarketGroup
                                            builder.AppendText("in a ")
                                            builder.AppendText(intelligence.ShipClassification)
                                            builder.AppendText("class ship")
                                        Case PriorityClassifications.Custom
                                            builder.AppendText("classified as a ")
                                            builder.AppendText(intelligence.ShipClassification)
                                        Case PriorityClassifications.Ship
                                            builder.AppendText("in a ")
                                            builder.AppendText(intelligence.ShipClassification)
                                    End Select
                                End If
                            Catch ex As Exception
                                ' The catch path repeats the English named distance alert, system
                                ' name spelling included, so any failure above still yields a
                                ' complete message.
                                builder.ClearContent()
                                builder.StartVoice(a.CurrentVoice.Name)
                                builder.Culture = New CultureInfo("en-US")
                                builder.AppendText($"{name}")
                                builder.AppendText($"{a.Radius.ToString()}")
                                builder.AppendText(IIf(a.Radius <= 1, "jump", "jumps"))
                                builder.AppendText("out in")
                                ' Null-sec spelling is applied here too, so the fallback
                                ' pronounces the system name the same way as the main path.
                                If ss.SecurityStatus = SecurityStatuses.NullSec Then
                                    builder.AppendTextWithHint(intelligence.SystemName, SayAs.SpellOut)
                                Else
                                    builder.AppendText(intelligence.SystemName)
                                End If
                                If intelligence.RefCount > 1 Then
                                    builder.AppendText("And it brought")
                                    builder.AppendText(intelligence.RefCount - 1)
                                    builder.AppendText(IIf(intelligence.RefCount - 1 <= 1, "friend.", "friends."))
                                End If
                                builder.AppendText(IIf(intelligence.RefCount <= 1,
                                            "It is ",
                                            "They are "))
                                Select Case intelligence.PriorityClassification
                                    Case PriorityClassifications.Unknown
                                        builder.AppendText("classified as a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.MarketGroup
                                        builder.AppendText("in a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                        builder.AppendText("class ship")
                                    Case PriorityClassifications.Custom
                                        builder.AppendText("classified as a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                    Case PriorityClassifications.Ship
                                        builder.AppendText("in a ")
                                        builder.AppendText(intelligence.ShipClassification)
                                End Select
                            End Try
                        End If
                    End If
                End If
            End If
            ' Closes the voice opened at the top of the function, whichever branch built the
            ' message, including the branch that added no text.
            builder.EndVoice()
            ' The builder is returned unspoken; the caller decides when and how it is played.
            Return builder
        End Function
    End Class
End Namespace
