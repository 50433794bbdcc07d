' Checks what the current Windows user may do, detects duplicate running instances, switches the
' thread to another account and collects facts about the session. AccessCheck reads the access
' rules of a file, directory or registry key and matches them by account name against the user and
' the user's groups. IsDuplicateProcessRunning counts processes by name, optionally filtered by
' owner. Impersonate, UndoImpersonation and the dialog built by ShowImpersonationWindow share
' token handles, an impersonation context and controls through instance fields, so they must run
' on one instance, in that order. GetSystemInformation fills a SystemInformation step by step, and
' the language step must come before the roles step.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32
Imports Talmedor.Security.Enums
Imports Talmedor.Security.Structs
Imports Talmedor.WinAPI
Imports Talmedor.WinAPI.Advapi32Enums
Imports Talmedor.WinAPI.Kernel32Enums

Namespace Security
    ''' <summary>
    ''' Shared members need no instance. The impersonation members keep their state in instance
    ''' fields, so the instance that impersonated must also be the one that calls UndoImpersonation.
    ''' </summary>
    Public Class SecurityHelper

#Region "Public Shared Functions"

        ''' <summary>
        ''' Returns ReadAccess, WriteAccess or their sum, counting only the rights that were
        ''' requested, matched by an Allow rule for the user or a group, and not hit by a matching
        ''' Deny rule. It returns NoAccess when none qualify, NonExistence for a missing path or
        ''' key, and Unknown on any exception. registryHivePathIsIn is read only for
        ''' CheckType.Registry, where pathToCheck is a subkey path inside that hive.
        ''' </summary>
        Public Shared Function AccessCheck(
            ByVal pathToCheck As String,
            Optional ByVal checkType As CheckType = CheckType.Directory,
            Optional ByVal readAccess As Boolean = True,
            Optional ByVal writeAccess As Boolean = False,
            Optional ByVal registryHivePathIsIn As RegistryHive = RegistryHive.CurrentUser) _
            As AccessReturn
            ' Every step, including reading the token and translating names, sits inside this Try,
            ' so failures reach callers as AccessReturn.Unknown and not as exceptions.
            Try

                'region: Get a list of groups to which the current user belongs
                Dim currentUser As WindowsIdentity = WindowsIdentity.GetCurrent(TokenAccessLevels.Duplicate Or TokenAccessLevels.Impersonate Or TokenAccessLevels.Query)
                ' The token's groups are SIDs. They are translated to NTAccount names because the
                ' access rules below are also read as NTAccount names and are matched by string.
                Dim idRefs As IdentityReferenceCollection = currentUser.Groups
                Dim allGroupsToCheck = New List(Of String)
                For Each group As IdentityReference In idRefs
                    ' A group SID that cannot be translated is skipped, so rules naming it are not
                    ' matched. The user's own SID below has no such guard, and a failure there
                    ' ends as Unknown.
                    Try
                        allGroupsToCheck.Add(group.Translate(GetType(NTAccount)).ToString)
                    Catch ex As Exception
                        'continue
                    End Try
                Next
                allGroupsToCheck.Add(currentUser.User.Translate(GetType(NTAccount)).ToString)
                'endregion
                'region: Base access control auth rules on empty bools (if they'd pass the foreach-loop these will get activated)
                Dim bFoundDenyWriteAccess = False
                Dim bFoundDenyReadAccess = False
                Dim bFoundWriteAccess = False
                Dim bFoundReadAccess = False

                If checkType = CheckType.File Then
                    Dim currentFileToCheck = New FileInfo(pathToCheck)
                    Try
                        ' FileInfo on a missing path reports its attributes as -1 instead of
                        ' throwing, so this test returns NonExistence before any ACL is read.
                        If currentFileToCheck.Attributes = -1 Then
                            Return AccessReturn.NonExistence 'anti-crash check
                        End If
                        If currentFileToCheck.Attributes.HasFlag(FileAttributes.Directory) Then
                            ' A directory passed as File is rechecked through the Directory
                            ' branch, and that branch does the reverse. Because the path exists at
                            ' this point and either is or is not a directory, the calls cannot
                            ' bounce back and forth. The hive argument is omitted because only the
                            ' Registry branch reads it.
                            Return AccessCheck(pathToCheck, CheckType.Directory, readAccess, writeAccess)
                        End If
                    Catch ex As UnauthorizedAccessException
                        Return AccessReturn.NoAccess
                    End Try
                    ' The rules include explicit and inherited entries, with identities returned
                    ' as NTAccount names.
                    Dim acl = currentFileToCheck.
                        GetAccessControl(AccessControlSections.Access Or AccessControlSections.Owner Or AccessControlSections.Group).
                        GetAccessRules(True, True, GetType(NTAccount))
                    For Each fsRule As FileSystemAccessRule In acl
                        If writeAccess = True AndAlso bFoundDenyWriteAccess = False Then
                            ' HasFlag needs every bit of its argument. Write and FullControl are
                            ' multi-bit values, so a rule granting only part of Write, such as
                            ' WriteData alone, does not count.
                            If fsRule.FileSystemRights.HasFlag(FileSystemRights.Write) Or fsRule.FileSystemRights.HasFlag(FileSystemRights.FullControl) Then
                                For Each referenceString As String In allGroupsToCheck
                                    ' Names are compared lower-cased. Example: the user belongs to
                                    ' Users, and an Allow Read rule for Users sets
                                    ' bFoundReadAccess. A later Deny Read rule for the user's own
                                    ' account then sets bFoundDenyReadAccess, and read is left out
                                    ' of the result.
                                    If fsRule.IdentityReference.Value.ToLower = referenceString.ToLower Then
                                        ' A Deny match also sets the found flag, but the final
                                        ' test requires the Deny flag to be False, so a denied
                                        ' right is still excluded.
                                        If fsRule.AccessControlType = AccessControlType.Deny Then
                                            bFoundDenyWriteAccess = True
                                            bFoundWriteAccess = True
                                        Else
                                            bFoundWriteAccess = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        If readAccess = True AndAlso bFoundDenyReadAccess = False Then
                            If fsRule.FileSystemRights.HasFlag(FileSystemRights.Read) Or
                               fsRule.FileSystemRights.HasFlag(FileSystemRights.ReadAndExecute) Or
                               fsRule.FileSystemRights.HasFlag(FileSystemRights.FullControl) Then
                                For Each referenceString As String In allGroupsToCheck
                                    If fsRule.IdentityReference.Value.ToLower = referenceString.ToLower Then
                                        If fsRule.AccessControlType = AccessControlType.Deny Then
                                            bFoundDenyReadAccess = True
                                            bFoundReadAccess = True
                                        Else
                                            bFoundReadAccess = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                ElseIf checkType = CheckType.Directory Then
                    ' Follows the same steps as the File branch through DirectoryInfo. The rule
                    ' loop applies the same Write, Read, ReadAndExecute and FullControl tests and
                    ' the same Deny latch.
                    Dim currentDirectoryToCheck = New DirectoryInfo(pathToCheck)
                    Try
                        ' A missing directory also reports -1 and returns NonExistence before any
                        ' ACL read.
                        If CInt(currentDirectoryToCheck.Attributes) = -1 Then
                            Return AccessReturn.NonExistence 'anti-crash check
                        End If
                        If Not currentDirectoryToCheck.Attributes.HasFlag(FileAttributes.Directory) Then
                            ' An existing path that is not a directory is handed to the File
                            ' branch.
                            Return AccessCheck(pathToCheck, CheckType.File, readAccess, writeAccess)
                        End If
                    Catch ex As UnauthorizedAccessException
                        Return AccessReturn.NoAccess
                    End Try
                    Dim acl = currentDirectoryToCheck.
                        GetAccessControl(AccessControlSections.Access Or AccessControlSections.Owner Or AccessControlSections.Group).
                        GetAccessRules(True, True, GetType(NTAccount))
                    For Each fsRule As FileSystemAccessRule In acl
                        If writeAccess = True AndAlso bFoundDenyWriteAccess = False Then
                            If fsRule.FileSystemRights.HasFlag(FileSystemRights.Write) Or fsRule.FileSystemRights.HasFlag(FileSystemRights.FullControl) Then
                                For Each referenceString As String In allGroupsToCheck
                                    If fsRule.IdentityReference.Value.ToLower = referenceString.ToLower Then
                                        If fsRule.AccessControlType = AccessControlType.Deny Then
                                            bFoundDenyWriteAccess = True
                                            bFoundWriteAccess = True
                                        Else
                                            bFoundWriteAccess = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        If readAccess = True AndAlso bFoundDenyReadAccess = False Then
                            If fsRule.FileSystemRights.HasFlag(FileSystemRights.Read) Or
                               fsRule.FileSystemRights.HasFlag(FileSystemRights.ReadAndExecute) Or
                               fsRule.FileSystemRights.HasFlag(FileSystemRights.FullControl) Then
                                For Each referenceString As String In allGroupsToCheck
                                    If fsRule.IdentityReference.Value.ToLower = referenceString.ToLower Then
                                        If fsRule.AccessControlType = AccessControlType.Deny Then
                                            bFoundDenyReadAccess = True
                                            bFoundReadAccess = True
                                        Else
                                            bFoundReadAccess = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                ElseIf checkType = CheckType.Registry Then
                    ' Opens the root of the chosen hive in the default view. The subkey is then
                    ' opened read-only, and the root handle is closed in Finally whether or not
                    ' that open succeeds.
                    Dim currentKeyToCheck = RegistryKey.OpenBaseKey(registryHivePathIsIn, RegistryView.Default)
                    Dim baseKeyToCheck = currentKeyToCheck
                    Try
                        currentKeyToCheck = currentKeyToCheck.OpenSubKey(pathToCheck)
                    Finally
                        baseKeyToCheck.Close()
                    End Try
                    ' OpenSubKey returns Nothing for a missing subkey, which maps to NonExistence.
                    ' A key that exists but cannot be opened throws instead and ends as Unknown.
                    If currentKeyToCheck Is Nothing Then
                        Return AccessReturn.NonExistence
                    End If
                    ' The security descriptor is copied out before the key is closed, so the rules
                    ' are read afterwards with no open handle.
                    Dim registrySecurity As RegistrySecurity = Nothing
                    Try
                        registrySecurity = currentKeyToCheck.GetAccessControl
                    Finally
                        currentKeyToCheck.Close()
                    End Try
                    Dim acl = registrySecurity.GetAccessRules(True, True, GetType(NTAccount))
                    For Each regRule As RegistryAccessRule In acl
                        If writeAccess = True AndAlso bFoundDenyWriteAccess = False Then
                            ' For registry keys, write counts for WriteKey or FullControl, and
                            ' read counts for ReadKey, ExecuteKey or FullControl. As with files,
                            ' HasFlag requires all bits of these composite values.
                            If regRule.RegistryRights.HasFlag(RegistryRights.WriteKey) Or regRule.RegistryRights.HasFlag(RegistryRights.FullControl) Then
                                For Each referenceString As String In allGroupsToCheck
                                    If regRule.IdentityReference.Value.ToLower = referenceString.ToLower Then
                                        If regRule.AccessControlType = AccessControlType.Deny Then
                                            bFoundDenyWriteAccess = True
                                            bFoundWriteAccess = True
                                        Else
                                            bFoundWriteAccess = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        If readAccess = True AndAlso bFoundDenyReadAccess = False Then
                            If regRule.RegistryRights.HasFlag(RegistryRights.ReadKey) Or regRule.RegistryRights.HasFlag(RegistryRights.ExecuteKey) Or regRule.RegistryRights.HasFlag(RegistryRights.FullControl) Then
                                For Each referenceString As String In allGroupsToCheck
                                    If regRule.IdentityReference.Value.ToLower = referenceString.ToLower Then
                                        If regRule.AccessControlType = AccessControlType.Deny Then
                                            bFoundDenyReadAccess = True
                                            bFoundReadAccess = True
                                        Else
                                            bFoundReadAccess = True
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
                ' lastReturn starts at 0 and adds the value of each granted right. Example: both
                ' rights requested, Allow Read found, Deny Write found gives only ReadAccess. If
                ' nothing was added, NoAccess is used. A checkType other than the three handled
                ' values leaves all flags False and also ends as NoAccess.
                Dim lastReturn As Integer
                If readAccess AndAlso bFoundReadAccess AndAlso bFoundDenyReadAccess = False Then
                    lastReturn += AccessReturn.ReadAccess
                End If
                If writeAccess AndAlso bFoundWriteAccess AndAlso bFoundDenyWriteAccess = False Then
                    lastReturn += AccessReturn.WriteAccess
                End If
                If lastReturn = 0 Then
                    lastReturn += AccessReturn.NoAccess
                End If
                Return CType(lastReturn, AccessReturn)
            Catch ex As Exception
                Return AccessReturn.Unknown
            End Try
        End Function

        ''' <summary>
        ''' Returns True when two or more processes carry the name. When checkOnUserName is True,
        ''' only processes owned by the current user are counted. One match, normally the caller
        ''' itself, or none gives False. processName defaults to the calling assembly's name and is
        ''' matched against process names as GetProcessesByName reports them, without an extension.
        ''' </summary>
        Public Shared Function IsDuplicateProcessRunning(Optional ByVal processName As String = Nothing,
                                                         Optional ByRef checkOnUserName As Boolean = True) As Boolean
            If processName Is Nothing Then
                processName = Assembly.GetCallingAssembly.GetName.Name
            End If
            Dim allProcessesWithAppName = Process.GetProcessesByName(processName)
            ' Example: three processes share the name, one refuses access and one belongs to
            ' another user. Only the current user's process is counted, the counter ends at 1, and
            ' the result is False. With the filter off, the same three give True.
            If checkOnUserName Then
                Dim currentUser As WindowsIdentity = WindowsIdentity.GetCurrent
                Dim runningInstancesCounter = 0
                For Each proc As Process In allProcessesWithAppName
                    Dim token As New IntPtr()
                    Try
                        ' Processes whose handle or token can't be opened fail here. Those refused
                        ' with access denied are skipped and not counted. Any
                        ' other error is rethrown as a plain Exception carrying only the message.
                        If Not Advapi32.OpenProcessToken(proc.Handle, 8, token) Then
                            Throw New Win32Exception(Marshal.GetLastWin32Error)
                        End If
                        ' The token is wrapped in a WindowsIdentity only to read its account name,
                        ' which is compared exactly with the current user's name.
                        Dim runningProcUsername = (New WindowsIdentity(token)).Name
                        If runningProcUsername = currentUser.Name Then
                            runningInstancesCounter += 1
                        End If
                    Catch ex As Exception
                        If ex.Message <> "Access is denied" AndAlso
                           Not (TypeOf ex Is Win32Exception AndAlso DirectCast(ex, Win32Exception).NativeErrorCode = WinAPI.WinAPIEnums.SystemErrorCodes.ErrorAccessDenied) Then
                            Throw New Exception(ex.Message)
                        End If
                    Finally
                        ' Each opened token is closed here whether the name matched, the process
                        ' was skipped, or the error was rethrown.
                        If token <> IntPtr.Zero Then
                            Kernel32.CloseHandle(token)
                        End If
                    End Try
                Next
                ' Zero and one both give False; only a second counted instance gives True.
                If runningInstancesCounter = 0 Then
                    Return False
                ElseIf runningInstancesCounter = 1 Then
                    Return False
                Else
                    Return True
                End If
            Else
                ' Without the owner filter, every process with the name counts, whoever runs it.
                If allProcessesWithAppName.Length = 0 Then
                    Return False
                ElseIf allProcessesWithAppName.Length = 1 Then
                    Return False
                Else
                    Return True
                End If
            End If
        End Function

#End Region

#Region "Public Instance Methods"

        ''' <summary>
        ''' Text of the last failed step in Impersonate, shown by the Log On handler. It is set only
        ''' on failure and is never cleared.
        ''' </summary>
        Private _impersonateError As String = Nothing

        ''' <summary>
        ''' Context from WindowsIdentity.Impersonate. UndoImpersonation acts only when this is set.
        ''' </summary>
        Private _impersonatedUser As WindowsImpersonationContext

        ''' <summary>
        ''' Primary token from LogonUser. It is closed by UndoImpersonation, or here when
        ''' duplication fails.
        ''' </summary>
        Private _tokenHandle As IntPtr

        ''' <summary>
        ''' Impersonation-level copy of the logon token that backs the impersonated identity. It is
        ''' reset to zero after UndoImpersonation closes it.
        ''' </summary>
        Private _tokenHandleDuplicate As IntPtr = IntPtr.Zero

        ''' <summary>
        ''' Logs the account on and impersonates it on the calling thread, returning True on
        ''' success. The steps are: revert any current impersonation, log on interactively,
        ''' duplicate the token at SecurityImpersonation level, then impersonate the duplicate. Any
        ''' failing step returns False with the Win32 message in _impersonateError.
        ''' UndoImpersonation must follow to revert the thread and release both tokens.
        ''' </summary>
        Public Function Impersonate(ByVal domainName As String,
                                    ByVal userName As String,
                                    ByVal password As String) As Boolean
            _tokenHandle = IntPtr.Zero
            ' RevertToSelf drops any impersonation the thread already has, so the logon runs under
            ' the process's own identity and not a previously impersonated account.
            Dim returnValue As Boolean = Advapi32.RevertToSelf
            If Not returnValue Then
                Dim errorCode = Marshal.GetLastWin32Error
                ' The failing call's Win32 error code is formatted into text, with
                ' _impersonateError passed as the output argument that LogOnButton_Click later
                ' displays.
                Kernel32.FormatMessage(4864,
                                       IntPtr.Zero,
                                       errorCode,
                                       0,
                                       _impersonateError,
                                       0,
                                       Nothing)
                Return False
            End If
            returnValue = Advapi32.LogonUser(userName,
                                             domainName,
                                             password,
                                             LogonType.LogonInteractive,
                                             LogonProvider.ProviderDefault,
                                             _tokenHandle)
            If Not returnValue Then
                Dim errorCode As Integer = Marshal.GetLastWin32Error
                Kernel32.FormatMessage(4864,
                                       Nothing,
                                       errorCode,
                                       0,
                                       _impersonateError,
                                       0,
                                       Nothing)
                Return False
            End If
            ' LogonUser yields a primary token. The duplicate at SecurityImpersonation level is
            ' the one handed to WindowsIdentity, and both handles stay open until
            ' UndoImpersonation.
            returnValue = Advapi32.DuplicateToken(_tokenHandle,
                                                  SecurityImpersonationLevel.SecurityImpersonation,
                                                  _tokenHandleDuplicate)
            If Not returnValue Then
                Dim errorCode As Integer = Marshal.GetLastWin32Error
                Kernel32.FormatMessage(4864,
                                       Nothing,
                                       errorCode,
                                       0,
                                       _impersonateError,
                                       0,
                                       Nothing)
                If _tokenHandle <> IntPtr.Zero Then
                    Kernel32.CloseHandle(_tokenHandle)
                End If
                Return False
            End If
            ' The returned context is kept because UndoImpersonation needs it to revert the
            ' thread.
            Dim newId = New WindowsIdentity(_tokenHandleDuplicate)
            _impersonatedUser = newId.Impersonate
            Return True
        End Function

        ''' <summary>
        ''' Reverts the thread and closes both token handles, but only if Impersonate succeeded on
        ''' this instance; otherwise it does nothing. Every path returns True.
        ''' </summary>
        Public Function UndoImpersonation() As Boolean
            If _impersonatedUser IsNot Nothing Then
                _impersonatedUser.Undo()
                If _tokenHandle <> IntPtr.Zero Then
                    Kernel32.CloseHandle(_tokenHandle)
                End If
                If _tokenHandleDuplicate <> IntPtr.Zero Then
                    Kernel32.CloseHandle(_tokenHandleDuplicate)
                    _tokenHandleDuplicate = IntPtr.Zero
                End If
            End If
            Return True
        End Function

#End Region

#Region "Public Instance Impersonation Window"

        ''' <summary>
        ''' WithEvents makes the Handles clause on LogOnButton_Click follow whichever Button is
        ''' assigned here, so each new dialog's Log On button is wired when ShowImpersonationWindow
        ''' creates it.
        ''' </summary>
        Private WithEvents _logOnButton As Button = Nothing

        ''' <summary>
        ''' The input and error controls are fields because LogOnButton_Click reads the credentials
        ''' and writes the error from outside the method that builds them.
        ''' </summary>
        Private _userNameTextBox As TextBox = Nothing

        Private _domainNameTextBox As TextBox = Nothing

        Private _passWordPwBox As PasswordBox = Nothing

        Private _errorTextBlock As TextBlock = Nothing

        Private _impersonationWindow As Window = Nothing

        ''' <summary>
        ''' Builds a modal credentials window in code and blocks until it closes. It returns True
        ''' only when Log On impersonated successfully, since LogOnButton_Click is the only code
        ''' that sets DialogResult to True; Cancel, Escape or closing the window give False. After
        ''' True, impersonation stays in effect until UndoImpersonation is called on this instance.
        ''' </summary>
        Public Function ShowImpersonationWindow(Optional ByVal owner As Window = Nothing,
                                                Optional ByVal backgroundColor As SolidColorBrush = Nothing,
                                                Optional ByVal iconImage As ImageSource = Nothing) As Boolean
            ' Each call creates a new window and new controls and replaces the fields, so only the
            ' latest dialog is reachable from LogOnButton_Click.
            _impersonationWindow = New Window
            If owner IsNot Nothing Then
                _impersonationWindow.Owner = owner
                _impersonationWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
            Else
                _impersonationWindow.WindowStartupLocation = WindowStartupLocation.CenterScreen
            End If
            If backgroundColor IsNot Nothing Then
                _impersonationWindow.Background = backgroundColor
            Else
                _impersonationWindow.Background = New SolidColorBrush(Color.FromArgb(255, 223, 255, 247))
            End If
            _impersonationWindow.ResizeMode = ResizeMode.CanMinimize
            _impersonationWindow.Name = "ImpersonationWindow"
            _impersonationWindow.Title = "Run as different user..."
            _impersonationWindow.Width = 300
            _impersonationWindow.Height = 275
            If iconImage IsNot Nothing Then
                _impersonationWindow.Icon = iconImage
            Else
                _impersonationWindow.Icon = New BitmapImage(New Uri("pack://application:,,,/ZenneTo;component/Resources/Identity.ico"))
            End If
            ' Six rows: five fixed 30-pixel rows for the heading, user name, password, domain and
            ' the button pair, then a star row for the wrapping error text. In the 275-pixel
            ' window the fixed rows take 150 pixels, and the error row gets the rest of the client
            ' area.
            Dim mainGrid = New Grid
            Dim gridRowDefinition0 = New RowDefinition
            gridRowDefinition0.Height = New GridLength(30, GridUnitType.Pixel)
            Dim gridRowDefinition1 = New RowDefinition
            gridRowDefinition1.Height = New GridLength(30, GridUnitType.Pixel)
            Dim gridRowDefinition2 = New RowDefinition
            gridRowDefinition2.Height = New GridLength(30, GridUnitType.Pixel)
            Dim gridRowDefinition3 = New RowDefinition
            gridRowDefinition3.Height = New GridLength(30, GridUnitType.Pixel)
            Dim gridRowDefinition4 = New RowDefinition
            gridRowDefinition4.Height = New GridLength(30, GridUnitType.Pixel)
            Dim gridRowDefinition5 = New RowDefinition
            gridRowDefinition5.Height = New GridLength(100, GridUnitType.Star)
            mainGrid.RowDefinitions.Add(gridRowDefinition0)
            mainGrid.RowDefinitions.Add(gridRowDefinition1)
            mainGrid.RowDefinitions.Add(gridRowDefinition2)
            mainGrid.RowDefinitions.Add(gridRowDefinition3)
            mainGrid.RowDefinitions.Add(gridRowDefinition4)
            mainGrid.RowDefinitions.Add(gridRowDefinition5)

            _logOnButton = New Button
            _logOnButton.Width = 90
            _logOnButton.Height = 23
            _logOnButton.Content = "Log On"
            _logOnButton.HorizontalAlignment = HorizontalAlignment.Right
            ' Both 90-wide buttons are right-aligned in row 4. Log On spans 25 to 115 pixels from
            ' the right edge, so Cancel's 125 margin places it 10 pixels to its left.
            _logOnButton.Margin = New Thickness(0, 0, 25, 0)
            _logOnButton.VerticalAlignment = VerticalAlignment.Center
            Grid.SetRow(_logOnButton, 4)
            ' IsDefault makes Enter trigger Log On. IsCancel makes Cancel's click or Escape close
            ' the dialog with False.
            _logOnButton.IsDefault = True

            Dim cancelButton = New Button
            cancelButton.Width = 90
            cancelButton.Height = 23
            cancelButton.Content = "Cancel"
            cancelButton.HorizontalAlignment = HorizontalAlignment.Right
            cancelButton.Margin = New Thickness(0, 0, 125, 0)
            cancelButton.VerticalAlignment = VerticalAlignment.Center
            Grid.SetRow(cancelButton, 4)
            cancelButton.IsCancel = True

            Dim impersonationLabel = New TextBlock
            impersonationLabel.Text = "Fill in credentials:"
            impersonationLabel.HorizontalAlignment = HorizontalAlignment.Left
            Grid.SetRow(impersonationLabel, 0)
            impersonationLabel.FontStyle = FontStyles.Italic
            impersonationLabel.FontSize = 13
            impersonationLabel.TextDecorations = TextDecorations.Underline
            impersonationLabel.Margin = New Thickness(5, 5, 0, 5)

            Dim userNameLabel = New Label
            userNameLabel.Content = "UserName:"
            userNameLabel.HorizontalAlignment = HorizontalAlignment.Left
            Grid.SetRow(userNameLabel, 1)

            Dim passWordLabel = New Label
            passWordLabel.Content = "Password:"
            passWordLabel.HorizontalAlignment = HorizontalAlignment.Left
            Grid.SetRow(passWordLabel, 2)

            Dim domainNameLabel = New Label
            domainNameLabel.Content = "Domain:"
            domainNameLabel.HorizontalAlignment = HorizontalAlignment.Left
            Grid.SetRow(domainNameLabel, 3)


            _userNameTextBox = New TextBox
            _userNameTextBox.Width = 155
            _userNameTextBox.HorizontalAlignment = HorizontalAlignment.Left
            ' The 80-pixel left margin places each box beside the label that shares its row.
            _userNameTextBox.Margin = New Thickness(80, 4, 0, 4)
            Grid.SetRow(_userNameTextBox, 1)

            _passWordPwBox = New PasswordBox
            _passWordPwBox.PasswordChar = "*"c
            _passWordPwBox.HorizontalAlignment = HorizontalAlignment.Left
            _passWordPwBox.Margin = New Thickness(80, 4, 0, 4)
            Grid.SetRow(_passWordPwBox, 2)
            _passWordPwBox.Width = 155

            _domainNameTextBox = New TextBox
            _domainNameTextBox.Width = 155
            _domainNameTextBox.HorizontalAlignment = HorizontalAlignment.Left
            _domainNameTextBox.Margin = New Thickness(80, 4, 0, 4)
            Grid.SetRow(_domainNameTextBox, 3)
            ' Prefilled with the current user's domain, which for a local account is the machine
            ' name.
            _domainNameTextBox.Text = Environment.UserDomainName

            _errorTextBlock = New TextBlock
            _errorTextBlock.Text = ""
            _errorTextBlock.HorizontalAlignment = HorizontalAlignment.Left
            Grid.SetRow(_errorTextBlock, 5)
            _errorTextBlock.FontStyle = FontStyles.Italic
            _errorTextBlock.Margin = New Thickness(5, 5, 0, 5)
            _errorTextBlock.TextWrapping = TextWrapping.Wrap

            mainGrid.Children.Add(_logOnButton)
            mainGrid.Children.Add(cancelButton)
            mainGrid.Children.Add(impersonationLabel)
            mainGrid.Children.Add(userNameLabel)
            mainGrid.Children.Add(passWordLabel)
            mainGrid.Children.Add(domainNameLabel)
            mainGrid.Children.Add(_userNameTextBox)
            mainGrid.Children.Add(_passWordPwBox)
            mainGrid.Children.Add(_domainNameTextBox)
            mainGrid.Children.Add(_errorTextBlock)

            _impersonationWindow.Content = mainGrid

            _userNameTextBox.Focus()
            Return _impersonationWindow.ShowDialog.Value
        End Function

        ''' <summary>
        ''' Handles Log On for the current dialog. On success, DialogResult True closes the window
        ''' and makes ShowImpersonationWindow return True. On failure, the window stays open and
        ''' shows the Win32 message so the user can retry.
        ''' </summary>
        Private Sub LogOnButton_Click(sender As Object, e As RoutedEventArgs) _
            Handles _logOnButton.Click
            If [Impersonate](_domainNameTextBox.Text, _userNameTextBox.Text, _passWordPwBox.Password) Then
                _impersonationWindow.DialogResult = True
            Else
                _errorTextBlock.Text = _impersonateError
            End If
        End Sub

#End Region

#Region "Public Shared Get system information"

        ''' <summary>
        ''' Converting builtInRole to Integer selects WindowsPrincipal's overload that takes a
        ''' relative identifier, so the enum's numbers are compared, not its names.
        ''' </summary>
        Public Shared Function IsInRole([builtInRole] As BuiltInRole) As Boolean
            Dim CurrentWindowsIdentity = WindowsIdentity.GetCurrent
            Dim CurrentPrincipal = New WindowsPrincipal(CurrentWindowsIdentity)
            Return CurrentPrincipal.IsInRole(CInt(builtInRole))
        End Function

        ''' <summary>
        ''' GetInstallLanguage must run before GetCurrentRoles, whose group lookups choose localized
        ''' names from InstallLanguage. Exceptions from any step propagate, so no roles, an
        ''' unexpected UAC value or a token failure ends the call.
        ''' </summary>
        Public Shared Function GetSystemInformation() As SystemInformation
            Dim sysInfo As New SystemInformation
            GetInstallLanguage(sysInfo)
            GetCurrentRoles(sysInfo)
            GetUacState(sysInfo)
            GetElevationInformation(sysInfo)
            Return sysInfo
        End Function

        ''' <summary>
        ''' Reads EnableLUA from the machine policy key read-only: 1 gives Enabled, 0 gives
        ''' Disabled, and any other number throws. CInt turns an absent value into 0, so it reads as
        ''' Disabled. A missing key leaves accessKey as Nothing, GetValue throws, and the Finally
        ''' skips Close.
        ''' </summary>
        Private Shared Sub GetUacState(ByRef systemInfoStruct As SystemInformation)
            Dim accessKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\System\", False)
            Dim uacState As Integer
            Try
                uacState = CInt(accessKey.GetValue("EnableLUA"))
            Finally
                If accessKey IsNot Nothing Then
                    accessKey.Close()
                End If
            End Try
            If uacState = 1 Then
                systemInfoStruct.UAC = "Enabled"
            ElseIf uacState = 0 Then
                systemInfoStruct.UAC = "Disabled"
            Else
                Throw New Exception("Corrupt UAC registry subkey value.")
            End If
        End Sub

        ''' <summary>
        ''' Records the WindowsBuiltInRole names the current principal has. For Administrators and
        ''' Users not found that way, it searches the local group's members through the WinNT
        ''' directory provider and appends "Administrators" or "Users" when the user is listed.
        ''' </summary>
        Private Shared Sub GetCurrentRoles(ByRef systemInfo As SystemInformation)
            'Get an array with all roles the current user has
            Dim CurrentWindowsIdentity = WindowsIdentity.GetCurrent
            Dim CurrentPrincipal = New WindowsPrincipal(CurrentWindowsIdentity)
            Dim roleArray As Array = System.Enum.GetValues(GetType(WindowsBuiltInRole))
            Dim myMachine = Environment.MachineName
            ' Takes the text after the last backslash. Example: "PC\bob" has the backslash at
            ' index 2, so the start is 3 and the length is 6 - 2 - 1 = 3, giving "bob". A name
            ' with no backslash gives -1, so the start is 0 and the full name is kept.
            Dim myName = CurrentWindowsIdentity.Name.Substring(
                CurrentWindowsIdentity.Name.LastIndexOf("\", StringComparison.Ordinal) + 1,
                CurrentWindowsIdentity.Name.Length - CurrentWindowsIdentity.Name.LastIndexOf("\", StringComparison.Ordinal) - 1)
            Dim numberOfRoles = 0
            Dim isInAdministrators = False 'flag which gets set if user is in the 'Administrators' group
            Dim isInUsers = False 'flag which gets set if user is in the 'Users' group
            For Each role As WindowsBuiltInRole In roleArray
                If CurrentPrincipal.IsInRole(role) Then
                    ' ReDim Preserve adds one slot per match, and numberOfRoles stays equal to the
                    ' array length, so the later appends continue at the end.
                    ReDim Preserve systemInfo.Roles(numberOfRoles)
                    systemInfo.Roles(numberOfRoles) = role.ToString
                    numberOfRoles += 1
                End If
            Next
            If systemInfo.Roles.Count <> 0 Then
                For Each role In systemInfo.Roles
                    ' "Administrator" and "User" are the enum member names produced by ToString
                    ' above. The directory step appends the plural group names instead.
                    If role = "Administrator" Then
                        isInAdministrators = True
                    ElseIf role = "User" Then
                        isInUsers = True
                    End If
                Next
                Try
                    Dim dirVar As DirectoryEntry
                    Dim groupMembers As Object
                    Dim member As Object

                    If Not isInAdministrators Then
                        ' InstallLanguage chooses the localized group name for this machine;
                        ' unlisted languages fall back to the English name.
                        Select Case systemInfo.InstallLanguage
                            Case "English (United States)"
                                dirVar = New DirectoryEntry("WinNT://" + myMachine + "/Administrators")
                            Case "Русский (Россия)", "Russian (Russian)", "Russian (Russia)"
                                dirVar = New DirectoryEntry("WinNT://" + myMachine + "/" + "администраторы")
                            Case "Nederlands (Nederlands)", "Dutch (Dutch)"
                                dirVar = New DirectoryEntry("WinNT://" + myMachine + "/" + "Administrators")
                            Case Else
                                dirVar = New DirectoryEntry("WinNT://" + myMachine + "/Administrators")
                        End Select
                        ' The members come back as directory objects. Each is wrapped in a
                        ' DirectoryEntry to read its Name, which is compared with the domain-less
                        ' myName.
                        groupMembers = dirVar.Invoke("Members", Nothing)
                        For Each member In DirectCast(groupMembers, IEnumerable)
                            Dim x As New DirectoryEntry(member)
                            If x.Name = myName Then
                                ReDim Preserve systemInfo.Roles(numberOfRoles)
                                systemInfo.Roles(numberOfRoles) = "Administrators"
                                numberOfRoles += 1
                            End If
                        Next
                    End If
                    If Not isInUsers Then
                        Select Case systemInfo.InstallLanguage
                            Case "English (United States)"
                                dirVar = New DirectoryEntry("WinNT://" + myMachine + "/" + "Users")
                            Case "Русский (Россия)", "Russian (Russian)", "Russian (Russia)"
                                dirVar = New DirectoryEntry("WinNT://" + myMachine + "/" + "пользователи")
                            Case "Nederlands (Nederlands)", "Dutch (Dutch)", "Dutch (Netherlands)"
                                dirVar = New DirectoryEntry("WinNT://" + myMachine + "/" + "Gebruikers")
                            Case Else
                                dirVar = New DirectoryEntry("WinNT://" + myMachine + "/" + "Users")
                        End Select
                        groupMembers = dirVar.Invoke("Members", Nothing)
                        For Each member In DirectCast(groupMembers, IEnumerable)
                            Dim x As New DirectoryEntry(member)
                            If x.Name = myName Then
                                ReDim Preserve systemInfo.Roles(numberOfRoles)
                                systemInfo.Roles(numberOfRoles) = "Users"
                                numberOfRoles += 1
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' Any failure in the directory lookup is replaced by this generic exception,
                    ' and the original error is dropped.
                    Throw New Exception("Can't find the Groups.")
                End Try
            Else
                Throw New Exception("NoRoles")
            End If
        End Sub

        Private Shared Sub GetInstallLanguage(ByRef systemInfo As SystemInformation)
            ' EnglishName has the form "English (United States)", which is the form the Select
            ' Case labels in GetCurrentRoles compare against.
            systemInfo.InstallLanguage = Globalization.CultureInfo.InstalledUICulture.EnglishName
        End Sub

        ''' <summary>
        ''' Opens the current process token, has GetTokenInformation write a 4-byte value into
        ''' unmanaged memory, reads it as Int32, and stores its TokenElevationType name. A value
        ''' that is not an enum member is stored as its number text.
        ''' </summary>
        Private Shared Sub GetElevationInformation(ByRef systemInfo As SystemInformation)
            Dim procToken As New IntPtr()
            If Not Advapi32.OpenProcessToken(Process.GetCurrentProcess.Handle, 8, procToken) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error)
            End If
            ' Four bytes match both the length passed to GetTokenInformation and the Int32 read
            ' back.
            Dim elevationTypeBuffer As IntPtr = Marshal.AllocHGlobal(4)

            If Not Advapi32.GetTokenInformation(procToken, 18, elevationTypeBuffer, 4, 4) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error)
            End If

            Dim elevationType As TokenElevationType =
                CType(Marshal.ReadInt32(elevationTypeBuffer), TokenElevationType)
            systemInfo.ElevationType = elevationType.ToString()

            ' The buffer is freed before the close result is checked, so a failed CloseHandle
            ' still releases it before throwing.
            Dim result As Boolean = Kernel32.CloseHandle(procToken)
            Marshal.FreeHGlobal(elevationTypeBuffer)
            If Not result Then
                Throw New Win32Exception(Marshal.GetLastWin32Error)
            End If
        End Sub

#End Region

    End Class
End Namespace
