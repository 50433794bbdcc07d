' Stands in for the maker's HTTP update server that Talmedor.Deployment.HttpUpdateService (and so
' UpdateManager in Http mode) talks to: the directory-listing script, the file-download script, and
' the version-info and instructions files, all served from a real folder the user hands in.
Imports System.IO
Imports System.Net

''' <summary>
''' Serves a folder: GET /{listScript} answers the PathInfo XML of every file and folder below it,
''' GET /{downloadScript}?fileName=rel/path answers that file's bytes, and GET /rel/path the file itself.
''' </summary>
Public Class UpdateServer
    Inherits StubServer

#Region "Fields"
    Private ReadOnly _folder As String
    Private ReadOnly _listScripts As String()
    Private ReadOnly _downloadScripts As String()
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Starts serving <paramref name="folder"/>. The script names may be given as "a;b" to answer
    ''' a primary and a secondary script alike.
    ''' </summary>
    Public Sub New(folder As String, listScript As String, downloadScript As String)
        _folder = Path.GetFullPath(folder)
        _listScripts = listScript.Split(";"c)
        _downloadScripts = downloadScript.Split(";"c)
    End Sub
#End Region

#Region "Methods"
    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        Dim route = Uri.UnescapeDataString(request.Url.AbsolutePath.TrimStart("/"c))
        If _listScripts.Contains(route) Then Return New Reply(200, "text/xml", ListFolder())
        If _downloadScripts.Contains(route) Then Return ServeFile(request.QueryString("fileName"))
        Return ServeFile(route)
    End Function

    ''' <summary>
    ''' The listing script's answer: one PathInfo element per entry, times in Unix seconds.
    ''' </summary>
    Private Function ListFolder() As String
        Dim root As New XElement("PathInfos")
        For Each entry In New DirectoryInfo(_folder).EnumerateFileSystemInfos("*", SearchOption.AllDirectories)
            Dim isFile = TypeOf entry Is FileInfo
            root.Add(New XElement("PathInfo",
                                  New XAttribute("name", entry.FullName.Substring(_folder.Length + 1).Replace("\"c, "/"c)),
                                  New XAttribute("size", If(isFile, DirectCast(entry, FileInfo).Length, 0)),
                                  New XAttribute("dir", (Not isFile).ToString().ToLowerInvariant()),
                                  New XAttribute("mime", If(isFile, "application/octet-stream", "directory")),
                                  New XAttribute("cTime", New DateTimeOffset(entry.CreationTimeUtc).ToUnixTimeSeconds()),
                                  New XAttribute("lastMod", New DateTimeOffset(entry.LastWriteTimeUtc).ToUnixTimeSeconds())))
        Next
        Return root.ToString()
    End Function

    Private Function ServeFile(relativePath As String) As Reply
        If String.IsNullOrEmpty(relativePath) Then Return New Reply(400, "text/plain", "fileName missing")
        Dim file = Path.GetFullPath(Path.Combine(_folder, relativePath.Replace("\"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar)))
        If Not file.StartsWith(_folder) OrElse Not IO.File.Exists(file) Then Return New Reply(404, "text/plain", "no such file: " & relativePath)
        Return New Reply(200, "application/octet-stream", IO.File.ReadAllBytes(file))
    End Function
#End Region

End Class
