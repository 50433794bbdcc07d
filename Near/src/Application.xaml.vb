Imports System.Globalization
Imports System.Text
Imports System.Windows.Markup
Imports Exceptionless
Imports Exceptionless.Wpf
Imports Near.Services.Core.Models.SSO
Imports Talmedor.Controls
Imports Talmedor.Display
Imports Talmedor.Util
Public Class Application
    ''' <summary>
    ''' Overriding the default Language metadata for FrameworkElement makes WPF bindings and string
    ''' formatting follow the user's current culture instead of en-US; this has to happen before any
    ''' element is created.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        FrameworkElement.LanguageProperty.OverrideMetadata(
        GetType(FrameworkElement),
        New FrameworkPropertyMetadata(XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)))

        ExceptionlessClient.Default.Configuration.ApiKey = "YOUR_EXCEPTIONLESS_API_KEY"
        ' Register wires the client into the application, and sessions are then switched off so
        ' that only individual events are sent.
        ExceptionlessClient.Default.Register(True)
        ExceptionlessClient.Default.Configuration.UseSessions(False)
        ExceptionlessClient.Default.Configuration.SessionsEnabled = False
        ' Every event the client submits passes through OnSubmitted, which shuts the app down once
        ' an error has been reported.
        AddHandler ExceptionlessClient.Default.SubmittedEvent, AddressOf OnSubmitted
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnAppDomainUnhandledException
        ' Sets a default five-second timeout for each Regex in this app domain that sets none of
        ' its own, so a runaway pattern throws RegexMatchTimeoutException instead of hanging.
        AppDomain.CurrentDomain.SetData("REGEX_DEFAULT_MATCH_TIMEOUT", TimeSpan.FromSeconds(5))
        ' Runs last, after error reporting is set up; if any arguments were passed, this process
        ' forwards them and exits.
        HandleCommandLinePiping()
    End Sub

    Private Sub OnSubmitted(sender As Object, e As EventSubmittedEventArgs)
        ' Only events of type "error" close the app; other submitted event types leave it running.
        If e.Event.Type = "error" Then
            Application.Current.Shutdown()
        End If
    End Sub

    Public Sub OnAppDomainUnhandledException(sender As Object, args As UnhandledExceptionEventArgs)
        Dim ex As Exception = CType(args.ExceptionObject, Exception)
        ' Only shows the message and stack trace; it does not mark the exception as handled.
        MessageBox.Show(ex.Message + vbCrLf + vbCrLf + ex.StackTrace)
    End Sub

    Private Sub Application_SessionEnding(sender As Object, e As SessionEndingCancelEventArgs) Handles Me.SessionEnding
        ' Lets Windows end the session and shuts the app down explicitly.
        e.Cancel = False
        Application.Current.Shutdown()
    End Sub

    Private Sub HandleCommandLinePiping()
        ' Index 0 is the executable path, so a count above one means real arguments were passed;
        ' they are sent over a named pipe and the process exits without showing any window.
        If Environment.GetCommandLineArgs().Count > 1 Then
            ' If no arguments are collected, a single space is sent.
            Dim args As String = " "
            Dim running_args As String() = Environment.GetCommandLineArgs()

            If (running_args IsNot Nothing) AndAlso (running_args.Length > 1) Then
                Dim builder As New StringBuilder()
                ' Each argument goes on its own line; for example, arguments a and b become
                ' "a\r\nb\r\n".
                For i = 1 To running_args.Length - 1
                    builder.AppendLine(running_args(i))
                Next

                args = builder.ToString()
            End If
            Dim pipeManager = New NamedPipeManager("N.E.A.R. 2")
            pipeManager.Write(args, 300)
            ' Environment.Exit ends the process immediately and skips the normal WPF shutdown.
            Environment.Exit(0)
        End If
    End Sub


End Class
