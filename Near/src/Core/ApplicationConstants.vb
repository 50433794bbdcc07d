' Builds the WPF color storyboards that fade radar system shapes as intel ages, and also holds
' shared timing values and a few string helpers. GetAnimation picks an animation by system state,
' then a dispatcher picks a Status, FleetSize or ShipType builder by render mode. Each builder
' reads its colors, key times and duration from application resources and falls back to the
' private dictionaries below when a resource is missing. Durations come from GetExpirationTime in
' whole seconds, and the default key times are set to fit inside them. For example, the hostile
' fade lasts 270 seconds and its last key frame sits at 4:30. DetermineFleetSize sorts an intel's
' RefCount into a size bucket, and the FleetSize builders use that bucket to choose a start color.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Markup
Imports Essence.Core
Imports Near.Core.Entities.Enums
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.RadarComponents

Namespace Core
''' <summary>
''' Every member is Shared, so all callers see the same values, the same fallback tables and the
''' same DataCore reference, and any value a caller changes stays changed for the rest of the
''' process.
''' </summary>
Public Class ApplicationConstants
    ''' <summary>
    ''' These intel time frames and the audio values below are plain mutable fields. No code in this
    ''' class reads them or enforces a unit or range on them.
    ''' </summary>
    Public Shared IntelOnSupplierTimeFrame As UInt32 = 60
    Public Shared IntelAnswerOnStatusRequestTimeFrame As UInt32 = 30
    Public Shared IntelMessageDuplicateTimeFrame As UInt32 = 30

    Public Shared AudioRadii As UInt32 = 8
    Public Shared AudioRattingRadius As UInt32 = 100

    ''' <summary>For intel validity, a system can only have one faction change each 2 minutes.
    ''' Calculating the chains that triggered a system's validation is difficult, so it is easier
    ''' to set a cooldown on changes, so that processing does not take place too frequently</summary>
    Public Shared FactionSpawnNotificationCooldown = New TimeSpan(0, 2, 0)

    ''' <summary>
    ''' Display names for system states. States not listed here get "Unknown State" from
    ''' GetFriendlyStateName, which is a different text from the "Unknown" that SystemStates.Default
    ''' maps to.
    ''' </summary>
    Private Shared ReadOnly _FriendlyStateNameDictionary As Dictionary(Of SystemStates, String) =
            New Dictionary(Of SystemStates, String) From {
                {SystemStates.Default, "Unknown"},
                {SystemStates.Hostile, "Hostile"},
                {SystemStates.RecentActivity, "Recent Activity"},
                {SystemStates.Clear, "Clear"},
                {SystemStates.SystemStatus, "Status Request"}
            }

    Public Shared Property DataCore As DataCore

    ''' <summary>
    ''' Builds the result one character at a time. The first character of each space-separated piece
    ''' is upper-cased and the rest are lower-cased, using the current culture's Char.ToUpper and
    ''' Char.ToLower rules.
    ''' </summary>
    Public Shared Function ToProper(ByVal str As String) As String
        Dim tmp As String = String.Empty
        ' Splitting on a single space turns a run of spaces into empty pieces. For an empty piece
        ' the inner loop never runs, so it adds neither letters nor a separator. Example: "hello
        ' WORLD" gives "Hello", "" and "World", which join to "Hello World".
        Dim splitstr() As String = Split(str, " ")
        For i = 0 To splitstr.GetUpperBound(0)
            Dim tSplitStr As String = splitstr(i)
            For j = 0 To tSplitStr.Length - 1
                If j = 0 Then
                    tmp += Char.ToUpper(tSplitStr.Chars(j))
                Else
                    tmp += Char.ToLower(tSplitStr.Chars(j))
                End If
                ' The space is added after the last character of every piece except the final one.
                ' A trailing empty piece is still the final one, so "ab " gives "Ab " with its
                ' trailing space kept.
                If i <> splitstr.GetUpperBound(0) And j = tSplitStr.Length - 1 Then
                    tmp += " "
                End If
            Next
        Next


        Return tmp
    End Function

    'Function That Checks for the number of word Occurences.
    Public Shared Function CountWordOccurrences(ByVal text As String, ByVal pattern As String) As Integer
        Dim count, pos As Integer
        count = 0
        pos = 0
        ' Without this guard the loop would never end: IndexOf finds an empty pattern at the start
        ' index every time, and adding a length of zero never moves pos.
        If pattern = "" Then Return count
        Do
            ' The search is ordinal and case-insensitive, so "cat" matches "Cat" and "CAT".
            ' Matches are substrings rather than whole words, so "cat" is also counted once inside
            ' "concatenate".
            pos = text.IndexOf(pattern, pos, StringComparison.OrdinalIgnoreCase)
            If pos <> -1 Then
                count += 1
                ' Skipping past the whole match keeps matches from overlapping: "aaaa" with
                ' pattern "aa" counts 2, not 3. A match always fits inside the text, so pos never
                ' goes beyond text.Length.
                pos += pattern.Length
            End If
        Loop While pos <> -1
        Return count
    End Function

    ''' <summary>
    ''' Uses the current culture and the Int32 range, and throws away the parsed value. "42" gives
    ''' True; "3000000000" (overflow) and "4.5" give False.
    ''' </summary>
    Public Shared Function IsInteger(ByVal s As String) As Boolean
        Dim i As Integer
        Return Integer.TryParse(s, i)
    End Function

    '____________________Animations___________________________

    Private Shared ReadOnly _ExpirationTimesDictionary As Dictionary(Of String, UInt32) =
            New Dictionary(Of String, UInt32) _
                From {
                    {"SystemActivityExpired", 270},
                    {"SystemClearExpired", 60},
                    {"SystemStatusExpired", 30},
                    {"SystemRecentActivityExpired", 420},
                    {"SystemActivityExpiredFleetSize", 270},
                    {"SystemClearExpiredFleetSize", 60},
                    {"SystemStatusExpiredFleetSize", 30},
                    {"SystemRecentActivityExpiredFleetSize", 420},
                    {"SystemActivityExpiredShipType", 270},
                    {"SystemClearExpiredShipType", 60},
                    {"SystemStatusExpiredShipType", 30},
                    {"SystemRecentActivityExpiredShipType", 420},
                    {"PathVisualizerExpired", 60}
                }

    ''' <summary>
    ''' Fallback colors, used when the application resources have no Color under the same key. The
    ''' hex entries come back from ColorConverter.ConvertFromString as Objects and are unboxed into
    ''' Color here. Fleet and Armada both default to Yellow, so those two sizes look the same unless
    ''' resources override them.
    ''' </summary>
    Private Shared ReadOnly _DefaultColorResourceDictionary As Dictionary(Of String, Color) =
            New Dictionary(Of String, Color) _
                From {
                    {"SystemActivityHotFillColor", Colors.Red},
                    {"SystemActivityLukeWarmFillColor", Colors.DarkOrange},
                    {"SystemActivityColdFillColor", Colors.Yellow},
                    {"SystemActivityExpiredFillColor", ColorConverter.ConvertFromString("#FFABB37A")},
                    {"SystemActivityBlinkFillColor", Colors.LightGray},
                    {"SystemRecentActivityFillColor", Colors.LightSkyBlue},
                    {"SystemRecentActivityExpiredFillColor", Colors.DarkGray},
                    {"SystemStatusStrokeColor", ColorConverter.ConvertFromString("#FF42FF3E")},
                    {"SystemStatusExpiredStrokeColor", Colors.Black},
                    {"SystemActivitySoloFillColor", Colors.Red},
                    {"SystemActivitySmallGangFillColor", Colors.DarkOrange},
                    {"SystemActivityFleetFillColor", Colors.Yellow},
                    {"SystemActivityArmadaFillColor", Colors.Yellow},
                    {"SystemActivityExpiredFillColorFleetSize", ColorConverter.ConvertFromString("#FFABB37A")},
                    {"SystemActivityBlinkFillColorFleetSize", Colors.LightGray},
                    {"SystemRecentActivityFillColorFleetSize", Colors.LightSkyBlue},
                    {"SystemRecentActivityExpiredFillColorFleetSize", Colors.DarkGray},
                    {"SystemStatusStrokeColorFleetSize", ColorConverter.ConvertFromString("#FF42FF3E")},
                    {"SystemStatusExpiredStrokeColorFleetSize", Colors.Black},
                    {"SystemActivityDefaultShipFillColor", Colors.Red},
                    {"SystemActivityExpiredFillColorShipType", ColorConverter.ConvertFromString("#FFABB37A")},
                    {"SystemActivityBlinkFillColorShipType", Colors.LightGray},
                    {"SystemRecentActivityFillColorShipType", Colors.LightSkyBlue},
                    {"SystemRecentActivityExpiredFillColorShipType", Colors.DarkGray},
                    {"SystemStatusStrokeColorShipType", ColorConverter.ConvertFromString("#FF42FF3E")},
                    {"SystemStatusExpiredStrokeColorShipType", Colors.Black},
                    {"PathVisualizerColor", Colors.Transparent},
                    {"PathVisualizerColor.Visualizing", Colors.Red}
                }

    ''' <summary>
    ''' Fallback key times, measured from the start of the keyframe animation. With the default
    ''' 270-second hostile duration, the three 4:30 entries put the final key frame exactly at the
    ''' end of the animation.
    ''' </summary>
    Private Shared ReadOnly _DefaultKeyTimeResourceDictionary As Dictionary(Of String, KeyTime) =
            New Dictionary(Of String, KeyTime) From {
                {"SystemHotToLukeWarm", KeyTime.FromTimeSpan(New TimeSpan(0, 2, 0))},
                {"SystemLukeWarmToCold", KeyTime.FromTimeSpan(New TimeSpan(0, 3, 0))},
                {"SystemColdToRecentActivity", KeyTime.FromTimeSpan(New TimeSpan(0, 4, 30))},
                {"SystemActivityToRecentActivityFleetSize", KeyTime.FromTimeSpan(New TimeSpan(0, 4, 30))},
                {"SystemActivityToRecentActivityShipType", KeyTime.FromTimeSpan(New TimeSpan(0, 4, 30))}
            }

    ''' <summary>
    ''' Lowest intel.RefCount for each size, used by DetermineFleetSize. With these defaults, counts
    ''' 0 to 2 are Solo, 3 to 9 SmallGang, 10 to 39 Fleet and 40 or more Armada.
    ''' </summary>
    Private Shared ReadOnly _DefaultFleetSizesResourceDictionary As Dictionary(Of String, UInt32) = New Dictionary(Of String, UInteger) _
                From {
                    {"SoloThreshold", 0},
                    {"SmallGangThreshold", 3},
                    {"FleetThreshold", 10},
                    {"ArmadaThreshold", 40}
                }

    ''' <summary>
    ''' Requires a running WPF Application, because the builders call
    ''' Application.Current.TryFindResource without a null check. Only Hostile, RecentActivity and
    ''' SystemStatus get an animation. The Hostile animation targets the Fill color, and the status
    ''' request animation targets the Stroke color.
    ''' </summary>
    Friend Shared Function GetAnimation(ByVal component As RadarComponent, ByVal state As SystemStates,
                                               ByVal beginTime As Integer, ByVal renderMode As RadarRenderModes,
                                               ByVal intel As SystemIntel) As Storyboard
        Dim sb As New Storyboard
        ' A negative BeginTime starts the storyboard as though it had begun beginTime seconds
        ' earlier. For example, beginTime 60 opens a 270-second fade 60 seconds in. A beginTime
        ' beyond the duration opens the timeline already past its end.
        sb.BeginTime = New TimeSpan(0,0, -beginTime)

        Select Case state
            Case SystemStates.Hostile
                ' This is an exact type match, so a subclass of RadarSimpleSystem does not
                ' qualify. Any other component in the Hostile state gets back an empty, unfrozen
                ' storyboard rather than Nothing.
                If component.GetType = GetType(RadarSimpleSystem) Then
                    
                    Dim ca As ColorAnimationUsingKeyFrames =
                            CreateSimpleSystemActivityColorAnimation(renderMode, intel)
                    Storyboard.SetTargetProperty(ca, New PropertyPath("(Shape.Fill).(SolidColorBrush.Color)"))
                    sb.Children.Add(ca)

                    ' The blink is the second child and targets the same fill color as the
                    ' keyframe fade. At 500 ms auto-reversed and repeated 30 times it runs for 30
                    ' seconds. FillBehavior.Stop then removes its effect, leaving the keyframe
                    ' fade from the first child.
                    Dim cab As ColorAnimation =
                            CreateSimpleSystemActivityBlinkColorAnimation(renderMode, intel)
                    Storyboard.SetTargetProperty(cab, New PropertyPath("(Shape.Fill).(SolidColorBrush.Color)"))
                    sb.Children.Add(cab)

                    ' Freezing makes the storyboard and its children unmodifiable, so a caller
                    ' that later sets a property on them gets an exception. Each call builds new
                    ' objects, so callers never share an instance.
                    sb.Freeze()
                End If

            Case SystemStates.RecentActivity
                Dim ca As ColorAnimation = CreateRecentActivityColorAnimation(renderMode)
                Storyboard.SetTargetProperty(ca, New PropertyPath("(Shape.Fill).(SolidColorBrush.Color)"))
                sb.Children.Add(ca)
                sb.Freeze()
            Case SystemStates.SystemStatus
                Dim ca As ColorAnimation = CreateSystemStatusColorAnimation(renderMode)
                Storyboard.SetTargetProperty(ca, New PropertyPath("(Shape.Stroke).(SolidColorBrush.Color)"))
                sb.Children.Add(ca)
                sb.Freeze()
            ' Clear, Default and any other state get no animation, so callers must handle a
            ' Nothing result.
            Case Else
                sb = Nothing
                Return Nothing
        End Select

        Return sb
    End Function

    ''' <summary>
    ''' Has the same negative-begin layout as GetAnimation, but with a single child that animates
    ''' the shape's Stroke color instead of its Fill.
    ''' </summary>
    Friend Shared Function GetPathVisualizationAnimation(ByVal beginTime As Integer)
        Dim sb As New Storyboard
        sb.BeginTime = New TimeSpan(0, 0, -beginTime)
        Dim ca As ColorAnimation = CreatePathVisualizationAnimation()

        Storyboard.SetTargetProperty(ca, New PropertyPath("(Shape.Stroke).(SolidColorBrush.Color)"))

        sb.Children.Add(ca)
        sb.Freeze()
        Return sb
    End Function

    ''' <summary>Returns the expiration time for an object type / expiration type / ship type combination. If 
    ''' renderMode = RadarRenderModes.Status returns the Status expiration time (standard case),
    ''' and otherwise returns either the fleetsize or shiptype expiration time. If Expiration type 
    ''' is hostile, it only returns the hostile expiration time and never recent activity.
    ''' </summary>
    Friend Shared Function GetExpirationTime(ByVal expiration As ExpirationTimes,
                                             ByVal renderMode As RadarRenderModes) As UInt32
        ' Returns zero when there is no WPF application to search for resources, or when the
        ' render mode is None. A builder given zero gets a zero-length duration, so its animation
        ' finishes at once.
        If Application.Current Is Nothing OrElse
                renderMode = RadarRenderModes.None Then
            Return 0
        End If
        ' Each case looks up a resource whose key combines the expiration kind and the render
        ' mode, reads it as a Duration and converts it to whole seconds. If there is no such
        ' resource, it uses the dictionary entry under the same key. Example: Hostile with
        ' FleetSize and no "SystemActivityExpiredFleetSize" resource gives 270, while a resource
        ' of 0:05:00 gives 300.
        Select Case expiration
            Case ExpirationTimes.Hostile
                Select Case renderMode
                    Case RadarRenderModes.Status
                        Dim time = Application.Current.TryFindResource("SystemActivityExpired")
                        If Not time Is Nothing Then
                            ' The resource must be a Duration that holds a TimeSpan. Any other
                            ' type fails the CType, and Automatic or Forever throw when TimeSpan
                            ' is read.
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemActivityExpired")
                        End If
                    Case RadarRenderModes.FleetSize
                        Dim time = Application.Current.TryFindResource("SystemActivityExpiredFleetSize")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemActivityExpiredFleetSize")
                        End If
                    Case RadarRenderModes.ShipType
                        Dim time = Application.Current.TryFindResource("SystemActivityExpiredShipType")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemActivityExpiredShipType")
                        End If
                    Case Else
                        Return 0
                End Select
            Case ExpirationTimes.RecentActivity
                Select Case renderMode
                    Case RadarRenderModes.Status
                        Dim time = Application.Current.TryFindResource("SystemRecentActivityExpired")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemRecentActivityExpired")
                        End If
                    Case RadarRenderModes.FleetSize
                        Dim time = Application.Current.TryFindResource("SystemRecentActivityExpiredFleetSize")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemRecentActivityExpiredFleetSize")
                        End If
                    Case RadarRenderModes.ShipType
                        Dim time = Application.Current.TryFindResource("SystemRecentActivityExpiredShipType")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemRecentActivityExpiredShipType")
                        End If
                    Case Else
                        Return 0
                End Select
            Case ExpirationTimes.SystemClear
                Select Case renderMode
                    Case RadarRenderModes.Status
                        Dim time = Application.Current.TryFindResource("SystemClearExpired")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemClearExpired")
                        End If
                    Case RadarRenderModes.FleetSize
                        Dim time = Application.Current.TryFindResource("SystemClearExpiredFleetSize")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemClearExpiredFleetSize")
                        End If
                    Case RadarRenderModes.ShipType
                        Dim time = Application.Current.TryFindResource("SystemClearExpiredShipType")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemClearExpiredShipType")
                        End If
                    Case Else
                        Return 0
                End Select
            Case ExpirationTimes.SystemStatus
                Select Case renderMode
                    Case RadarRenderModes.Status
                        Dim time = Application.Current.TryFindResource("SystemStatusExpired")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemStatusExpired")
                        End If

                    Case RadarRenderModes.FleetSize
                        Dim time = Application.Current.TryFindResource("SystemStatusExpiredFleetSize")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemStatusExpiredFleetSize")
                        End If

                    Case RadarRenderModes.ShipType
                        Dim time = Application.Current.TryFindResource("SystemStatusExpiredShipType")
                        If Not time Is Nothing Then
                            Return CType(time, Duration).TimeSpan.TotalSeconds
                        Else
                            Return _ExpirationTimesDictionary("SystemStatusExpiredShipType")
                        End If
                    Case Else
                        Return 0
                End Select

            Case ExpirationTimes.None
        End Select
        ' ExpirationTimes.None, and any kind not listed above, falls through to zero.
        Return 0
    End Function

    ''' <summary>
    ''' Uses the same resource-then-dictionary lookup as GetExpirationTime, with no render mode
    ''' involved. The default is 60 seconds.
    ''' </summary>
    Friend Shared Function GetPathVisualizationExpirationTime() As UInt32
        If Application.Current Is Nothing Then Return 0

        Dim time = Application.Current.TryFindResource("PathVisualizerExpired")
        If Not time Is Nothing Then
            Return CType(time, Duration).TimeSpan.TotalSeconds
        Else
            Return _ExpirationTimesDictionary("PathVisualizerExpired")
        End If
    End Function

    ''' <summary>
    ''' Checking ContainsKey before indexing avoids a KeyNotFoundException for unlisted states.
    ''' </summary>
    Friend Shared Function GetFriendlyStateName(ByVal state As SystemStates) As String
        If _FriendlyStateNameDictionary.ContainsKey(state) Then
            Return _FriendlyStateNameDictionary(state)
        Else
            Return "Unknown State"
        End If
    End Function

    ''' <summary>Creats the activity animation node for a storyboard in order
    ''' to animate an object. The animation animates between changeing system state colors</summary>
    ''' <param name="renderMode">Determines what kind of render mode for what colors are used</param>
    Private Shared Function CreateSimpleSystemActivityColorAnimation(
        ByVal renderMode As RadarRenderModes, ByVal intel As SystemIntel) As ColorAnimationUsingKeyFrames

        ' Case Else, which includes RadarRenderModes.None, builds the Status colors but still
        ' passes renderMode on. With None, GetExpirationTime returns 0 and the fade has no length.
        Select Case renderMode
            Case RadarRenderModes.Status
                Return CreateSimpleSystemActivityColorAnimationStatus(renderMode)

            Case RadarRenderModes.ShipType
                Return CreateSimpleSystemActivityColorAnimationShipType(intel, renderMode)

            Case RadarRenderModes.FleetSize
                Return CreateSimpleSystemActivityColorAnimationFleetSize(intel, renderMode)

            Case Else
                Return CreateSimpleSystemActivityColorAnimationStatus(renderMode)
        End Select
    End Function

    ''' <summary>
    ''' Same dispatch for the status request stroke. This one is Friend, so code outside
    ''' GetAnimation can get the bare ColorAnimation, with no target property set, and no storyboard
    ''' or freeze.
    ''' </summary>
    Friend Shared Function CreateSystemStatusColorAnimation(ByVal renderMode As RadarRenderModes) As ColorAnimation
        Select Case renderMode
            Case RadarRenderModes.Status
                Return CreateSystemStatusColorAnimationStatus(renderMode)

            Case RadarRenderModes.ShipType
                Return CreateSystemStatusColorAnimationShipType(renderMode)

            Case RadarRenderModes.FleetSize
                Return CreateSystemStatusColorAnimationFleetSize(renderMode)

            Case Else
                Return CreateSystemStatusColorAnimationStatus(renderMode)
        End Select
    End Function

    ''' <summary>
    ''' Picks the recent-activity fade by render mode. Unknown modes fall back to the Status
    ''' builder.
    ''' </summary>
    Private Shared Function CreateRecentActivityColorAnimation(renderMode As RadarRenderModes) As ColorAnimation
        Select Case renderMode
            Case RadarRenderModes.Status
                Return CreateRecentActivityColorAnimationStatus(renderMode)

            Case RadarRenderModes.ShipType
                Return CreateRecentActivityColorAnimationShipType(renderMode)

            Case RadarRenderModes.FleetSize
                Return CreateRecentActivityColorAnimationFleetSize(renderMode)

            Case Else
                Return CreateRecentActivityColorAnimationStatus(renderMode)
        End Select
    End Function

    ''' <summary>
    ''' Picks the blink by render mode. The Status variant ignores intel, and unknown modes fall
    ''' back to it.
    ''' </summary>
    Private Shared Function CreateSimpleSystemActivityBlinkColorAnimation(
        ByVal renderMode As RadarRenderModes, ByVal intel As SystemIntel) As ColorAnimation

        Select Case renderMode
            Case RadarRenderModes.Status
                Return CreateSimpleSystemActivityBlinkColorAnimationStatus()

            Case RadarRenderModes.ShipType
                Return CreateSimpleSystemActivityBlinkColorAnimationShipType(intel)

            Case RadarRenderModes.FleetSize
                Return CreateSimpleSystemActivityBlinkColorAnimationFleetSize(intel)

            Case Else
                Return CreateSimpleSystemActivityBlinkColorAnimationStatus()
        End Select
    End Function

    ''' <summary>Creats the activity animation node for a storyboard in order
    ''' to animate an object. The animation animates between changeing system state colors</summary>
    Private Shared Function CreateSimpleSystemActivityColorAnimationStatus(
        ByVal renderMode As RadarRenderModes) As ColorAnimationUsingKeyFrames
        ' Builds four key frames: hot at zero, then lukewarm, cold and expired. An
        ' EasingColorKeyFrame with no easing function interpolates linearly from the previous
        ' frame's color to its own. Defaults: red at 0:00, dark orange at 2:00, yellow at 3:00 and
        ' the expired color at 4:30, over 270 seconds.
        Dim ca As New ColorAnimationUsingKeyFrames
        ' If a resource makes the duration shorter than a key time, the frames after it are never
        ' reached. For example, 180 seconds ends on the cold color and never shows the expired
        ' color.
        ca.Duration = New TimeSpan(0, 0, GetExpirationTime(ExpirationTimes.Hostile, renderMode))

        Dim keyFrame1 As New EasingColorKeyFrame
        keyFrame1.KeyTime = System.Windows.Media.Animation.KeyTime.FromTimeSpan(New TimeSpan(0, 0, 0))
        ' tcolor starts as the default Color, with every channel zero. If TryFindResource finds
        ' nothing, tcolor stays equal to Nothing and the dictionary value is used. A resource set
        ' to exactly that all-channels-zero color is therefore treated as missing.
        Dim tcolor As Color = New Color
        Dim res = Application.Current.TryFindResource("SystemActivityHotFillColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityHotFillColor")
        keyFrame1.Value = tcolor
        ' Resetting tcolor before the next lookup means a missing resource leaves the default
        ' Color and triggers the fallback, rather than carrying the previous frame's color
        ' forward.
        tcolor = Nothing
        ca.KeyFrames.Add(keyFrame1)

        keyFrame1 = New EasingColorKeyFrame
        res = Application.Current.TryFindResource("SystemHotToLukeWarm")
        ' Key times use the same idiom as colors. A default KeyTime compared to Nothing counts as
        ' not found, and keyTime is reset after each use for the same reason tcolor is.
        Dim keyTime As KeyTime = New KeyTime
        If Not res Is Nothing Then
            keyTime = CType(res, KeyTime)
        End If
        If keyTime = Nothing Then keyTime = _DefaultKeyTimeResourceDictionary("SystemHotToLukeWarm")
        keyFrame1.KeyTime = keyTime
        keyTime = Nothing
        res = Application.Current.TryFindResource("SystemActivityLukeWarmFillColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityLukeWarmFillColor")
        keyFrame1.Value = tcolor
        tcolor = Nothing
        ca.KeyFrames.Add(keyFrame1)

        keyFrame1 = New EasingColorKeyFrame
        res = Application.Current.TryFindResource("SystemLukeWarmToCold")
        If Not res Is Nothing Then
            keyTime = CType(res, KeyTime)
        End If
        If keyTime = Nothing Then keyTime = _DefaultKeyTimeResourceDictionary("SystemLukeWarmToCold")
        keyFrame1.KeyTime = keyTime
        keyTime = Nothing
        res = Application.Current.TryFindResource("SystemActivityColdFillColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityColdFillColor")
        keyFrame1.Value = tcolor
        tcolor = Nothing
        ca.KeyFrames.Add(keyFrame1)

        keyFrame1 = New EasingColorKeyFrame
        res = Application.Current.TryFindResource("SystemColdToRecentActivity")
        If Not res Is Nothing Then
            keyTime = CType(res, KeyTime)
        End If
        If keyTime = Nothing Then keyTime = _DefaultKeyTimeResourceDictionary("SystemColdToRecentActivity")
        keyFrame1.KeyTime = keyTime
        res = Application.Current.TryFindResource("SystemActivityExpiredFillColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityExpiredFillColor")
        keyFrame1.Value = tcolor
        ca.KeyFrames.Add(keyFrame1)

        Return ca
    End Function

    Private Shared Function CreateRecentActivityColorAnimationStatus(
        ByVal renderMode As RadarRenderModes) As ColorAnimation
        ' Fades from the recent-activity color to its expired color over the RecentActivity time,
        ' which is 420 seconds by default.
        Dim ca As New ColorAnimation
        ca.Duration = TimeSpan.FromSeconds(GetExpirationTime(ExpirationTimes.RecentActivity, renderMode))

        Dim tcolor As New Color
        Dim res = Application.Current.TryFindResource("SystemRecentActivityFillColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemRecentActivityFillColor")
        ca.From = tcolor

        tcolor = Nothing
        res = Application.Current.TryFindResource("SystemRecentActivityExpiredFillColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemRecentActivityExpiredFillColor")
        ca.To = tcolor

        ' An EaseIn PowerEase with power 10 maps progress t to t^10, so the color stays close to
        ' From for most of the duration. At half time the progress is about 0.001, and at 90% it
        ' is about 0.35.
        Dim easeFunc As New PowerEase
        easeFunc.EasingMode = EasingMode.EaseIn
        easeFunc.Power = 10
        ca.EasingFunction = easeFunc

        Return ca
    End Function

    Private Shared Function CreateSystemStatusColorAnimationStatus(
        ByVal renderMode As RadarRenderModes) As ColorAnimation
        ' Fades the stroke from the status color to the expired stroke color (Black by default)
        ' over the SystemStatus time, 30 seconds by default, with the same late-weighted easing.
        Dim ca As New ColorAnimation
        ca.Duration = TimeSpan.FromSeconds(GetExpirationTime(ExpirationTimes.SystemStatus, renderMode))

        Dim tcolor As New Color
        Dim res = Application.Current.TryFindResource("SystemStatusStrokeColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemStatusStrokeColor")
        ca.From = tcolor

        tcolor = Nothing
        res = Application.Current.TryFindResource("SystemStatusExpiredStrokeColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemStatusExpiredStrokeColor")
        ca.To = tcolor

        Dim easeFunc As New PowerEase
        easeFunc.EasingMode = EasingMode.EaseIn
        easeFunc.Power = 10
        ca.EasingFunction = easeFunc

        Return ca
    End Function

    ''' <summary>
    ''' Uses fixed timing with no expiration lookup, and needs neither intel nor a render mode.
    ''' </summary>
    Private Shared Function CreateSimpleSystemActivityBlinkColorAnimationStatus() As ColorAnimation
        Dim ca As New ColorAnimation

        ca.Duration = TimeSpan.FromMilliseconds(500)
        ' RepeatBehavior(30) counts iterations. With AutoReverse, one iteration is 500 ms forward
        ' plus 500 ms back, so 30 iterations take 30 seconds.
        ca.RepeatBehavior = New RepeatBehavior(30)
        ca.AutoReverse = True
        ' With Stop, the animation stops supplying a value after its last iteration, instead of
        ' holding the blink color.
        ca.FillBehavior = FillBehavior.Stop

        Dim tcolor As Color = New Color
        Dim res = Application.Current.TryFindResource("SystemActivityHotFillColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityHotFillColor")
        ca.From = tcolor

        tcolor = Nothing
        res = Application.Current.TryFindResource("SystemActivityBlinkFillColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityBlinkFillColor")
        ca.To = tcolor

        Return ca
    End Function

    ''' <summary>
    ''' Fades from the "PathVisualizerColor.Visualizing" color (Red by default) to
    ''' "PathVisualizerColor" (Transparent) over the path visualizer time. Transparent has nonzero
    ''' RGB channels, so it is not equal to the default Color and is kept rather than replaced by
    ''' the fallback.
    ''' </summary>
    Private Shared Function CreatePathVisualizationAnimation() As ColorAnimation
        Dim ca As New ColorAnimation

        ca.Duration = TimeSpan.FromSeconds(GetPathVisualizationExpirationTime())

        Dim tcolor As New Color
        Dim res = Application.Current.TryFindResource("PathVisualizerColor.Visualizing")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("PathVisualizerColor.Visualizing")
        ca.From = tcolor

        tcolor = Nothing
        res = Application.Current.TryFindResource("PathVisualizerColor")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("PathVisualizerColor")
        ca.To = tcolor

        Dim easeFunc As New PowerEase
        easeFunc.EasingMode = EasingMode.EaseIn
        easeFunc.Power = 10
        ca.EasingFunction = easeFunc

        Return ca
    End Function

    Private Shared Function CreateSimpleSystemActivityColorAnimationFleetSize(
                                                                      intel As SystemIntel,
                                                                      renderMode As RadarRenderModes) As _
        ColorAnimationUsingKeyFrames
        ' Builds two key frames: the fleet-size color at zero and the expired color at the
        ' FleetSize key time (4:30 by default). The color fades linearly across the 270-second
        ' default duration.
        Dim ca As New ColorAnimationUsingKeyFrames
        ca.Duration = New TimeSpan(0, 0, GetExpirationTime(ExpirationTimes.Hostile, renderMode))

        Dim keyFrame1 As New EasingColorKeyFrame
        keyFrame1.KeyTime = System.Windows.Media.Animation.KeyTime.FromTimeSpan(New TimeSpan(0, 0, 0))

        ' Use this to select a “fleetsize” so that we can change the respective color of the radar component
        Dim state = DetermineFleetSize(intel)
        Dim tcolor As Color = New Color
        Dim res As Object
        ' Each size looks up its own key, with the same resource-then-fallback idiom. Case Else
        ' covers any FleetSizes value not listed and uses the Solo color.
        Select Case state
            Case FleetSizes.Solo
                res = Application.Current.TryFindResource("SystemActivitySoloFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivitySoloFillColor")
            Case FleetSizes.SmallGang
                res = Application.Current.TryFindResource("SystemActivitySmallGangFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivitySmallGangFillColor")
            Case FleetSizes.Fleet
                res = Application.Current.TryFindResource("SystemActivityFleetFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityFleetFillColor")
            Case FleetSizes.Armada
                res = Application.Current.TryFindResource("SystemActivityArmadaFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityArmadaFillColor")
            Case Else
                ' Default is solo
                res = Application.Current.TryFindResource("SystemActivitySoloFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivitySoloFillColor")
        End Select

        keyFrame1.Value = tcolor
        tcolor = Nothing
        ca.KeyFrames.Add(keyFrame1)

        keyFrame1 = New EasingColorKeyFrame

        ' keyTime is a new local that starts as the default KeyTime, so a missing resource falls
        ' back to the dictionary.
        Dim res2 = Application.Current.TryFindResource("SystemActivityToRecentActivityFleetSize")
        Dim keyTime As KeyTime = New KeyTime
        If Not res2 Is Nothing Then
            keyTime = CType(res2, KeyTime)
        End If
        If keyTime = Nothing Then keyTime = _DefaultKeyTimeResourceDictionary("SystemActivityToRecentActivityFleetSize")
        keyFrame1.KeyTime = keyTime

        ' tcolor was reset just after the first frame, so a missing expired-color resource still
        ' reaches the dictionary fallback.
        res = Application.Current.TryFindResource("SystemActivityExpiredFillColorFleetSize")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityExpiredFillColorFleetSize")
        keyFrame1.Value = tcolor
        ca.KeyFrames.Add(keyFrame1)

        Return ca
    End Function

    Private Shared Function CreateRecentActivityColorAnimationFleetSize(renderMode As RadarRenderModes) _
        As ColorAnimation
        ' Has the same shape and easing as the Status recent-activity fade, but uses the
        ' FleetSize-suffixed keys. Their defaults match the Status ones.
        Dim ca As New ColorAnimation
        ca.Duration = TimeSpan.FromSeconds(GetExpirationTime(ExpirationTimes.RecentActivity, renderMode))

        Dim tcolor As New Color
        Dim res = Application.Current.TryFindResource("SystemRecentActivityFillColorFleetSize")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemRecentActivityFillColorFleetSize")
        ca.From = tcolor

        tcolor = Nothing
        res = Application.Current.TryFindResource("SystemRecentActivityExpiredFillColorFleetSize")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemRecentActivityExpiredFillColorFleetSize")
        ca.To = tcolor

        Dim easeFunc As New PowerEase
        easeFunc.EasingMode = EasingMode.EaseIn
        easeFunc.Power = 10
        ca.EasingFunction = easeFunc

        Return ca
    End Function

    ''' <summary>
    ''' Has the same shape and easing as the Status stroke fade, but uses the FleetSize-suffixed
    ''' keys and their matching defaults.
    ''' </summary>
    Private Shared Function CreateSystemStatusColorAnimationFleetSize(
        ByVal renderMode As RadarRenderModes) As ColorAnimation
        Dim ca As New ColorAnimation
        ca.Duration = TimeSpan.FromSeconds(GetExpirationTime(ExpirationTimes.SystemStatus, renderMode))

        Dim tcolor As New Color
        Dim res = Application.Current.TryFindResource("SystemStatusStrokeColorFleetSize")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemStatusStrokeColorFleetSize")
        ca.From = tcolor

        tcolor = Nothing
        res = Application.Current.TryFindResource("SystemStatusExpiredStrokeColorFleetSize")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemStatusExpiredStrokeColorFleetSize")
        ca.To = tcolor

        Dim easeFunc As New PowerEase
        easeFunc.EasingMode = EasingMode.EaseIn
        easeFunc.Power = 10
        ca.EasingFunction = easeFunc

        Return ca
    End Function

    ''' <summary>
    ''' Unlike the Status blink, this one starts from the fleet-size color instead of the hot color,
    ''' and flashes toward the FleetSize blink color with the same 30-second timing.
    ''' </summary>
    Private Shared Function CreateSimpleSystemActivityBlinkColorAnimationFleetSize(ByVal intel As SystemIntel) _
        As ColorAnimation
        Dim ca As New ColorAnimation

        ca.Duration = TimeSpan.FromMilliseconds(500)
        ca.RepeatBehavior = New RepeatBehavior(30)
        ca.AutoReverse = True
        ca.FillBehavior = FillBehavior.Stop

        Dim state = DetermineFleetSize(intel)
        Dim tcolor As Color = New Color
        Select Case state
            Case FleetSizes.Solo
                Dim res = Application.Current.TryFindResource("SystemActivitySoloFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivitySoloFillColor")
            Case FleetSizes.SmallGang
                Dim res = Application.Current.TryFindResource("SystemActivitySmallGangFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivitySmallGangFillColor")
            Case FleetSizes.Fleet
                Dim res = Application.Current.TryFindResource("SystemActivityFleetFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityFleetFillColor")
            Case FleetSizes.Armada
                Dim res = Application.Current.TryFindResource("SystemActivityArmadaFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityArmadaFillColor")
            Case Else
                ' Default
                Dim res = Application.Current.TryFindResource("SystemActivitySoloFillColor")
                If Not res Is Nothing Then
                    tcolor = CType(res, Color)
                End If
                If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivitySoloFillColor")
        End Select
        ca.From = tcolor
        tcolor = Nothing
        Dim res2 = Application.Current.TryFindResource("SystemActivityBlinkFillColorFleetSize")
        If Not res2 Is Nothing Then
            tcolor = CType(res2, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityBlinkFillColorFleetSize")
        ca.To = tcolor

        Return ca
    End Function

    ''' <param name="intel">The intel object to be used for calculations</param>
    Public Shared Function DetermineFleetSize(ByVal intel As SystemIntel) As FleetSizes

        ' A null intel returns Solo before any threshold is read.
        If intel Is Nothing OrElse
           _DefaultColorResourceDictionary Is Nothing Then
            Return FleetSizes.Solo
        End If

        ' Each threshold starts as its dictionary default and is replaced by an application
        ' resource under the same key, which must unbox to UInt32. The ?. operator means that
        ' without an application the defaults are used, so this method works where the builders
        ' would fail.
        Dim soloThreshold = _DefaultFleetSizesResourceDictionary("SoloThreshold")
        Dim res = Application.Current?.TryFindResource("SoloThreshold")
        If Not res Is Nothing Then
            soloThreshold = CType(res, UInt32)
        End If

        Dim smallGangThreshold = _DefaultFleetSizesResourceDictionary("SmallGangThreshold")
        res = Application.Current?.TryFindResource("SmallGangThreshold")
        If Not res Is Nothing Then
            smallGangThreshold = CType(res, UInt32)
        End If

        Dim fleetThreshold = _DefaultFleetSizesResourceDictionary("FleetThreshold")
        res = Application.Current?.TryFindResource("FleetThreshold")
        If Not res Is Nothing Then
            fleetThreshold = CType(res, UInt32)
        End If

        Dim armadaThreshold = _DefaultFleetSizesResourceDictionary("ArmadaThreshold")
        res = Application.Current?.TryFindResource("ArmadaThreshold")
        If Not res Is Nothing Then
            armadaThreshold = CType(res, UInt32)
        End If

        ' AndAlso binds tighter than OrElse, so this reads as RefCount = 0, or SoloThreshold <=
        ' RefCount < SmallGangThreshold. A RefCount of 0 is therefore Solo even if resources raise
        ' SoloThreshold. With the defaults, RefCount 5 passes 5 >= 3 and 5 < 10, giving SmallGang,
        ' and RefCount 40 gives Armada.
        If intel.RefCount = 0 OrElse
                intel.RefCount >= soloThreshold AndAlso
                intel.RefCount < smallGangThreshold Then
            Return FleetSizes.Solo
        ElseIf intel.RefCount >= smallGangThreshold AndAlso
                intel.RefCount < fleetThreshold Then
            Return FleetSizes.SmallGang
        ElseIf intel.RefCount >= fleetThreshold AndAlso
                intel.RefCount < armadaThreshold Then
            Return FleetSizes.Fleet
        ElseIf intel.RefCount >= armadaThreshold Then
            Return FleetSizes.Armada
        Else
            Return FleetSizes.Solo
        End If
    End Function

    Private Shared Function CreateSimpleSystemActivityColorAnimationShipType(
        ByVal intel As SystemIntel, ByVal renderMode As RadarRenderModes) As ColorAnimationUsingKeyFrames
        ' Uses the same two-frame layout as the FleetSize builder, but picks the start color from
        ' intel.ShipClassification.
        Dim ca As New ColorAnimationUsingKeyFrames
        ca.Duration = New TimeSpan(0, 0, GetExpirationTime(ExpirationTimes.Hostile, renderMode))

        Dim keyFrame1 As New EasingColorKeyFrame
        keyFrame1.KeyTime = System.Windows.Media.Animation.KeyTime.FromTimeSpan(New TimeSpan(0, 0, 0))

        Dim tcolor As Color = New Color
        Dim res As Object
        ' The literal classification "Unknown" goes straight to the default ship color.
        If intel.ShipClassification = "Unknown" Then
            res = Application.Current.TryFindResource("SystemActivityDefaultShipFillColor")
            If Not res Is Nothing Then
                tcolor = CType(res, Color)
            End If
            If tcolor = Nothing Then
                tcolor =
                    _DefaultColorResourceDictionary("SystemActivityDefaultShipFillColor")
            End If
        Else
            ' Any other classification has its spaces removed to form the key, so "Ab Cd" looks up
            ' "SystemActivityShipTypeFillColor_AbCd". The fallback dictionary has no entries for
            ' these keys, so a classification without a resource gets the default ship color, the
            ' same as "Unknown".
            res = Application.Current.TryFindResource(String.Format("SystemActivityShipTypeFillColor_{0}",
                                                                    intel.ShipClassification.Replace(" ", "")))
            If Not res Is Nothing Then
                tcolor = CType(res, Color)
            End If
            If tcolor = Nothing Then
                tcolor =
                    _DefaultColorResourceDictionary("SystemActivityDefaultShipFillColor")
            End If
        End If

        keyFrame1.Value = tcolor
        tcolor = Nothing
        ca.KeyFrames.Add(keyFrame1)

        ' The second frame's key time defaults to 4:30, which is the end of the 270-second default
        ' duration.
        keyFrame1 = New EasingColorKeyFrame
        Dim res2 = Application.Current.TryFindResource("SystemActivityToRecentActivityShipType")
        Dim keyTime As KeyTime = New KeyTime
        If Not res2 Is Nothing Then
            keyTime = CType(res2, KeyTime)
        End If
        If keyTime = Nothing Then keyTime = _DefaultKeyTimeResourceDictionary("SystemActivityToRecentActivityShipType")
        keyFrame1.KeyTime = keyTime

        res = Application.Current.TryFindResource("SystemActivityExpiredFillColorShipType")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityExpiredFillColorShipType")
        keyFrame1.Value = tcolor
        ca.KeyFrames.Add(keyFrame1)

        Return ca
    End Function

    ''' <summary>
    ''' Has the same shape and easing as the Status recent-activity fade, but uses the
    ''' ShipType-suffixed keys. Their defaults match the Status ones.
    ''' </summary>
    Private Shared Function CreateRecentActivityColorAnimationShipType(renderMode As RadarRenderModes) As ColorAnimation
        Dim ca As New ColorAnimation
        ca.Duration = TimeSpan.FromSeconds(GetExpirationTime(ExpirationTimes.RecentActivity, renderMode))

        Dim tcolor As New Color
        Dim res = Application.Current.TryFindResource("SystemRecentActivityFillColorShipType")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemRecentActivityFillColorShipType")
        ca.From = tcolor

        tcolor = Nothing
        res = Application.Current.TryFindResource("SystemRecentActivityExpiredFillColorShipType")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemRecentActivityExpiredFillColorShipType")
        ca.To = tcolor

        Dim easeFunc As New PowerEase
        easeFunc.EasingMode = EasingMode.EaseIn
        easeFunc.Power = 10
        ca.EasingFunction = easeFunc

        Return ca
    End Function

    ''' <summary>
    ''' Has the same shape and easing as the Status stroke fade, but uses the ShipType-suffixed keys
    ''' and their matching defaults.
    ''' </summary>
    Private Shared Function CreateSystemStatusColorAnimationShipType(
        ByVal renderMode As RadarRenderModes) As ColorAnimation
        Dim ca As New ColorAnimation
        ca.Duration = TimeSpan.FromSeconds(GetExpirationTime(ExpirationTimes.SystemStatus, renderMode))

        Dim tcolor As New Color
        Dim res = Application.Current.TryFindResource("SystemStatusStrokeColorShipType")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemStatusStrokeColorShipType")
        ca.From = tcolor

        tcolor = Nothing
        res = Application.Current.TryFindResource("SystemStatusExpiredStrokeColorShipType")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemStatusExpiredStrokeColorShipType")
        ca.To = tcolor

        Dim easeFunc As New PowerEase
        easeFunc.EasingMode = EasingMode.EaseIn
        easeFunc.Power = 10
        ca.EasingFunction = easeFunc

        Return ca
    End Function

    ''' <summary>
    ''' Starts from the same ship color the keyframe builder picks and flashes toward the ShipType
    ''' blink color, with the fixed 30-second blink timing.
    ''' </summary>
    Private Shared Function CreateSimpleSystemActivityBlinkColorAnimationShipType(
        ByVal intel As SystemIntel) As ColorAnimation
        Dim ca As New ColorAnimation

        ca.Duration = TimeSpan.FromMilliseconds(500)
        ca.RepeatBehavior = New RepeatBehavior(30)
        ca.AutoReverse = True
        ca.FillBehavior = FillBehavior.Stop

        Dim tcolor As Color = New Color
        Dim res As Object
        If intel.ShipClassification = "Unknown" Then
            res = Application.Current.TryFindResource("SystemActivityDefaultShipFillColor")
            If Not res Is Nothing Then
                tcolor = CType(res, Color)
            End If
            If tcolor = Nothing Then
                tcolor =
                    _DefaultColorResourceDictionary("SystemActivityDefaultShipFillColor")
            End If
        Else
            res = Application.Current.TryFindResource(String.Format("SystemActivityShipTypeFillColor_{0}",
                                                                    intel.ShipClassification.Replace(" ", "")))
            If Not res Is Nothing Then
                tcolor = CType(res, Color)
            End If
            If tcolor = Nothing Then
                tcolor =
                    _DefaultColorResourceDictionary("SystemActivityDefaultShipFillColor")
            End If
        End If
        ca.From = tcolor
        tcolor = Nothing
        ' tcolor was reset on the line above, so a missing ShipType blink resource falls back to
        ' the dictionary entry.
        res = Application.Current.TryFindResource("SystemActivityBlinkFillColorShipType")
        If Not res Is Nothing Then
            tcolor = CType(res, Color)
        End If
        If tcolor = Nothing Then tcolor = _DefaultColorResourceDictionary("SystemActivityBlinkFillColorShipType")
        ca.To = tcolor

        Return ca
    End Function
End Class
End Namespace
