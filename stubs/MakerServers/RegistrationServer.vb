' Stands in for the maker's registration server that Talmedor.Deployment.RegistrationSystem posts
' to. It always answers "blocked": the registration check stays in force, and no hardware id, key,
' setting or date passes it.
Imports System.IO
Imports System.Net

''' <summary>
''' Answers every POST with the XML the client reads (success, error, blocked), blocked set, naming
''' the hardware id and application that were posted.
''' </summary>
Public Class RegistrationServer
    Inherits StubServer

    ''' <summary>
    ''' The form bodies posted so far, oldest first.
    ''' </summary>
    Public ReadOnly Property Posted As New List(Of String)

    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        If request.HttpMethod <> "POST" Then Return New Reply(405, "text/plain", "POST only")
        Dim body As String
        Using reader As New StreamReader(request.InputStream)
            body = reader.ReadToEnd()
        End Using
        SyncLock Posted
            Posted.Add(body)
        End SyncLock
        Dim form = body.Split("&"c).Select(Function(pair) pair.Split({"="c}, 2)).Where(Function(kv) kv.Length = 2).
            GroupBy(Function(kv) kv(0)).ToDictionary(Function(g) g.Key, Function(g) WebUtility.UrlDecode(g.First()(1)))
        Dim reply As New XElement("registration",
                                  New XElement("success", "true"),
                                  New XElement("hwid", If(form.ContainsKey("hwid"), form("hwid"), "")),
                                  New XElement("application", String.Join(" ", form.Where(Function(kv) kv.Key = "applicationName" OrElse kv.Key = "version").Select(Function(kv) kv.Value))),
                                  New XElement("blocked", "true"))
        Return New Reply(200, "text/xml", reply.ToString())
    End Function

End Class
