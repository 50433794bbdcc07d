' Stands in for a BitTorrent HTTP tracker's scrape route, as Talmedor.Web.Torrent.Tracker.Scrape
' asks it: GET /scrape?info_hash=<url-encoded 20 bytes>, answered in bencoding.
Imports System.Net
Imports System.Text

''' <summary>
''' Answers /scrape with the counts its user registered for the info hash asked; a hash it doesn't
''' know gets the tracker's "failure reason".
''' </summary>
Public Class TrackerServer
    Inherits StubServer

    Private ReadOnly _torrents As New Dictionary(Of String, Tuple(Of String, Long, Long, Long))

    ''' <summary>
    ''' The announce URL a torrent would carry for this tracker.
    ''' </summary>
    Public ReadOnly Property AnnounceUrl As String
        Get
            Return BaseAddress & "/announce"
        End Get
    End Property

    ''' <summary>
    ''' Registers the swarm of one torrent (seeders = complete, leechers = incomplete).
    ''' </summary>
    Public Sub AddTorrent(infoHash As Byte(), name As String, complete As Long, downloaded As Long, incomplete As Long)
        SyncLock _torrents
            _torrents(BitConverter.ToString(infoHash)) = Tuple.Create(name, complete, downloaded, incomplete)
        End SyncLock
    End Sub

    Protected Overrides Function Answer(request As HttpListenerRequest) As Reply
        If request.Url.AbsolutePath <> "/scrape" Then Return New Reply(404, "text/plain", "unknown route")
        Dim raw = request.Url.Query.TrimStart("?"c).Split("&"c).FirstOrDefault(Function(p) p.StartsWith("info_hash="))
        If raw Is Nothing Then Return New Reply(200, "text/plain", Encoding.ASCII.GetBytes("d14:failure reason17:info_hash missinge"))
        Dim encoded = Encoding.ASCII.GetBytes(raw.Substring("info_hash=".Length))
        Dim hash = WebUtility.UrlDecodeToBytes(encoded, 0, encoded.Length)
        Dim swarm As Tuple(Of String, Long, Long, Long) = Nothing
        SyncLock _torrents
            If Not _torrents.TryGetValue(BitConverter.ToString(hash), swarm) Then Return New Reply(200, "text/plain", Encoding.ASCII.GetBytes("d14:failure reason15:unknown torrente"))
        End SyncLock
        Dim body As New List(Of Byte)(Encoding.ASCII.GetBytes($"d5:filesd{hash.Length}:"))
        body.AddRange(hash)
        body.AddRange(Encoding.UTF8.GetBytes($"d8:completei{swarm.Item2}e10:downloadedi{swarm.Item3}e10:incompletei{swarm.Item4}e4:name{Encoding.UTF8.GetByteCount(swarm.Item1)}:{swarm.Item1}eee"))
        Return New Reply(200, "text/plain", body.ToArray())
    End Function

End Class
