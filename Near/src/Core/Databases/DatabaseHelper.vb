' Builds the SQL Server LocalDB connection for the record database, and probes the registry to
' learn which LocalDB releases are installed. CreateConnection asks CheckLocalDbVersion which
' instance to target. It then fills a connection string that attaches the NearRecords file from
' the DataDirectory location and creates the connection through the ADO.NET provider factory.
' CheckLocalDbExists runs the same two registry probes but reports only whether either release is
' present.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Microsoft.Win32

Namespace Core.Databases

    Public Class DatabaseHelper

        Public Shared Function CreateConnection() As DbConnection
            Dim b = New SqlConnectionStringBuilder()
            ' Only a result of version 12 alone selects the MSSQLLocalDB instance. None, 11 only,
            ' both, or any other value all use v11.0; for example, ElevenAndTwelve still gives
            ' (LocalDb)\v11.0.
            Select Case CheckLocalDbVersion()
                Case Entities.Enums.DbVersions.None
                    b.DataSource = "(LocalDb)\v11.0"
                Case Entities.Enums.DbVersions.Eleven
                    b.DataSource = "(LocalDb)\v11.0"
                Case Entities.Enums.DbVersions.Twelve
                    b.DataSource = "(LocalDb)\MSSQLLocalDB"
                Case Entities.Enums.DbVersions.ElevenAndTwelve
                    b.DataSource = "(LocalDb)\v11.0"
                Case Else
                    b.DataSource = "(LocalDb)\v11.0"
            End Select
            b.InitialCatalog = "NearRecords"
            ' SqlClient replaces |DataDirectory| at connect time with the AppDomain's
            ' DataDirectory value, which RecordKeepingContext sets to the Cache\Core folder beside
            ' the assembly.
            b.AttachDBFilename = "|DataDirectory|\NearRecords.mdf"
            ' Windows authentication for the current user, so the string carries no credentials.
            b.IntegratedSecurity = True

            ' The factory returns a closed DbConnection, and the caller is responsible for opening
            ' and disposing it.
            Dim factory As DbProviderFactory = DbProviderFactories.GetFactory("System.Data.SqlClient")
            Dim c As DbConnection = factory.CreateConnection()
            c.ConnectionString = b.ToString
            Return c
        End Function

        Public Shared Function CheckLocalDbExists() As Boolean
            Dim dbName As String = String.Empty

            Dim regKey As RegistryKey
            Try
                ' Opened read-only. A missing key returns Nothing and leaves dbName empty, while a
                ' registry error sets it to Nothing; both then fail the comparison below.
                regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\11.0", False)
                If Not regKey Is Nothing Then
                    dbName = regKey.GetValue("ParentInstance", "").ToString()
                    regKey.Close()
                End If
            Catch ex As Exception
                dbName = Nothing
            End Try

            ' A version 11 match returns at once, so the 12.0 key is then never read.
            If dbName = "MSSQL11E.LOCALDB" Then
                Return True
            End If

            Try
                regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\12.0", False)
                If Not regKey Is Nothing Then
                    dbName = regKey.GetValue("ParentInstance", "").ToString()
                    regKey.Close()
                End If
            Catch ex As Exception
                dbName = Nothing
            End Try

            If dbName = "MSSQL12E.LOCALDB" Then
                Return True
            End If

            Return False
        End Function

        Public Shared Function CheckLocalDbVersion() As Entities.Enums.DbVersions
            Dim dbName As String = String.Empty

            Dim regKey As RegistryKey
            Try
                regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\11.0", False)
                If Not regKey Is Nothing Then
                    dbName = regKey.GetValue("ParentInstance", "").ToString()
                    regKey.Close()
                End If
            Catch ex As Exception
                dbName = Nothing
            End Try

            Dim v11 = False
            If dbName = "MSSQL11E.LOCALDB" Then
                v11 = True
                ' Cleared so that the 12.0 comparison depends only on what the 12.0 key holds.
                dbName = String.Empty
            End If

            Try
                regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions\12.0", False)
                If Not regKey Is Nothing Then
                    dbName = regKey.GetValue("ParentInstance", "").ToString()
                    regKey.Close()
                End If
            Catch ex As Exception
                dbName = Nothing
            End Try

            Dim v12 = False
            If dbName = "MSSQL12E.LOCALDB" Then
                v12 = True
            End If

            Dim result As Entities.Enums.DbVersions

            ' The four combinations of the two flags map one-to-one onto the DbVersions values;
            ' for example, only the 12.0 key matching gives Twelve.
            If v11 And v12 Then
                result = Entities.Enums.DbVersions.ElevenAndTwelve
            ElseIf v11 Then
                result = Entities.Enums.DbVersions.Eleven
            ElseIf v12 Then
                result = Entities.Enums.DbVersions.Twelve
            Else
                result = Entities.Enums.DbVersions.None
            End If

            Return result
        End Function
    End Class
End Namespace
