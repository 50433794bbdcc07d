' Stands in for the maker's FTP update server that Talmedor.Deployment.Ftp (UpdateManager in Ftp
' mode) talks to: USER/PASS, passive data connections, LIST in the Unix line format, RETR and SIZE,
' over a real folder the user hands in. Bound to 127.0.0.1 on a free port.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A small FTP server on TcpListener: one thread per control connection. New starts it; Dispose stops it.
''' </summary>
Public Class FtpServer
    Implements IDisposable

#Region "Fields"
    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _folder As String
    Private ReadOnly _userName As String
    Private ReadOnly _password As String
#End Region

#Region "Properties"
    ''' <summary>
    ''' The folder's URL, e.g. "ftp://127.0.0.1:40123/", ending in "/".
    ''' </summary>
    Public ReadOnly Property BaseAddress As String
#End Region

#Region "Constructors"
    Public Sub New(folder As String, userName As String, password As String)
        _folder = Path.GetFullPath(folder)
        _userName = userName
        _password = password
        _listener.Start()
        BaseAddress = $"ftp://127.0.0.1:{CType(_listener.LocalEndpoint, IPEndPoint).Port}/"
        Call New Thread(AddressOf Accept) With {.IsBackground = True}.Start()
    End Sub
#End Region

#Region "Methods"
    Private Sub Accept()
        Try
            While True
                Dim client = _listener.AcceptTcpClient()
                Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
            End While
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>
    ''' Runs one control connection until QUIT or until the client goes away.
    ''' </summary>
    Private Sub Serve(client As TcpClient)
        Dim cwd = "/"
        Dim user As String = Nothing
        Dim loggedIn = False
        Dim passive As TcpListener = Nothing
        Using client
            Dim stream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
            writer.WriteLine("220 Update server ready")
            Try
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                    Dim arg = If(line.Length > verb.Length, line.Substring(verb.Length + 1), "")
                    If Not loggedIn AndAlso verb <> "USER" AndAlso verb <> "PASS" AndAlso verb <> "QUIT" Then
                        writer.WriteLine("530 Not logged in")
                        Continue Do
                    End If
                    Select Case verb
                        Case "USER"
                            user = arg
                            writer.WriteLine("331 Password required")
                        Case "PASS"
                            loggedIn = user = _userName AndAlso arg = _password
                            writer.WriteLine(If(loggedIn, "230 Logged in", "530 Login incorrect"))
                        Case "SYST"
                            writer.WriteLine("215 UNIX Type: L8")
                        Case "PWD"
                            writer.WriteLine($"257 ""{cwd}"" is the current directory")
                        Case "CWD"
                            Dim target = Resolve(cwd, arg)
                            If Directory.Exists(target.Item2) Then
                                cwd = target.Item1
                                writer.WriteLine("250 Directory changed")
                            Else
                                writer.WriteLine("550 No such directory")
                            End If
                        ' These commands are acknowledged and then ignored. Nothing records the
                        ' type, so RETR always sends the file's bytes unchanged, whereas a
                        ' standard FTP server converts line endings after TYPE A.
                        Case "TYPE", "OPTS", "MODE", "STRU"
                            writer.WriteLine("200 OK")
                        Case "PASV"
                            passive?.Stop()
                            passive = New TcpListener(IPAddress.Loopback, 0)
                            passive.Start()
                            Dim port = CType(passive.LocalEndpoint, IPEndPoint).Port
                            writer.WriteLine($"227 Entering Passive Mode (127,0,0,1,{port \ 256},{port Mod 256})")
                        Case "LIST", "NLST"
                            Dim target = Resolve(cwd, If(arg.StartsWith("-"), "", arg)).Item2
                            If Not Directory.Exists(target) Then
                                writer.WriteLine("550 No such directory")
                            Else
                                Dim lines = New DirectoryInfo(target).EnumerateFileSystemInfos().Select(Function(e) If(verb = "NLST", e.Name, ListLine(e)))
                                Send(writer, passive, Encoding.UTF8.GetBytes(String.Concat(lines.Select(Function(l) l & vbCrLf))))
                                passive = Nothing
                            End If
                        Case "RETR"
                            Dim target = Resolve(cwd, arg).Item2
                            If Not File.Exists(target) Then
                                writer.WriteLine("550 No such file")
                            Else
                                Send(writer, passive, File.ReadAllBytes(target))
                                passive = Nothing
                            End If
                        Case "SIZE"
                            Dim target = Resolve(cwd, arg).Item2
                            writer.WriteLine(If(File.Exists(target), $"213 {New FileInfo(target).Length}", "550 No such file"))
                        Case "NOOP"
                            writer.WriteLine("200 OK")
                        Case "QUIT"
                            writer.WriteLine("221 Bye")
                            Exit Do
                        Case Else
                            writer.WriteLine("502 Command not implemented")
                    End Select
                Loop
            Catch ex As IOException
            Finally
                passive?.Stop()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Sends one transfer over the passive data connection opened by the last PASV.
    ''' </summary>
    Private Shared Sub Send(writer As StreamWriter, passive As TcpListener, data As Byte())
        If passive Is Nothing Then
            writer.WriteLine("425 Use PASV first")
            Return
        End If
        writer.WriteLine("150 Opening data connection")
        Using dataClient = passive.AcceptTcpClient()
            dataClient.GetStream().Write(data, 0, data.Length)
        End Using
        passive.Stop()
        writer.WriteLine("226 Transfer complete")
    End Sub

    ''' <summary>
    ''' The FTP path of <paramref name="arg"/> seen from <paramref name="cwd"/>, and the local path it names.
    ''' </summary>
    Private Function Resolve(cwd As String, arg As String) As Tuple(Of String, String)
        Dim ftpPath = If(arg.StartsWith("/"), arg, cwd.TrimEnd("/"c) & "/" & arg)
        Dim parts As New List(Of String)
        For Each part In ftpPath.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
            If part = ".." Then
                If parts.Count > 0 Then parts.RemoveAt(parts.Count - 1)
            ElseIf part <> "." Then
                parts.Add(part)
            End If
        Next
        Return Tuple.Create("/" & String.Join("/", parts), Path.Combine({_folder}.Concat(parts).ToArray()))
    End Function

    ''' <summary>
    ''' One LIST line in the Unix form "-rw-r--r-- 1 owner group size Mon dd hh:mm name".
    ''' </summary>
    Private Shared Function ListLine(entry As FileSystemInfo) As String
        Dim isFile = TypeOf entry Is FileInfo
        ' Every entry gets the same permissions, link count, owner and group, and every folder
        ' gets a size of 0. The date always takes the hh:mm form, where Unix ls shows the year
        ' instead for files older than about six months.
        Return String.Format(CultureInfo.InvariantCulture, "{0}rw-r--r-- 1 owner group {1} {2:MMM dd HH:mm} {3}",
                             If(isFile, "-", "d"), If(isFile, DirectCast(entry, FileInfo).Length, 0), entry.LastWriteTime, entry.Name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Stop()
    End Sub
#End Region

End Class
