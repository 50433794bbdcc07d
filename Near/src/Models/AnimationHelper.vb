' Builds frozen WPF storyboards that animate the colors of the elements named PART_SystemBorder,
' PART_SystemName, PART_RegionName and PART_Statistics as the storyboard runs.
' GetTacticalSystemStoryboard branches on state, and the state builders branch on render mode. All
' of them end in three constructors: one for plain fades, one for auto-reversing blinks and one
' for key-frame sequences. Every color, duration, key time, repeat count and fleet-size bound is
' read through GetResource, which prefers an application resource with the same key over the
' read-only shared default dictionaries. No mutable state is shared, so calls are independent of
' one another.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Essence.Core.Extensions
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.IntelEntities

Namespace Models
''' <summary>
''' Holds only Shared members and keeps no per-instance state, so it is used as a static factory and
''' never needs to be constructed.
''' </summary>
Public Class AnimationHelper
#Region "Default Resource Dictionaries"
    ''' <summary>
    ''' Default colors keyed by a dotted path: state (StatusRequest, RecentActivity, Hostile),
    ''' render mode (Status, FleetSize, ShipType), layer (Background, or Foreground plus the text
    ''' target) and stage (From/To, a numbered key-frame index, a fleet size, or Blink). Builders
    ''' compose these keys as strings, so renaming a key here means changing the matching string in
    ''' the builder too, or Dictionary.Item throws KeyNotFoundException. An application resource
    ''' with an identical key overrides the entry here. For ShipType only Default entries exist, so
    ''' every classification gets the Default colors unless the application supplies its own keys.
    ''' </summary>
    Private Shared ReadOnly _defaultColors As Dictionary(Of String, Color) = New Dictionary(Of String, Color) From {
                                                                                {"System.StatusRequest.Status.From", ColorConverter.ConvertFromString("#FF42FF3E")},
                                                                                {"System.StatusRequest.Status.To", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.StatusRequest.FleetSize.From", ColorConverter.ConvertFromString("#FF42FF3E")},
                                                                                {"System.StatusRequest.FleetSize.To", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.StatusRequest.ShipType.From", ColorConverter.ConvertFromString("#FF42FF3E")},
                                                                                {"System.StatusRequest.ShipType.To", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.Status.Background.From", Colors.LightBlue},
                                                                                {"System.RecentActivity.Status.Background.To", ColorConverter.ConvertFromString("#3C5F73")},
                                                                                {"System.RecentActivity.FleetSize.Background.From", Colors.LightBlue},
                                                                                {"System.RecentActivity.FleetSize.Background.To", ColorConverter.ConvertFromString("#3C5F73")},
                                                                                {"System.RecentActivity.ShipType.Background.From", Colors.LightBlue},
                                                                                {"System.RecentActivity.ShipType.Background.To", ColorConverter.ConvertFromString("#3C5F73")},
                                                                                {"System.RecentActivity.Status.Foreground.SystemName.From", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.Status.Foreground.SystemName.To", ColorConverter.ConvertFromString("#FF8CB4D4")},
                                                                                {"System.RecentActivity.FleetSize.Foreground.SystemName.From", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.FleetSize.Foreground.SystemName.To", ColorConverter.ConvertFromString("#FF8CB4D4")},
                                                                                {"System.RecentActivity.ShipType.Foreground.SystemName.From", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.ShipType.Foreground.SystemName.To", ColorConverter.ConvertFromString("#FF8CB4D4")},
                                                                                {"System.RecentActivity.Status.Foreground.RegionName.From", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.Status.Foreground.RegionName.To", ColorConverter.ConvertFromString("#FF8CB4D4")},
                                                                                {"System.RecentActivity.FleetSize.Foreground.RegionName.From", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.FleetSize.Foreground.RegionName.To", ColorConverter.ConvertFromString("#FF8CB4D4")},
                                                                                {"System.RecentActivity.ShipType.Foreground.RegionName.From", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.ShipType.Foreground.RegionName.To", ColorConverter.ConvertFromString("#FF8CB4D4")},
                                                                                {"System.RecentActivity.Status.Foreground.Statistics.From", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.Status.Foreground.Statistics.To", ColorConverter.ConvertFromString("#FF8CB4D4")},
                                                                                {"System.RecentActivity.FleetSize.Foreground.Statistics.From", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.FleetSize.Foreground.Statistics.To", ColorConverter.ConvertFromString("#FF8CB4D4")},
                                                                                {"System.RecentActivity.ShipType.Foreground.Statistics.From", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.RecentActivity.ShipType.Foreground.Statistics.To", ColorConverter.ConvertFromString("#FF8CB4D4")},
                                                                                {"System.Hostile.Status.Background.1", Colors.Red},
                                                                                {"System.Hostile.Status.Background.2", Colors.DarkOrange},
                                                                                {"System.Hostile.Status.Background.3", Colors.Yellow},
                                                                                {"System.Hostile.Status.Background.4", ColorConverter.ConvertFromString("#FF917AB3")},
                                                                                {"System.Hostile.Status.Background.Blink.From", Colors.Red},
                                                                                {"System.Hostile.Status.Background.Blink.To", ColorConverter.ConvertFromString("#3C5F73")},
                                                                                {"System.Hostile.Status.Foreground.SystemName.1", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.Status.Foreground.SystemName.2", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.Status.Foreground.SystemName.3", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.Status.Foreground.SystemName.4", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.Status.Foreground.RegionName.1", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.Status.Foreground.RegionName.2", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.Status.Foreground.RegionName.3", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.Status.Foreground.RegionName.4", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.Status.Foreground.Statistics.1", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.Status.Foreground.Statistics.2", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.Status.Foreground.Statistics.3", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.Status.Foreground.Statistics.4", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.FleetSize.Background.1.Solo", Colors.White},
                                                                                {"System.Hostile.FleetSize.Background.1.SmallGang", Colors.DarkBlue},
                                                                                {"System.Hostile.FleetSize.Background.1.Fleet", Colors.Purple},
                                                                                {"System.Hostile.FleetSize.Background.1.Armada", Colors.DarkRed},
                                                                                {"System.Hostile.FleetSize.Background.2", Colors.LightBlue},
                                                                                {"System.Hostile.FleetSize.Foreground.SystemName.1.Solo", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.FleetSize.Foreground.SystemName.1.SmallGang", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.FleetSize.Foreground.SystemName.1.Fleet", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.FleetSize.Foreground.SystemName.1.Armada", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.FleetSize.Foreground.SystemName.2", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.FleetSize.Foreground.RegionName.1.Solo", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.FleetSize.Foreground.RegionName.1.SmallGang", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.FleetSize.Foreground.RegionName.1.Fleet", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.FleetSize.Foreground.RegionName.1.Armada", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.FleetSize.Foreground.RegionName.2", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.FleetSize.Foreground.Statistics.1.Solo", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.FleetSize.Foreground.Statistics.1.SmallGang", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.FleetSize.Foreground.Statistics.1.Fleet", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.FleetSize.Foreground.Statistics.1.Armada", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.FleetSize.Foreground.Statistics.2", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.FleetSize.Background.Blink.Solo.From", Colors.White},
                                                                                {"System.Hostile.FleetSize.Background.Blink.SmallGang.From", Colors.DarkBlue},
                                                                                {"System.Hostile.FleetSize.Background.Blink.Fleet.From", Colors.Purple},
                                                                                {"System.Hostile.FleetSize.Background.Blink.Armada.From", Colors.DarkRed},
                                                                                {"System.Hostile.FleetSize.Background.Blink.To", ColorConverter.ConvertFromString("#3C5F73")},
                                                                                {"System.Hostile.ShipType.Background.Default.From", Colors.Red},
                                                                                {"System.Hostile.ShipType.Background.Default.To", Colors.LightBlue},
                                                                                {"System.Hostile.ShipType.Foreground.SystemName.Default.From", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.ShipType.Foreground.SystemName.Default.To", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.ShipType.Foreground.RegionName.Default.From", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.ShipType.Foreground.RegionName.Default.To", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.ShipType.Foreground.Statistics.Default.From", ColorConverter.ConvertFromString("#FFE4EAFF")},
                                                                                {"System.Hostile.ShipType.Foreground.Statistics.Default.To", ColorConverter.ConvertFromString("#191919")},
                                                                                {"System.Hostile.ShipType.Background.Blink.Default.From", Colors.Red},
                                                                                {"System.Hostile.ShipType.Background.Blink.Default.To", ColorConverter.ConvertFromString("#3C5F73")}
                                                                            }

    ''' <summary>
    ''' Total length of each non-blink animation and the half-period of each blink. The three
    ''' Hostile durations of 4.5 minutes equal the last Hostile key time of 4:30, so the final key
    ''' frame lands exactly at the end of the timeline and is then held. StatusRequest runs 45
    ''' seconds and RecentActivity 7 minutes. A blink duration of 500 ms with AutoReverse gives one
    ''' full out-and-back cycle per second.
    ''' </summary>
    Private Shared ReadOnly _defaultExpirationTimes As Dictionary(Of String, Duration) = New Dictionary(Of String, Duration) From {
                                                                                            {"System.Hostile.Status.Duration", New Duration(TimeSpan.FromMinutes(4.5))},
                                                                                            {"System.StatusRequest.Status.Duration", New Duration(TimeSpan.FromSeconds(45))},
                                                                                            {"System.RecentActivity.Status.Duration", New Duration(TimeSpan.FromMinutes(7))},
                                                                                            {"System.Hostile.FleetSize.Duration", New Duration(TimeSpan.FromMinutes(4.5))},
                                                                                            {"System.StatusRequest.FleetSize.Duration", New Duration(TimeSpan.FromSeconds(45))},
                                                                                            {"System.RecentActivity.FleetSize.Duration", New Duration(TimeSpan.FromMinutes(7))},
                                                                                            {"System.Hostile.ShipType.Duration", New Duration(TimeSpan.FromMinutes(4.5))},
                                                                                            {"System.StatusRequest.ShipType.Duration", New Duration(TimeSpan.FromSeconds(45))},
                                                                                            {"System.RecentActivity.ShipType.Duration", New Duration(TimeSpan.FromMinutes(7))},
                                                                                            {"System.Hostile.Status.Duration.Blink", New Duration(TimeSpan.FromMilliseconds(500))},
                                                                                            {"System.Hostile.FleetSize.Duration.Blink", New Duration(TimeSpan.FromMilliseconds(500))},
                                                                                            {"System.Hostile.ShipType.Duration.Blink", New Duration(TimeSpan.FromMilliseconds(500))}
                                                                                        }

    ''' <summary>
    ''' Key times for the Hostile key-frame animations, measured from the storyboard start; TimeSpan
    ''' takes hours, minutes and seconds, so (0, 2, 0) is two minutes. Status walks through four
    ''' colors reached at 0:00, 2:00, 3:00 and 4:30, while FleetSize and ShipType have two frames at
    ''' 0:00 and 4:30. Each builder pairs these with a color array of the same length, and the
    ''' key-frame constructor throws if the counts differ, so adding a stage needs both a color key
    ''' and a key time.
    ''' </summary>
    Private Shared ReadOnly _defaultKeyTimes As Dictionary(Of String, KeyTime) = New Dictionary(Of String, KeyTime) From {
                                                                                     {"System.Hostile.Status.1", KeyTime.FromTimeSpan(New TimeSpan(0, 0, 0))},
                                                                                     {"System.Hostile.Status.1.To.2", KeyTime.FromTimeSpan(New TimeSpan(0, 2, 0))},
                                                                                     {"System.Hostile.Status.2.To.3", KeyTime.FromTimeSpan(New TimeSpan(0, 3, 0))},
                                                                                     {"System.Hostile.Status.3.To.4", KeyTime.FromTimeSpan(New TimeSpan(0, 4, 30))},
                                                                                     {"System.Hostile.FleetSize.1", KeyTime.FromTimeSpan(New TimeSpan(0, 0, 0))},
                                                                                     {"System.Hostile.FleetSize.1.To.2", KeyTime.FromTimeSpan(New TimeSpan(0, 4, 30))},
                                                                                     {"System.Hostile.ShipType.1", KeyTime.FromTimeSpan(New TimeSpan(0, 0, 0))},
                                                                                     {"System.Hostile.ShipType.1.To.2", KeyTime.FromTimeSpan(New TimeSpan(0, 4, 30))}
                                                                                 }

    ''' <summary>
    ''' Repeat count for each blink. New RepeatBehavior(30) is an iteration count, and because
    ''' blinks auto-reverse, each iteration is forward plus back. With the 500 ms blink duration, 30
    ''' iterations cover 30 × (0.5 s + 0.5 s) = 30 seconds of blinking.
    ''' </summary>
    Private Shared ReadOnly _defaultRepeatBehaviors As New Dictionary(Of String, RepeatBehavior) From {
                                                                                            {"System.Hostile.Status.Blink.Count", New RepeatBehavior(30)},
                                                                                            {"System.Hostile.FleetSize.Blink.Count", New RepeatBehavior(30)},
                                                                                            {"System.Hostile.ShipType.Blink.Count", New RepeatBehavior(30)}
                                                                                        }

    ''' <summary>
    ''' Inclusive lower bounds for fleet sizes, compared against the intel's RefCount. With these
    ''' defaults, 0 to 2 maps to Solo, 3 to 9 to SmallGang, 10 to 39 to Fleet and 40 or more to
    ''' Armada. The keys are the same words as the FleetSizes member names that get spliced into the
    ''' fleet-size color keys.
    ''' </summary>
    Private Shared ReadOnly _defaultFleetSizeLowerBounds As New Dictionary(Of String, UInteger) From {
                                                                                                  {"Solo", 0},
                                                                                                  {"SmallGang", 3},
                                                                                                  {"Fleet", 10},
                                                                                                  {"Armada", 40}
                                                                                              }
#End Region

#Region "Storyboard Factory"
    ''' <summary>
    ''' Creates the Storyboard for a recently modified & pre-expiration solar system
    ''' according to the current state and the requested commands.
    ''' </summary>
    ''' <param name="state">System state for background colors</param>
    ''' <param name="intel">Requested commands</param>
    ''' <param name="beginTime">negative Begin time allows burst updates instantly from the first rendering</param>
    ''' <returns>Configured composite storyboard</returns>
    Public Shared Function GetTacticalSystemStoryboard(state As SystemStates, beginTime As Integer, renderMode As RadarRenderModes, intel As SystemIntel) As Storyboard
        ' The seconds argument of TimeSpan is negated, so a positive beginTime starts the timeline
        ' already that far along. For example, beginTime 60 gives BeginTime -00:01:00, and a
        ' Hostile Status background then starts one minute in, halfway in time between the 0:00
        ' and 2:00 key frames. A beginTime of 0 starts at the first colors; a negative value
        ' delays the start.
        Dim tacticalStoryboard As New Storyboard With {.BeginTime = New TimeSpan(0, 0, -beginTime)}
        ' The state decides which parts are animated: Hostile and RecentActivity animate the
        ' border background and the three text foregrounds, while SystemStatus animates only the
        ' border brush.
        Select Case state
            ' Hostile passes intel through so the ShipType and FleetSize modes can pick color keys
            ' from its ship classification and its RefCount.
            Case SystemStates.Hostile
                For Each child In CreateHostileStoryboardChildren(renderMode, intel)
                    tacticalStoryboard.Children.Add(child)
                Next
                ' Freeze makes the storyboard and its child timelines read-only, and a frozen
                ' Freezable can be handed across threads. Each branch freezes only after all
                ' children are added, because children cannot be added to a frozen storyboard.
                tacticalStoryboard.Freeze()
            ' RecentActivity takes no intel, because its colors depend only on the render mode.
            Case SystemStates.RecentActivity
                For Each child In CreateRecentActivityStoryboardChildren(renderMode)
                    tacticalStoryboard.Children.Add(child)
                Next
                tacticalStoryboard.Freeze()
            Case SystemStates.SystemStatus
                'System Status Request
                Dim colorAnimation = CreateTacticalSystemStatusRequestColorAnimation(renderMode)
                ' Unlike the other states, this targets BorderBrush, so PART_SystemBorder must
                ' carry a SolidColorBrush border brush for the property path to resolve when the
                ' storyboard begins.
                Storyboard.SetTargetName(colorAnimation, "PART_SystemBorder")
                Storyboard.SetTargetProperty(colorAnimation, New PropertyPath("(Border.BorderBrush).(SolidColorBrush.Color)"))
                tacticalStoryboard.Children.Add(colorAnimation)
                tacticalStoryboard.Freeze()
            ' Any other state yields Nothing rather than an empty storyboard, so callers must
            ' check the result before calling Begin.
            Case Else
                tacticalStoryboard = Nothing
        End Select
        Return tacticalStoryboard
    End Function

    ''' <summary>
    ''' Builds five timelines for a hostile system: the slow key-frame background, a short blink on
    ''' the same background color, and one key-frame foreground per text part. Target names and
    ''' property paths are attached here because the builders return untargeted animations; the
    ''' names must match elements in the namescope where the storyboard is begun.
    ''' </summary>
    Private Shared Function CreateHostileStoryboardChildren(renderMode As RadarRenderModes, intel As SystemIntel) As List(Of Timeline)
        Dim children As New List(Of Timeline)
        'Unmodified background
        Dim backgroundAnimation = CreateHostileBackgroundColorAnimation(renderMode, intel)
        Storyboard.SetTargetName(backgroundAnimation, "PART_SystemBorder")
        Storyboard.SetTargetProperty(backgroundAnimation, New PropertyPath("(Border.Background).(SolidColorBrush.Color)"))
        children.Add(backgroundAnimation)

        'Blink the background color to immediately indicate changes
        Dim backgroundBlink = CreateHostileBackgroundBlinkColorAnimation(renderMode, intel)
        ' The blink targets the same Background color as the slow animation above; its
        ' FillBehavior.Stop makes it release the property once its 30 seconds of repeats are over.
        Storyboard.SetTargetName(backgroundBlink, "PART_SystemBorder")
        Storyboard.SetTargetProperty(backgroundBlink, New PropertyPath("(Border.Background).(SolidColorBrush.Color)"))
        children.Add(backgroundBlink)

        ' The renderTarget string passed here is spliced into the resource keys, so it must match
        ' a key segment in the defaults: SystemName here, RegionName and Statistics in the next
        ' two calls.
        Dim foreColorSnPost = CreateHostileForegroundColorAnimation(renderMode, "SystemName", intel)
        Storyboard.SetTargetName(foreColorSnPost, "PART_SystemName")
        Storyboard.SetTargetProperty(foreColorSnPost, New PropertyPath("(TextBlock.Foreground).(SolidColorBrush.Color)"))
        children.Add(foreColorSnPost)

        Dim foreColorRnPost = CreateHostileForegroundColorAnimation(renderMode, "RegionName", intel)
        Storyboard.SetTargetName(foreColorRnPost, "PART_RegionName")
        Storyboard.SetTargetProperty(foreColorRnPost, New PropertyPath("(TextBlock.Foreground).(SolidColorBrush.Color)"))
        children.Add(foreColorRnPost)

        Dim foreColorStnPost = CreateHostileForegroundColorAnimation(renderMode, "Statistics", intel)
        Storyboard.SetTargetName(foreColorStnPost, "PART_Statistics")
        Storyboard.SetTargetProperty(foreColorStnPost, New PropertyPath("(TextBlock.Foreground).(SolidColorBrush.Color)"))
        children.Add(foreColorStnPost)

        Return children
    End Function
    ''' <summary>
    ''' Returns the long-running background for a hostile system, one branch per render mode. Each
    ''' branch builds parallel arrays of colors and key times and hands them to the key-frame
    ''' constructor with that mode's duration and a quadratic ease-in. The Case Else branch repeats
    ''' the Status branch, so an unrecognised mode still gets the four-stage colors.
    ''' </summary>
    Private Shared Function CreateHostileBackgroundColorAnimation(renderMode As RadarRenderModes, intel As SystemIntel) As ColorAnimationUsingKeyFrames
        Select Case renderMode
            Case RadarRenderModes.Status
                ' Status mode runs through four background colors keyed .1 to .4, reached at 0:00,
                ' 2:00, 3:00 and 4:30: Red, then DarkOrange, then Yellow, then a fourth color.
                ' With QuadraticEase each segment lingers near its start color. Halfway through
                ' the 2:00-to-3:00 segment, at 2:30, the eased progress is only 0.5² = 0.25.
                Return CreateColorAnimationUsingKeyFrames(New Color() {GetResource(Of Color)("System.Hostile.Status.Background.1", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.Status.Background.2", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.Status.Background.3", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.Status.Background.4", _defaultColors)
                                                                      }, New KeyTime() {GetResource(Of KeyTime)("System.Hostile.Status.1", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.1.To.2", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.2.To.3", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.3.To.4", _defaultKeyTimes)
                                                                                       }, GetResource(Of Duration)("System.Hostile.Status.Duration", _defaultExpirationTimes), New QuadraticEase() With {.EasingMode = EasingMode.EaseIn})
            ' ShipType mode fades from the classification's From color at 0:00 to its To color at
            ' 4:30; with the defaults that is Red to LightBlue for every classification.
            Case RadarRenderModes.ShipType
                ' IIf evaluates both branches and returns Object, so resourceMod is Object and the
                ' Replace call below is resolved at run time. A classification of Unknown maps to
                ' the Default key segment. Any other classification is used with its spaces
                ' removed, so "A B" yields keys such as
                ' System.Hostile.ShipType.Background.AB.From.
                Dim resourceMod As Object = IIf(intel.ShipClassification = "Unknown", "Default", intel.ShipClassification)
                ' The third argument is used only when the classification-specific key is not an
                ' application resource; the method then reads the Default entry from the
                ' dictionary, not an application resource named with Default. For Unknown, the
                ' first key already is the Default key, so an application override under that name
                ' is honoured.
                Return CreateColorAnimationUsingKeyFrames(New Color() {GetResource(Of Color)($"System.Hostile.ShipType.Background.{resourceMod.Replace(" ", "")}.From", _defaultColors, "System.Hostile.ShipType.Background.Default.From"),
                                                                       GetResource(Of Color)($"System.Hostile.ShipType.Background.{resourceMod.Replace(" ", "")}.To", _defaultColors, "System.Hostile.ShipType.Background.Default.To")
                                                                      }, New KeyTime() {GetResource(Of KeyTime)("System.Hostile.ShipType.1", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.ShipType.1.To.2", _defaultKeyTimes)
                                                                                       }, GetResource(Of Duration)("System.Hostile.ShipType.Duration", _defaultExpirationTimes), New QuadraticEase() With {.EasingMode = EasingMode.EaseIn})
            Case RadarRenderModes.FleetSize
                ' DetermineFleetSize maps RefCount to a FleetSizes member, and interpolating the
                ' enum inserts its member name. For example, a RefCount of 12 gives Fleet and the
                ' key System.Hostile.FleetSize.Background.1.Fleet, which defaults to Purple.
                Dim determinedFleetSize = DetermineFleetSize(intel)

                ' No fallback key is given here, so every sized .1 key must exist as a resource or
                ' in the defaults; the dictionary has one each for Solo, SmallGang, Fleet and
                ' Armada. Every size fades to the shared .2 color by 4:30.
                Return CreateColorAnimationUsingKeyFrames(New Color() {GetResource(Of Color)($"System.Hostile.FleetSize.Background.1.{determinedFleetSize}", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.FleetSize.Background.2", _defaultColors)
                                                                      }, New KeyTime() {GetResource(Of KeyTime)("System.Hostile.FleetSize.1", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.FleetSize.1.To.2", _defaultKeyTimes)
                                                                                       }, GetResource(Of Duration)("System.Hostile.FleetSize.Duration", _defaultExpirationTimes), New QuadraticEase() With {.EasingMode = EasingMode.EaseIn})
            Case Else
                Return CreateColorAnimationUsingKeyFrames(New Color() {GetResource(Of Color)("System.Hostile.Status.Background.1", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.Status.Background.2", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.Status.Background.3", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.Status.Background.4", _defaultColors)
                                                                      }, New KeyTime() {GetResource(Of KeyTime)("System.Hostile.Status.1", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.1.To.2", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.2.To.3", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.3.To.4", _defaultKeyTimes)
                                                                                       }, GetResource(Of Duration)("System.Hostile.Status.Duration", _defaultExpirationTimes), New QuadraticEase() With {.EasingMode = EasingMode.EaseIn})
        End Select
    End Function

    ''' <summary>
    ''' Builds the short attention blink that plays over the slow background, one branch per render
    ''' mode; the Case Else branch repeats the Status choice. All branches use the 500 ms
    ''' half-period and 30 repeats from the defaults unless application resources replace them.
    ''' </summary>
    Private Shared Function CreateHostileBackgroundBlinkColorAnimation(renderMode As RadarRenderModes, intel As SystemIntel) As ColorAnimation
        Select Case renderMode
            Case RadarRenderModes.Status
                Return CreateBlinkColorAnimation(GetResource(Of Color)("System.Hostile.Status.Background.Blink.From", _defaultColors),
                                          GetResource(Of Color)("System.Hostile.Status.Background.Blink.To", _defaultColors),
                                          GetResource(Of Duration)("System.Hostile.Status.Duration.Blink", _defaultExpirationTimes),
                                          GetResource(Of RepeatBehavior)("System.Hostile.Status.Blink.Count", _defaultRepeatBehaviors))
            Case RadarRenderModes.ShipType
                Dim resourceMod As Object = IIf(intel.ShipClassification = "Unknown", "Default", intel.ShipClassification)
                ' As for the slow background, the classification-specific keys fall back to the
                ' Default blink colors from the dictionary when no application resource matches
                ' them.
                Return CreateBlinkColorAnimation(GetResource(Of Color)($"System.Hostile.ShipType.Background.Blink.{resourceMod.Replace(" ", "")}.From", _defaultColors, "System.Hostile.ShipType.Background.Blink.Default.From"),
                                          GetResource(Of Color)($"System.Hostile.ShipType.Background.Blink.{resourceMod.Replace(" ", "")}.To", _defaultColors, "System.Hostile.ShipType.Background.Blink.Default.To"),
                                          GetResource(Of Duration)("System.Hostile.ShipType.Duration.Blink", _defaultExpirationTimes),
                                          GetResource(Of RepeatBehavior)("System.Hostile.ShipType.Blink.Count", _defaultRepeatBehaviors))
            Case RadarRenderModes.FleetSize
                Dim determinedFleetSize = DetermineFleetSize(intel)

                ' Only the starting color depends on fleet size. The color it blinks toward is
                ' shared by all sizes, so it reads a fixed key without the size segment.
                Return CreateBlinkColorAnimation(GetResource(Of Color)($"System.Hostile.FleetSize.Background.Blink.{determinedFleetSize}.From", _defaultColors),
                                          GetResource(Of Color)("System.Hostile.FleetSize.Background.Blink.To", _defaultColors),
                                          GetResource(Of Duration)("System.Hostile.FleetSize.Duration.Blink", _defaultExpirationTimes),
                                          GetResource(Of RepeatBehavior)("System.Hostile.FleetSize.Blink.Count", _defaultRepeatBehaviors))
            Case Else
                Return CreateBlinkColorAnimation(GetResource(Of Color)("System.Hostile.Status.Background.Blink.From", _defaultColors),
                                          GetResource(Of Color)("System.Hostile.Status.Background.Blink.To", _defaultColors),
                                          GetResource(Of Duration)("System.Hostile.Status.Duration.Blink", _defaultExpirationTimes),
                                          GetResource(Of RepeatBehavior)("System.Hostile.Status.Blink.Count", _defaultRepeatBehaviors))
        End Select
    End Function

    ''' <summary>
    ''' Builds the key-frame foreground for one text part named by renderTarget, which becomes a
    ''' segment of the color keys. Every branch uses PowerEase with Power 20. This holds each
    ''' segment's start color for most of the segment and then switches quickly, near the segment's
    ''' end with EaseIn or around its middle with EaseInOut.
    ''' </summary>
    Private Shared Function CreateHostileForegroundColorAnimation(renderMode As RadarRenderModes, renderTarget As String, intel As SystemIntel) As ColorAnimationUsingKeyFrames
        Select Case renderMode
            Case RadarRenderModes.Status
                ' Worked example for EaseIn with Power 20 in the 2:00-to-3:00 segment. At 2:30 the
                ' progress is 0.5^20, about 0.000001, and at 2:54 (90 percent) it is 0.9^20, about
                ' 0.12, so the text color changes in the last seconds before each key time.
                Return CreateColorAnimationUsingKeyFrames(New Color() {GetResource(Of Color)($"System.Hostile.Status.Foreground.{renderTarget}.1", _defaultColors),
                                                                       GetResource(Of Color)($"System.Hostile.Status.Foreground.{renderTarget}.2", _defaultColors),
                                                                       GetResource(Of Color)($"System.Hostile.Status.Foreground.{renderTarget}.3", _defaultColors),
                                                                       GetResource(Of Color)($"System.Hostile.Status.Foreground.{renderTarget}.4", _defaultColors)
                                                                      }, New KeyTime() {GetResource(Of KeyTime)("System.Hostile.Status.1", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.1.To.2", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.2.To.3", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.3.To.4", _defaultKeyTimes)
                                                                                       }, GetResource(Of Duration)("System.Hostile.Status.Duration", _defaultExpirationTimes), New PowerEase() With {.Power = 20, .EasingMode = EasingMode.EaseIn})
            Case RadarRenderModes.ShipType
                Dim resourceMod As Object = IIf(intel.ShipClassification = "Unknown", "Default", intel.ShipClassification)
                ' ShipType foreground reads the FleetSize key times and FleetSize duration rather
                ' than the ShipType ones. Both sets hold 0:00, 4:30 and 4.5 minutes, but
                ' overriding only the ShipType resources does not move this animation. With
                ' EaseInOut at Power 20 the change clusters around 2:15, the middle of the single
                ' segment: at 40 percent the progress is 0.5 × 0.8^20, about 0.006, and at 50
                ' percent it is 0.5.
                Return CreateColorAnimationUsingKeyFrames(New Color() {GetResource(Of Color)($"System.Hostile.ShipType.Foreground.{renderTarget}.{resourceMod.Replace(" ", "")}.From", _defaultColors, $"System.Hostile.ShipType.Foreground.{renderTarget}.Default.From"),
                                                                       GetResource(Of Color)($"System.Hostile.ShipType.Foreground.{renderTarget}.{resourceMod.Replace(" ", "")}.To", _defaultColors, $"System.Hostile.ShipType.Foreground.{renderTarget}.Default.To")
                                                                      }, New KeyTime() {GetResource(Of KeyTime)("System.Hostile.FleetSize.1", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.FleetSize.1.To.2", _defaultKeyTimes)
                                                                                       }, GetResource(Of Duration)("System.Hostile.FleetSize.Duration", _defaultExpirationTimes), New PowerEase() With {.Power = 20, .EasingMode = EasingMode.EaseInOut})
            ' FleetSize foreground uses the size-specific .1 color at 0:00 and the common .2 color
            ' at 4:30. With the defaults, Solo starts with a different text color from the other
            ' three sizes, which share one.
            Case RadarRenderModes.FleetSize
                Dim determinedFleetSize = DetermineFleetSize(intel)

                Return CreateColorAnimationUsingKeyFrames(New Color() {GetResource(Of Color)($"System.Hostile.FleetSize.Foreground.{renderTarget}.1.{determinedFleetSize}", _defaultColors),
                                                                       GetResource(Of Color)($"System.Hostile.FleetSize.Foreground.{renderTarget}.2", _defaultColors)
                                                                      }, New KeyTime() {GetResource(Of KeyTime)("System.Hostile.FleetSize.1", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.FleetSize.1.To.2", _defaultKeyTimes)
                                                                                       }, GetResource(Of Duration)("System.Hostile.FleetSize.Duration", _defaultExpirationTimes), New PowerEase() With {.Power = 20, .EasingMode = EasingMode.EaseInOut})
            Case Else
                ' For an unrecognised mode the SystemName colors are used whatever renderTarget
                ' was asked for, so all three text parts animate alike.
                Return CreateColorAnimationUsingKeyFrames(New Color() {GetResource(Of Color)("System.Hostile.Status.Foreground.SystemName.1", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.Status.Foreground.SystemName.2", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.Status.Foreground.SystemName.3", _defaultColors),
                                                                       GetResource(Of Color)("System.Hostile.Status.Foreground.SystemName.4", _defaultColors)
                                                                      }, New KeyTime() {GetResource(Of KeyTime)("System.Hostile.Status.1", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.1.To.2", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.2.To.3", _defaultKeyTimes),
                                                                                        GetResource(Of KeyTime)("System.Hostile.Status.3.To.4", _defaultKeyTimes)
                                                                                       }, GetResource(Of Duration)("System.Hostile.Status.Duration", _defaultExpirationTimes), New PowerEase() With {.Power = 20, .EasingMode = EasingMode.EaseIn})
        End Select
    End Function


    ''' <summary>
    ''' Builds four timelines for a system with recent activity: the border background and the three
    ''' text foregrounds, each a plain From/To fade with no blink. Targets are attached exactly as
    ''' in the hostile builder, so the same four named elements are required.
    ''' </summary>
    Private Shared Function CreateRecentActivityStoryboardChildren(renderMode As RadarRenderModes) As List(Of Timeline)
        Dim children As New List(Of Timeline)
        'Recently unoccupied background
        Dim backgroundAnimation = CreateRecentActivityBackgroundColorAnimation(renderMode)
        Storyboard.SetTargetName(backgroundAnimation, "PART_SystemBorder")
        Storyboard.SetTargetProperty(backgroundAnimation, New PropertyPath("(Border.Background).(SolidColorBrush.Color)"))
        children.Add(backgroundAnimation)

        Dim foreColorSnPrior = CreateRecentActivityForegroundColorAnimation(renderMode, "SystemName")
        Storyboard.SetTargetName(foreColorSnPrior, "PART_SystemName")
        Storyboard.SetTargetProperty(foreColorSnPrior, New PropertyPath("(TextBlock.Foreground).(SolidColorBrush.Color)"))
        children.Add(foreColorSnPrior)

        Dim foreColorRnPrior = CreateRecentActivityForegroundColorAnimation(renderMode, "RegionName")
        Storyboard.SetTargetName(foreColorRnPrior, "PART_RegionName")
        Storyboard.SetTargetProperty(foreColorRnPrior, New PropertyPath("(TextBlock.Foreground).(SolidColorBrush.Color)"))
        children.Add(foreColorRnPrior)

        Dim foreColorStnPrior = CreateRecentActivityForegroundColorAnimation(renderMode, "Statistics")
        Storyboard.SetTargetName(foreColorStnPrior, "PART_Statistics")
        Storyboard.SetTargetProperty(foreColorStnPrior, New PropertyPath("(TextBlock.Foreground).(SolidColorBrush.Color)"))
        children.Add(foreColorStnPrior)

        Return children
    End Function
    ''' <summary>
    ''' The recent activty background defaults to the color applied to the back => a smooth color transition indicates time to expiration
    ''' </summary>
    Private Shared Function CreateRecentActivityBackgroundColorAnimation(renderMode As RadarRenderModes) As ColorAnimation
        ' Plain From/To fade over the mode's 7-minute RecentActivity duration with a Power 10
        ' ease-in, and the color barely moves for most of that time. At 3.5 minutes the progress
        ' is 0.5^10, about 0.001, and at 6 minutes it is about 0.21, so most of the change happens
        ' in the last minute. Afterwards the default HoldEnd fill keeps the To color.
        Select Case renderMode
            Case RadarRenderModes.Status
                Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.Status.Background.From", _defaultColors),
                                            GetResource(Of Color)("System.RecentActivity.Status.Background.To", _defaultColors),
                                            GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                            New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 10}
                                           )
            Case RadarRenderModes.ShipType
                Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.ShipType.Background.From", _defaultColors),
                                            GetResource(Of Color)("System.RecentActivity.ShipType.Background.To", _defaultColors),
                                            GetResource(Of Duration)("System.RecentActivity.ShipType.Duration", _defaultExpirationTimes),
                                            New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 10}
                                           )
            Case RadarRenderModes.FleetSize
                Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.FleetSize.Background.From", _defaultColors),
                                            GetResource(Of Color)("System.RecentActivity.FleetSize.Background.To", _defaultColors),
                                            GetResource(Of Duration)("System.RecentActivity.FleetSize.Duration", _defaultExpirationTimes),
                                            New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 10}
                                           )
            ' An unrecognised mode gets the Status colors and duration.
            Case Else
                Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.Status.Background.From", _defaultColors),
                                            GetResource(Of Color)("System.RecentActivity.Status.Background.To", _defaultColors),
                                            GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                            New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 10}
                                           )
        End Select
    End Function

    ''' <summary>
    ''' Picks the foreground fade for one text part, first by render mode and then by renderTarget.
    ''' Every returning branch uses the 7-minute RecentActivity Status duration, including the
    ''' ShipType and FleetSize branches, so their own duration resources have no effect here. Any
    ''' combination that does not return inside the nested Select falls through to the final Return
    ''' below.
    ''' </summary>
    Private Shared Function CreateRecentActivityForegroundColorAnimation(renderMode As RadarRenderModes, renderTarget As String) As ColorAnimation
        Select Case renderMode
            Case RadarRenderModes.Status
                Select Case renderTarget
                    Case "SystemName"
                        ' Power 20 with EaseIn over 7 minutes keeps the start color until close to
                        ' the end. At 6 minutes, about 86 percent of the way, the progress is
                        ' 0.857^20, about 0.05, so the text changes later than the Power 10
                        ' background.
                        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.Status.Foreground.SystemName.From", _defaultColors),
                                                    GetResource(Of Color)("System.RecentActivity.Status.Foreground.SystemName.To", _defaultColors),
                                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                                   )
                    Case "RegionName"
                        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.Status.Foreground.RegionName.From", _defaultColors),
                                                    GetResource(Of Color)("System.RecentActivity.Status.Foreground.RegionName.To", _defaultColors),
                                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                                   )
                    Case "Statistics"
                        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.Status.Foreground.Statistics.From", _defaultColors),
                                                    GetResource(Of Color)("System.RecentActivity.Status.Foreground.Statistics.To", _defaultColors),
                                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                                   )
                    Case "Sovereignty"

                End Select
            Case RadarRenderModes.ShipType
                Select Case renderTarget
                    Case "SystemName"
                        ' ShipType text fades read the Status duration key; the ShipType duration
                        ' key is used only by the background fade.
                        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.ShipType.Foreground.SystemName.From", _defaultColors),
                                                    GetResource(Of Color)("System.RecentActivity.ShipType.Foreground.SystemName.To", _defaultColors),
                                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                                   )
                    Case "RegionName"
                        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.ShipType.Foreground.RegionName.From", _defaultColors),
                                                    GetResource(Of Color)("System.RecentActivity.ShipType.Foreground.RegionName.To", _defaultColors),
                                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                                   )
                    Case "Statistics"
                        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.ShipType.Foreground.Statistics.From", _defaultColors),
                                                    GetResource(Of Color)("System.RecentActivity.ShipType.Foreground.Statistics.To", _defaultColors),
                                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                                   )
                    Case "Sovereignty"

                End Select
            Case RadarRenderModes.FleetSize
                Select Case renderTarget
                    Case "SystemName"
                        ' FleetSize follows the same pattern: its own color keys, but the Status
                        ' duration key.
                        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.FleetSize.Foreground.SystemName.From", _defaultColors),
                                                    GetResource(Of Color)("System.RecentActivity.FleetSize.Foreground.SystemName.To", _defaultColors),
                                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                                   )
                    Case "RegionName"
                        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.FleetSize.Foreground.RegionName.From", _defaultColors),
                                                    GetResource(Of Color)("System.RecentActivity.FleetSize.Foreground.RegionName.To", _defaultColors),
                                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                                   )
                    Case "Statistics"
                        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.FleetSize.Foreground.Statistics.From", _defaultColors),
                                                    GetResource(Of Color)("System.RecentActivity.FleetSize.Foreground.Statistics.To", _defaultColors),
                                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                                   )
                    Case "Sovereignty"

                End Select
        End Select
        ' Fallback for any mode or target without a returning branch. It returns the
        ' RecentActivity Status background colors with the stronger Power 20 ease, not a
        ' foreground color pair, so a new target name needs its own Case to use foreground keys.
        Return CreateColorAnimation(GetResource(Of Color)("System.RecentActivity.Status.Background.From", _defaultColors),
                                    GetResource(Of Color)("System.RecentActivity.Status.Background.To", _defaultColors),
                                    GetResource(Of Duration)("System.RecentActivity.Status.Duration", _defaultExpirationTimes),
                                    New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                   )
    End Function

    ''' <summary>
    ''' Builds the border-brush fade for a status request: a 45-second From/To fade per render mode,
    ''' with Case Else matching Status. With the Power 20 ease-in the color stays near From for
    ''' almost all of that time. At 40 seconds the progress is 0.889^20, about 0.095, so the visible
    ''' change comes in the last few seconds, after which HoldEnd keeps the To color.
    ''' </summary>
    Private Shared Function CreateTacticalSystemStatusRequestColorAnimation(renderMode As RadarRenderModes) As ColorAnimation
        Select Case renderMode
            Case RadarRenderModes.Status
                Return CreateColorAnimation(GetResource(Of Color)("System.StatusRequest.Status.From", _defaultColors),
                                            GetResource(Of Color)("System.StatusRequest.Status.To", _defaultColors),
                                            GetResource(Of Duration)("System.StatusRequest.Status.Duration", _defaultExpirationTimes),
                                            New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                           )
            Case RadarRenderModes.ShipType
                Return CreateColorAnimation(GetResource(Of Color)("System.StatusRequest.ShipType.From", _defaultColors),
                                            GetResource(Of Color)("System.StatusRequest.ShipType.To", _defaultColors),
                                            GetResource(Of Duration)("System.StatusRequest.ShipType.Duration", _defaultExpirationTimes),
                                            New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                           )
            Case RadarRenderModes.FleetSize
                Return CreateColorAnimation(GetResource(Of Color)("System.StatusRequest.FleetSize.From", _defaultColors),
                                            GetResource(Of Color)("System.StatusRequest.FleetSize.To", _defaultColors),
                                            GetResource(Of Duration)("System.StatusRequest.FleetSize.Duration", _defaultExpirationTimes),
                                            New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                           )
            Case Else
                Return CreateColorAnimation(GetResource(Of Color)("System.StatusRequest.Status.From", _defaultColors),
                                            GetResource(Of Color)("System.StatusRequest.Status.To", _defaultColors),
                                            GetResource(Of Duration)("System.StatusRequest.Status.Duration", _defaultExpirationTimes),
                                            New PowerEase() With {.EasingMode = EasingMode.EaseIn, .Power = 20}
                                           )
        End Select
    End Function

    ''' <summary>
    ''' Shared constructor for single-step fades. FillBehavior is left at its default HoldEnd, so
    ''' the To color remains after the duration ends until the storyboard is stopped or removed.
    ''' </summary>
    Private Shared Function CreateColorAnimation(fromColor As Color, toColor As Color, animationDuration As Duration, ease As IEasingFunction) As ColorAnimation
        Return New ColorAnimation() With {
            .From = fromColor,
            .[To] = toColor,
            .Duration = animationDuration,
            .EasingFunction = ease
        }
    End Function

    ''' <summary>
    ''' Constructor for the blink. AutoReverse plays From to To and back within each iteration, so
    ''' each iteration lasts twice animationDuration, and RepeatBehavior counts those doubled
    ''' iterations. FillBehavior.Stop drops the blink's influence when it finishes, so the property
    ''' is not held at the blink's final color.
    ''' </summary>
    Private Shared Function CreateBlinkColorAnimation(fromColor As Color, toColor As Color, animationDuration As Duration, repeat As RepeatBehavior) As ColorAnimation
        Return New ColorAnimation() With {
            .From = fromColor,
            .[To] = toColor,
            .Duration = animationDuration,
            .RepeatBehavior = repeat,
            .FillBehavior = FillBehavior.Stop,
            .AutoReverse = True
        }
    End Function

    ''' <summary>
    ''' Pairs frameColors(i) with timings(i) into EasingColorKeyFrames. The arrays are parallel, so
    ''' color n is reached at key time n, and both arrays must be ordered to match. One ease
    ''' instance is shared by every frame and shapes the interpolation into each frame from the one
    ''' before it.
    ''' </summary>
    Private Shared Function CreateColorAnimationUsingKeyFrames(frameColors As Color(),
                                                               timings As KeyTime(),
                                                               animationDuration As Duration,
                                                               ease As IEasingFunction) As ColorAnimationUsingKeyFrames
        ' Mismatched lengths are rejected with ArgumentException before any frame is built; two
        ' empty arrays pass and give an animation with no key frames.
        If frameColors.Count <> timings.Count Then Throw New ArgumentException($"KeyFrame mismatch: {frameColors.Count} colors trying to match {timings.Count} key times.")

        ' The overall Duration is set explicitly rather than taken from the last key time; with
        ' the Hostile defaults the two are equal at 4:30.
        Dim animation As New ColorAnimationUsingKeyFrames With {.Duration = animationDuration}
        For i = 0 To frameColors.Count - 1
            animation.KeyFrames.Add(New EasingColorKeyFrame(frameColors(i), timings(i), ease))
        Next
        Return animation
    End Function

    ''' <summary>
    ''' Classifies intel.RefCount into a FleetSizes member using four lower bounds, each of which an
    ''' application resource may override. The ranges are half-open: a count belongs to a size when
    ''' it is at least that size's bound and below the next one.
    ''' </summary>
    Private Shared Function DetermineFleetSize(intel As SystemIntel) As FleetSizes
        Dim mapping As FleetSizes
        ' Each bound goes through GetResource with no fallback name, so an application resource
        ' keyed Solo, SmallGang, Fleet or Armada replaces the default and is cast to UInteger.
        Dim soloLowerBound = GetResource(Of UInteger)("Solo", _defaultFleetSizeLowerBounds)
        Dim smallGangLowerBound = GetResource(Of UInteger)("SmallGang", _defaultFleetSizeLowerBounds)
        Dim fleetLowerBound = GetResource(Of UInteger)("Fleet", _defaultFleetSizeLowerBounds)
        Dim armadaLowerBound = GetResource(Of UInteger)("Armada", _defaultFleetSizeLowerBounds)
        ' AndAlso binds tighter than OrElse, so this reads RefCount = 0 OrElse (RefCount >= solo
        ' AndAlso RefCount < smallGang). A count of zero is therefore Solo even if the Solo bound
        ' is overridden above zero. With the defaults, RefCount 2 gives Solo and 3 gives
        ' SmallGang.
        If intel.RefCount = 0 OrElse intel.RefCount >= soloLowerBound AndAlso intel.RefCount < smallGangLowerBound Then
            mapping = FleetSizes.Solo
        ElseIf intel.RefCount >= smallGangLowerBound AndAlso intel.RefCount < fleetLowerBound Then
            mapping = FleetSizes.SmallGang
        ElseIf intel.RefCount >= fleetLowerBound AndAlso intel.RefCount < armadaLowerBound Then
            mapping = FleetSizes.Fleet
        ElseIf intel.RefCount >= armadaLowerBound Then
            ' Armada has no upper bound, so 40 and every larger count land here.
            mapping = FleetSizes.Armada
        Else
            'just in case
            mapping = FleetSizes.Solo
        End If
        ' Every path assigns mapping. A count that falls below an overridden Solo bound, for
        ' example 1 when Solo starts at 2, or into a gap left by overridden bounds out of order,
        ' ends as Solo through the final Else.
        Return mapping
    End Function
