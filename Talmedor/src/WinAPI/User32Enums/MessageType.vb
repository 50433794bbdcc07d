Namespace WinAPI.User32Enums
    Public Enum MessageType As UInteger
        ''' <summary>
        ''' Win32 message values, stored as UInteger.
        ''' </summary>
        WmUser = &H400              'WM_USER
        WmActivate = &H6            'WM_ACTIVATE
        WmActivateapp = &H1C        'WM_ACTIVATEAPP
        WmAskcbFormatName = &H30C   'WM_ASKCBFORMATNAME
        WmCancelJournal = &H4B      'WM_CANCELJOURNAL
        WmCancelMode = &H1F         'WM_CANCELMODE
        WmChangecbChain = &H30D     'WM_CHANGECBCHAIN
        WmChar = &H102              'WM_CHAR
        WmCharToItem = &H2F         'WM_CHARTOITEM
        WmChildActivate = &H22      'WM_CHILDACTIVATE
        WmChooseFontGetLogFont = &H401  'WM_CHOOSEFONT_GETLOGFONT
        WmChooseFontSetFlags = &H466    'WM_CHOOSEFONT_SETFLAGS
        WmChooseFontSetLogFont = &H465  'WM_CHOOSEFONT_SETLOGFONT
        WmClear = &H303             'WM_CLEAR
        WmClose = &H10              'WM_CLOSE
        WmCommand = &H111           'WM_COMMAND
        WmCommNotify = &H44         'WM_COMMNOTIFY

        WmKeyDown = &H100          'WM_KEYDOWN
        ''' <summary>
        ''' Same value as WmKeyDown (&amp;H100). ToString on that value may return either name.
        ''' </summary>
        WmKeyFirst = &H100         'WM_KEYFIRST
        WmKeyLast = &H108          'WM_KEYLAST
        WmKeyUp = &H101            'WM_KEYUP
        WmQuit = &H12               'WM_QUIT

        ''' <summary>
        ''' The three right-button messages lie at &amp;H204 to &amp;H206.
        ''' </summary>
        WmRButtonDblClk = &H206    'WM_RBUTTONDBLCLK
        WmRButtonDown = &H204      'WM_RBUTTONDOWN
        WmRButtonUp = &H205        'WM_RBUTTONUP

        WM_NCLBUTTONDOWN = &HA1     'WM_NCLBUTTONDOWN

        ''' <summary>
        ''' These two are window style bits, not message numbers. Their values sit far above the
        ''' message range.
        ''' </summary>
        WsMaximizeBox = &H10000     'WS_MAXIMIZEBOX
        WsMinimizeBox = &H20000     'WS_MINIMIZEBOX
    End Enum
End Namespace
