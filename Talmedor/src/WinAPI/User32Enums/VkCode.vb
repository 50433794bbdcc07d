' Lists Windows virtual-key codes by name, typed to fit the wVk field of KeyboardInput when
' keystrokes are built for input structures.
Namespace WinAPI.User32Enums

    ''' <summary>
    ''' Short matches the 16-bit wVk field, and every value here is at most 254, so each one also
    ''' fits in a byte.
    ''' </summary>
    Public Enum VkCode As Short
        ''' <summary>
        ''' Codes below 8 are mostly mouse buttons rather than keyboard keys.
        ''' </summary>
        VkBbutton = 1
        VkRButton = 2
        VkCancel = 3
        VkMButton = 4
        VkXButton1 = 5
        VkXButton2 = 6
        VkBack = 8
        VkTab = 9
        VkClear = 12
        VkReturn = 13
        VkShift = 16
        VkControl = 17
        VkMenu = 18
        VkPause = 19
        VkCapital = 20
        ''' <summary>
        ''' Several names share one value (21, 25, 146), so converting such a value back to a name
        ''' may yield any of its aliases.
        ''' </summary>
        VkHangul = 21
        VkHangeul = 21
        VkKana = 21
        VkJunja = 23
        VkFinal = 24
        VkKanji = 25
        VkHanja = 25
        VkEscape = 27
        VkConvert = 28
        VkNonconvert = 29
        VkAccept = 30
        VkModeChange = 31
        VkSpace = 32
        VkPrior = 33
        VkNext = 34
        VkEnd = 35
        VkHome = 36
        VkLeft = 37
        VkUp = 38
        VkRight = 39
        VkDown = 40
        VkSelect = 41
        VkPrint = 42
        VkExecute = 43
        VkSnapshot = 44
        VkInsert = 45
        VkDelete = 46
        VkHelp = 47
        ''' <summary>
        ''' Digits and letters equal their uppercase ASCII codes (VkA = 65 = AscW("A")), so a
        ''' character maps straight to its key; 58 to 64 are unassigned.
        ''' </summary>
        Vk0 = 48
        Vk1 = 49
        Vk2 = 50
        Vk3 = 51
        Vk4 = 52
        Vk5 = 53
        Vk6 = 54
        Vk7 = 55
        Vk8 = 56
        Vk9 = 57
        VkA = 65
        VkB = 66
        VkC = 67
        VkD = 68
        VkE = 69
        VkF = 70
        VkG = 71
        VkH = 72
        VkI = 73
        VkJ = 74
        VkK = 75
        VkL = 76
        VkM = 77
        VkN = 78
        VkO = 79
        VkP = 80
        VkQ = 81
        VkR = 82
        VkS = 83
        VkT = 84
        VkU = 85
        VkV = 86
        VkW = 87
        VkX = 88
        VkY = 89
        VkZ = 90
        VkLWin = 91
        VkRWin = 92
        VkApps = 93
        VkSleep = 95
        ''' <summary>
        ''' Keypad digits 96 to 105 are separate codes from the top-row digits 48 to 57.
        ''' </summary>
        VkNumpad0 = 96
        VkNumpad1 = 97
        VkNumpad2 = 98
        VkNumpad3 = 99
        VkNumpad4 = 100
        VkNumpad5 = 101
        VkNumpad6 = 102
        VkNumpad7 = 103
        VkNumpad8 = 104
        VkNumpad9 = 105
        VkMultiply = 106
        VkAdd = 107
        VkSeparator = 108
        VkSubtract = 109
        VkDecimal = 110
        VkDivide = 111
        ''' <summary>
        ''' F1 to F24 run contiguously, so Fn is VkF1 + n - 1; F5 is 112 + 4 = 116.
        ''' </summary>
        VkF1 = 112
        VkF2 = 113
        VkF3 = 114
        VkF4 = 115
        VkF5 = 116
        VkF6 = 117
        VkF7 = 118
        VkF8 = 119
        VkF9 = 120
        VkF10 = 121
        VkF11 = 122
        VkF12 = 123
        VkF13 = 124
        VkF14 = 125
        VkF15 = 126
        VkF16 = 127
        VkF17 = 128
        VkF18 = 129
        VkF19 = 130
        VkF20 = 131
        VkF21 = 132
        VkF22 = 133
        VkF23 = 134
        VkF24 = 135
        VkNumlock = 144
        VkScroll = 145
        VkOemNecEqual = 146
        VkOemFjJisho = 146
        VkOemFjMasshou = 147
        VkOemFjTouroku = 148
        VkOemFjLoya = 149
        VkOemFjRoya = 150
        ''' <summary>
        ''' Side-specific Shift, Control and Menu keys (160 to 165) sit apart from the generic codes
        ''' 16 to 18.
        ''' </summary>
        VkLShift = 160
        VkRShift = 161
        VkLControl = 162
        VkRControl = 163
        VkLMenu = 164
        VkRMenu = 165
        VkBrowserBack = 166
        VkBrowserForward = 167
        VkBrowserRefresh = 168
        VkBrowserStop = 169
        VkBrowserSearch = 170
        VkBrowserFavorites = 171
        VkBrowserHome = 172
        VkVolumeMute = 173
        VkVolumeDown = 174
        VkVolumeUp = 175
        VkMediaNextTrack = 176
        VkMediaPrevTrack = 177
        VkMediaStop = 178
        VkMediaPlayPause = 179
        VkLaunchMail = 180
        VkLaunchMediaSelect = 181
        VkLaunchApp1 = 182
        VkLaunchApp2 = 183
        ''' <summary>
        ''' OEM codes depend on the keyboard layout, so the character they produce varies.
        ''' </summary>
        VkOem1 = 186
        VkOemPlus = 187
        VkOemComma = 188
        VkOemMinus = 189
        VkOemPeriod = 190
        VkOem2 = 191
        VkOem3 = 192
        VkOem4 = 219
        VkOem5 = 220
        VkOem6 = 221
        VkOem7 = 222
        VkOem8 = 223
        VkOemAx = 225
        VkOem102 = 226
        VkIcoHelp = 227
        VkIco00 = 228
        VkProcesskey = 229
        VkIcoClear = 230
        VkPacket = 231
        VkOemReset = 233
        VkOemJump = 234
        VkOemPa1 = 235
        VkOemPa2 = 236
        VkOemPa3 = 237
        VkOemWsctrl = 238
        VkOemCusel = 239
        VkOemAttn = 240
        VkOemFinish = 241
        VkOemCopy = 242
        VkOemAuto = 243
        VkOemEnlw = 244
        VkOemBacktab = 245
        VkAttn = 246
        VkCrsel = 247
        VkExsel = 248
        VkEraseEof = 249
        VkPlay = 250
        VkZoom = 251
        VkNoname = 252
        VkPa1 = 253
        VkOemClear = 254
    End Enum

End Namespace