#End Region

#Region "Utility Functions"
    ''' <summary>
    ''' Looks up a typed value by key, preferring application resources over the defaults passed in.
    ''' The order is: the application resource named name; otherwise, with no defaultName, the
    ''' dictionary entry for name; otherwise the dictionary entry for defaultName. defaultName is
    ''' never looked up as an application resource. A found resource is cast to T, so an override
    ''' must already be of the requested type, such as a Color rather than a brush. A key missing
    ''' from the dictionary on the chosen path raises KeyNotFoundException.
    ''' </summary>
    Private Shared Function GetResource(Of T)(name As String, defaultDictionary As Dictionary(Of String, T), Optional defaultName As String = Nothing) As T
        'try to find the requested resource in the mod or normal directory
        Dim resource = Application.Current.TryFindResource(name)
        'if not available and not defaultName is given fall back the requested name
        'if not available and defaultName is given fall to the defaultName
        If resource IsNot Nothing Then Return CType(resource, T)
        ' IsNullOrWhiteSpace treats Nothing, an empty string and blanks alike, as if no fallback
        ' name had been given.
        If String.IsNullOrWhiteSpace(defaultName) Then
            Return defaultDictionary.Item(name)
        Else
            ' Reached only with a fallback name. The dictionary is not searched for name on this
            ' path, so a default entry stored under the specific key would be ignored.
            Return defaultDictionary.Item(defaultName)
        End If
    End Function
#End Region
End Class
End Namespace
