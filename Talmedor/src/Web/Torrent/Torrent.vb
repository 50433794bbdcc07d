' Reads a bencoded .torrent file into a Torrent object, and asks HTTP trackers for swarm counts.
' TorrentParser walks the top-level dictionary key by key with one BinaryReader. It hands the info
' dictionary to ParseInfoDictionary, which in turn hands the raw pieces string to ParsePieces, and
' all three write into the same Torrent through its Friend fields. The info hash comes from
' seeking back over the bytes just consumed for the info value, so the stream must be seekable.
' Tracker holds one announce URL and, after Scrape, the counts or the error the tracker returned.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Talmedor.Web.Torrent.Bencoding
Imports Talmedor.Web.Torrent.Bencoding.Enums

Namespace Web.Torrent
    Public Class TorrentParser
        ''' <summary>
        ''' Returns Nothing when no file exists at fPath rather than throwing; otherwise the file is
        ''' opened read-only, still shareable with other readers, and closed once parsing ends.
        ''' </summary>
        Public Shared Function ParseTorrent(ByVal fPath As String) As Torrent
            If IO.File.Exists(fPath) Then
                Using s As IO.FileStream = New IO.FileStream(fPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Return TorrentParser.ParseTorrent(s)
                End Using
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Expects the stream to start at the top-level dictionary's opening 'd' and reads up to
        ''' its closing 'e', throwing BencodingException when either delimiter is wrong; disposing
        ''' the BinaryReader at the end also closes the passed stream.
        ''' </summary>
        Public Shared Function ParseTorrent(ByRef bencodedStream As Stream) As Torrent
            Dim torrentInfo As New Torrent
            Using reader As New BinaryReader(bencodedStream)
                If Chr(reader.Read) <> "d"c Then
                    Throw New BencodingException(String.Format("Invalid torrent file."))
                End If

                ' Handle the file
                ' cache 'info'
                Dim infoCatched As Boolean
                ' These offsets bracket the value of the current key: the start is taken right
                ' after the key is read, the end right after the value has been consumed.
                Dim infoStartPos As Integer
                Dim infoEndPos As Integer

                ' Each pass reads one key and then its value; the loop stops at the dictionary's
                ' closing 'e' or at end of stream.
                Do While reader.PeekChar <> -1 AndAlso Chr(reader.PeekChar) <> "e"c
                    Dim element As IBElement = BencodeDecoder.ReadElement(reader)
                    infoStartPos = reader.BaseStream.Position

                    Select Case element.Type
                        Case BencodingTypes.BString
                            Dim valText As String = DirectCast(element, BString).Content
                            Select Case valText
                                Case "announce"
                                    ' Only this first tracker URL lands in _PrimaryTracker; it is
                                    ' kept apart from the announce-list trackers.
                                    torrentInfo._PrimaryTracker = New Tracker(BencodeDecoder.ReadElement(reader).ToString)
                                Case "announce-list"
                                    ' Parse the trackers
                                    For Each t As BList In BencodeDecoder.ReadList(reader)
                                        For Each tracker As BString In t
                                            torrentInfo._Trackers.Add(New Tracker(tracker.Content))
                                        Next
                                    Next
                                Case "comment"
                                    torrentInfo._Comment = BencodeDecoder.ReadElement(reader).ToString
                                Case "creation date"
                                    ' The integer value is passed to
                                    ' WebHelper.UnixTimeStampToDateTime before being stored.
                                    torrentInfo._CreationDate = WebHelper.UnixTimeStampToDateTime(BencodeDecoder.ReadInteger(reader).Content)
                                Case "created by"
                                    torrentInfo._CreatedBy = BencodeDecoder.ReadElement(reader).ToString
                                Case "encoding"
                                    torrentInfo._Encoding = BencodeDecoder.ReadElement(reader).ToString
                                Case "info"
                                    infoCatched = True
                                    ' Consumes the whole info dictionary including its closing
                                    ' 'e', so infoEndPos below lands just past it.
                                    ParseInfoDictionary(reader, torrentInfo)
                            End Select
                    End Select

                    infoEndPos = reader.BaseStream.Position

                    ' For the info key, the bytes between the two offsets are exactly the bencoded
                    ' info dictionary. They are read a second time and SHA-1 hashed into a
                    ' 40-character uppercase hex string, with BitConverter's dashes removed.
                    ' ReadBytes leaves the stream back at infoEndPos, so the loop goes on with the
                    ' next key.
                    If infoCatched Then
                        reader.BaseStream.Seek(infoStartPos, SeekOrigin.Begin)
                        Dim infoData As Byte() = reader.ReadBytes(infoEndPos - infoStartPos)
                        torrentInfo._InfoHash = BitConverter.ToString((New System.Security.Cryptography.SHA1Managed).ComputeHash(infoData)).Replace("-", "")
                        infoCatched = False
                    End If
                Loop

                ' End of file
                If Chr(reader.Read) <> "e"c Then
                    Throw New BencodingException(String.Format("Invalid torrent file."))
                End If
            End Using

            Return torrentInfo
        End Function

        ''' <summary>
        ''' Reads the info dictionary into torrentInfo, starting at its 'd' and consuming its final
        ''' 'e'. A length key marks a single-file torrent and a files list a multi-file one; name is
        ''' the file's path in the first case and the root folder in the second.
        ''' </summary>
        Private Shared Sub ParseInfoDictionary(ByRef bencodedStream As BinaryReader, ByRef torrentInfo As Torrent)
            ' Open info and check
            If Chr(bencodedStream.Read) <> "d"c Then
                Throw New BencodingException(String.Format("Invalid torrent file."))
            End If

            Dim len As Long = -1 ' init to -1 so we can see if the key length was found
            Dim path As String = Nothing
            Dim md5 As String = Nothing
            Do While bencodedStream.PeekChar <> -1 AndAlso Chr(bencodedStream.PeekChar) <> "e"c
                Dim element As IBElement = BencodeDecoder.ReadElement(bencodedStream)

                Select Case element.Type
                    Case BencodingTypes.BString
                        Dim valText As String = DirectCast(element, BString).Content
                        Select Case valText
                            Case "pieces"
                                ' The pieces value is read by ParsePieces straight from the stream
                                ' as 20-byte hashes instead of through BencodeDecoder.
                                ParsePieces(bencodedStream, torrentInfo)
                            Case "piece length"
                                torrentInfo._PieceLength = BencodeDecoder.ReadInteger(bencodedStream).Content
                            Case "private"
                                ' Any nonzero integer counts as private.
                                torrentInfo._IsPrivate = BencodeDecoder.ReadInteger(bencodedStream).Content <> 0
                            Case "name"
                                path = BencodeDecoder.ReadString(bencodedStream).Content
                            Case "length"
                                len = BencodeDecoder.ReadInteger(bencodedStream).Content
                            Case "md5sum"
                                md5 = BencodeDecoder.ReadString(bencodedStream).Content
                            Case "files"
                                Dim files As BList = BencodeDecoder.ReadList(bencodedStream)
                                ' Each entry of files must be a dictionary; keys other than path,
                                ' length and md5sum are ignored, and every entry is added even
                                ' when some of those keys are absent, leaving those fields unset.
                                For Each file As IBElement In files
                                    Dim ContentFileInfo As New ContentFileInfo
                                    For Each fInfo As KeyValuePair(Of BString, IBElement) In DirectCast(file, BDictionary)
                                        Select Case fInfo.Key.Content
                                            Case "path"
                                                Dim pathDir As BList = DirectCast(fInfo.Value, BList)
                                                ' The path list is joined with backslashes into one
                                                ' relative path, e.g. ["dir", "sub", "a.txt"] gives
                                                ' dir\sub\a.txt, and a one-element list gives just
                                                ' that name.
                                                For i As Integer = 0 To pathDir.Count - 1
                                                    If i = pathDir.Count - 1 Then
                                                        ContentFileInfo._Path += pathDir(i).ToString
                                                    Else
                                                        ContentFileInfo._Path += pathDir(i).ToString & "\"
                                                    End If
                                                Next i
                                            Case "length"
                                                ContentFileInfo._Length = DirectCast(fInfo.Value, BInteger).Content
                                            Case "md5sum"
                                                ContentFileInfo._Md5Sum = fInfo.Value.ToString
                                        End Select
                                    Next
                                    torrentInfo._Contents.Add(ContentFileInfo)
                                Next
                        End Select
                End Select
            Loop

            ' The -1 sentinel survives only if no length key appeared at the info level; per-file
            ' lengths inside files never touch len.
            If len <> -1 Then
                ' Single file
                torrentInfo._Contents.Add(New ContentFileInfo With {._Length = len, ._Md5Sum = md5, ._Path = path})
            Else
                ' Multifile - root is the path
                torrentInfo._FilePath = path
            End If

            ' Consumes the info dictionary's closing 'e' so that the caller's infoEndPos includes
            ' it in the hashed bytes.
            If Chr(bencodedStream.Read) <> "e"c Then
                Throw New BencodingException(String.Format("Invalid torrent file."))
            End If
        End Sub

        ''' <summary>
        ''' Reads the pieces byte string by hand: the decimal length prefix up to ':', then that
        ''' many bytes split into 20-byte SHA-1 piece hashes, each stored in file order as 40
        ''' uppercase hex characters.
        ''' </summary>
        Private Shared Sub ParsePieces(ByRef bencodedStream As BinaryReader, ByRef torrentInfo As Torrent)
            Try
                Dim builder As New StringBuilder()
                Do While bencodedStream.PeekChar <> -1 AndAlso Chr(bencodedStream.PeekChar) <> ":"c
                    builder.Append(bencodedStream.ReadChar)
                Loop

                If Chr(bencodedStream.Read) <> ":"c Then
                    Throw New BencodingException(String.Format("Invalid bencoded string at index {0} in stream: missing ':'.", bencodedStream.BaseStream.Position))
                End If

                ' An empty or non-numeric prefix makes Convert.ToInt64 throw, and the final Catch
                ' turns that into a BencodingException carrying the stream position.
                Dim length As Long = Convert.ToInt64(builder.ToString)

                ' Only whole hashes are accepted, e.g. 60 bytes passes as 3 hashes while 50 is
                ' rejected.
                If length Mod 20 <> 0 Then
                    Throw New BencodingException(String.Format("Invalid torrent file: pieces length is invalid."))
                End If

                ' Runs length/20 times: for 60 bytes the bound is 60/20-1 = 2, giving i = 0, 1, 2;
                ' a zero length runs no iterations.
                For i As Double = 0 To (length / 20) - 1
                    Dim pieceHash As Byte() = bencodedStream.ReadBytes(20)
                    ' ReadBytes returns fewer than 20 bytes when the stream ends early, which is
                    ' treated as a truncated pieces string.
                    If pieceHash.Length <> 20 Then
                        Throw New BencodingException(String.Format("Invalid torrent file: pieces length is invalid."))
                    End If
                    torrentInfo._PieceHashes.Add(BitConverter.ToString(pieceHash).Replace("-", ""))
                Next
            Catch ex As BencodingException
                Throw
            Catch ex As Exception
                Throw New BencodingException(
                    String.Format("Invalid bencoded string at index {0} in stream.", bencodedStream.BaseStream.Position))
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' One tracker URL plus the results of its last Scrape; the counts keep their earlier values
    ''' until a later successful scrape overwrites them.
    ''' </summary>
    Public Class Tracker
        Private ReadOnly _url As String
        ''' <summary>
        ''' Cleared at the start of each Scrape, then set from a thrown exception's message, an
        ''' empty body, or the tracker's own failure reason.
        ''' </summary>
        Private _failureReason As String

        Private _seeders As Long
        Friend _Downloaded As Long
        Friend _Leechers As Long
        Private _name As String

        Public ReadOnly Property Url As String
            Get
                Return _url
            End Get
        End Property

        Public ReadOnly Property FailureReason As String
            Get
                Return _failureReason
            End Get
        End Property

#Region "Scrape Response"
        Public ReadOnly Property Seeders As Long
            Get
                Return _seeders
            End Get
        End Property

        Public ReadOnly Property Downloaded As Long
            Get
                Return _Downloaded
            End Get
        End Property

        Public ReadOnly Property Leechers As Long
            Get
                Return _Leechers
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property
#End Region

        Public Sub New(ByVal tUrl As String)
            Me._url = tUrl
        End Sub

        ''' <summary>
        ''' Shows the failure reason when the last scrape recorded one, otherwise the seeder and
        ''' leecher counts, which read 0 before any scrape has filled them.
        ''' </summary>
        Public Overrides Function ToString() As String
            If _failureReason IsNot Nothing Then
                Return String.Format("{0} -- e: {1}", Me.Url, Me._failureReason)
            Else
                Return String.Format("{0} -- s: {1} - l: {2}", Me.Url, Me.Seeders, Me.Leechers)
            End If
        End Function

        Public Async Function Scrape(ByVal urlEncodedInfoHash As String) As Task(Of Boolean)
            Dim request As HttpWebRequest
            Me._failureReason = Nothing
            If Me._url.StartsWith("http://") Then
                If Me._url.Substring(Me._url.LastIndexOf("/", StringComparison.InvariantCulture) + 1).StartsWith("announce", StringComparison.Ordinal) Then
                    Dim segStart As Integer = Me._url.LastIndexOf("/", StringComparison.InvariantCulture) + 1
                    ' Swaps the announce prefix of the last segment for scrape and keeps the rest;
                    ' e.g. a path ending /tracker/announce.php?k=1 becomes
                    ' /tracker/scrape.php?k=1, and info_hash is then joined with & because a ? is
                    ' already present.
                    Dim scrapeUrl As String = Me._url.Substring(0, segStart) & "scrape" & Me._url.Substring(segStart + "announce".Length)
                    request = WebRequest.CreateHttp(String.Format("{0}{1}info_hash={2}&count=1", scrapeUrl, If(scrapeUrl.Contains("?"), "&", "?"), urlEncodedInfoHash))
                    request.Timeout = 5000
                    request.Method = "GET"
                    request.ContentType = "application/x-www-form-urlencoded"
                Else
                    Return False
                End If
            Else
                Return False
            End If

            Dim response As Byte()
            Try
                Dim responseTask = request.GetResponseAsync()
                ' Timeout does not bound GetResponseAsync, so the request is raced against a delay
                ' of the same 5000 ms; if the delay wins, Abort makes the awaited task fail and
                ' the Catch records its message.
                If Await Task.WhenAny(responseTask, Task.Delay(request.Timeout)) IsNot responseTask Then
                    request.Abort()
                End If
                Using res = Await responseTask, reader As New BinaryReader(res.GetResponseStream)
                    ' Only a positive Content-Length leads to the body being copied; a zero or
                    ' unreported length (-1) leaves response as Nothing and ends in the Empty
                    ' response failure.
                    If CType(res, HttpWebResponse).ContentLength > 0 Then
                        Using buffer As New MemoryStream()
                            reader.BaseStream.CopyTo(buffer)
                            response = buffer.ToArray()
                        End Using
                    End If
                End Using
            Catch ex As Exception
                Me._failureReason = ex.Message
                Return False
            End Try

            If response Is Nothing Then
                Me._failureReason = "Empty response."
                Return False
            End If
            ' Decode's result is walked as a sequence of dictionaries; the files entry maps each
            ' info hash to its counts, and when several hashes come back the last one read wins.
            Dim list = BencodeDecoder.Decode(New MemoryStream(response))
            If list Is Nothing Then
                Return False
            End If
            For Each element As BDictionary In list
                For Each element2 As KeyValuePair(Of BString, IBElement) In element
                    Select Case element2.Key.Content
                        Case "files"
                            For Each element3 As KeyValuePair(Of BString, IBElement) In DirectCast(element2.Value, BDictionary)
                                For Each element4 As KeyValuePair(Of BString, IBElement) In DirectCast(element3.Value, BDictionary)
                                    Select Case element4.Key.Content
                                        Case "complete"
                                            Me._seeders = CType(element4.Value, BInteger).Content
                                        Case "downloaded"
                                            Me._Downloaded = CType(element4.Value, BInteger).Content
                                        Case "incomplete"
                                            Me._Leechers = CType(element4.Value, BInteger).Content
                                        Case "name"
                                            Me._name = CType(element4.Value, BString).Content
                                    End Select
                                Next
                            Next
                        ' A tracker-reported failure still reaches the True below, so
                        ' FailureReason rather than the return value tells it apart.
                        Case "failure reason"
                            Me._failureReason = element2.Value.ToString()
                    End Select
                Next
            Next
            Return True
        End Function
    End Class
End Namespace
