Imports System.Reflection
Imports System.Security.AccessControl
Imports Microsoft.Win32
Imports Talmedor.Security
Imports Talmedor.Security.Enums

Namespace Models

''' <summary>
''' Allows to verify and modify the windows registry
''' </summary>
Public Class RegistryHelper
    ''' <summary>
    ''' This is stored as Object, and the &amp; concatenations below turn it into its string form.
    ''' </summary>
    Private Shared ReadOnly _currentAssemblyLocation As Object = _
        Assembly.GetExecutingAssembly().Location
    Private Shared ReadOnly _currentAssemblyName As Object = Assembly.GetExecutingAssembly().GetName().Name

    ''' <summary>
    ''' Checks if the eveauth-near protocol does exist in the Registry (ClassesRoot).
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function EveAuthExists() As Boolean
        Using key = Registry.ClassesRoot.OpenSubKey("eveauth-near\shell\open\command", RegistryRights.ExecuteKey)
            Return key IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Checks if any existing path to the launching executeable is correct.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function EveAuthCorrectPath() As Boolean
        Dim ac = SecurityHelper.AccessCheck("eveauth-near\shell\open\command", CheckType.Registry, True, _
                                            False, RegistryHive.ClassesRoot)

        ' Without read access, the method reports False instead of opening the key.
        If Not ac.HasFlag(AccessReturn.ReadAccess) Then Return False

        Using commandRootPath As RegistryKey = Registry.ClassesRoot.OpenSubKey("eveauth-near\shell\open\command", RegistryRights.ExecuteKey)
            If commandRootPath Is Nothing Then Return False

            ' Nothing selects the key's default value. A value that is not a string becomes Nothing
            ' and counts as incorrect.
            Dim pathValue As String = TryCast(commandRootPath.GetValue(Nothing), String)
            If String.IsNullOrWhiteSpace(pathValue) Then Return False

            ' Only an exact match counts, in the form "<full exe path>" "%1". Any other quoting or
            ' spacing is reported as wrong.
            Return pathValue = """" & _currentAssemblyLocation & """ ""%1"""
        End Using
    End Function

    ''' <summary>
    ''' Checks if the application has access to the Registry to create or modify sub keys at the
    ''' <para>Registry: ClassesRoot</para>
    ''' Path: ""
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function HasAccessToRegistry() As Boolean
        ' An empty path checks the root of ClassesRoot, where the protocol key would be created.
        Return SecurityHelper.AccessCheck("", CheckType.Registry, True, True, RegistryHive.ClassesRoot).HasFlag(AccessReturn.WriteAccess)
    End Function

    ''' <summary>
    ''' Creates or overwrites the eveauth-near protocol.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function CreateEveAuth() As Boolean
        Dim ac = SecurityHelper.AccessCheck("", CheckType.Registry, True, True, RegistryHive.ClassesRoot)
        If Not ac.HasFlag(AccessReturn.WriteAccess) Then Return False

        ' CreateSubKey also opens an existing key, so calling this again overwrites the values
        ' below.
        Dim registryKey As RegistryKey = Registry.ClassesRoot.CreateSubKey("eveauth-near")
        registryKey.SetValue("", """URL:N.E.A.R. 2 - SSO Protocol""")
        ' The empty "URL Protocol" value makes Windows treat the key as a URL protocol handler.
        registryKey.SetValue("URL Protocol", "")
        registryKey.CreateSubKey("DefaultIcon").SetValue("", """" & _currentAssemblyName & ".exe,1""")
        ' %1 receives the full URI that launched the protocol. The string must stay identical to
        ' the one EveAuthCorrectPath compares against.
        registryKey.CreateSubKey("shell").CreateSubKey("open").CreateSubKey("command").SetValue("", """" _
            & _currentAssemblyLocation & """ ""%1""")

        Return True
    End Function

    ''' <summary>
    ''' Overwrites the path to the executable path for the eveauth-near protocol
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function FixEveAuth() As Boolean
        Dim ac = SecurityHelper.AccessCheck("eveauth-near\shell\open\command", CheckType.Registry, True, False, _
                                            RegistryHive.ClassesRoot)
        If Not ac.HasFlag(AccessReturn.ReadAccess) Then Return False

        ' Only the command value is rewritten. The display name and icon keep whatever
        ' CreateEveAuth stored.
        Registry.ClassesRoot.OpenSubKey("eveauth-near\shell\open\command", True).SetValue("", """" _
            & _currentAssemblyLocation & """ ""%1""")

        Return True
    End Function
End Class

End Namespace
