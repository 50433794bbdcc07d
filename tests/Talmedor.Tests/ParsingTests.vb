Imports System.IO
Imports System.Text
Imports Talmedor.Deployment
Imports Talmedor.Deployment.Enums
Imports Talmedor.FileSystem
Imports Talmedor.Util
Imports Talmedor.Web.Torrent
Imports Talmedor.Web.Torrent.Bencoding
Imports Talmedor.Web.Usenet
Imports Xunit

''' <summary>
''' Each test builds its parser from an inline string, so every expectation depends only on the
''' literal markup shown in the test.
''' </summary>
Public Class XmlParsingTests
    <Fact>
    Public Sub ReadsUpdateInstructions()
        ' The Version attribute becomes ApplicationVersion, and each Instruction child is kept in
        ' document order.
        Dim xml = "<UpdateInstruction Version=""1.2.3.4""><Message>Please log in again</Message>" &
                  "<Instruction Id=""old.dll"" Type=""1"" /><Instruction Id=""token"" Type=""2"" /></UpdateInstruction>"
        ' ParseToListValue collects every element with the given name and converts each one into
        ' the requested type.
        Dim list = New XmlHelper(xml, False, False).ParseToListValue(Of UpdateInstruction)("UpdateInstruction")
        Dim ui = Assert.Single(list)
        Assert.Equal(New Version(1, 2, 3, 4), ui.ApplicationVersion)
        Assert.Equal("Please log in again", ui.Message)
        Assert.Equal({"old.dll", "token"}, ui.Instructions.Select(Function(i) i.Id).ToArray())
        ' Index 1 is the token instruction, whose Type attribute 2 must map to LogOut.
        Assert.Equal(UpdateInstructions.LogOut, ui.Instructions(1).InstructionType)
    End Sub

    <Fact>
    Public Sub ReadsPathInfoListingsWithMissingAttributesAsDefaults()
        ' The first PathInfo sits inside a nested dir element and the second is a direct child of
        ' files, so both depths must be found. The second has no size, mime or time attributes.
        Dim xml = "<files><dir><PathInfo name=""Near.exe"" size=""1024"" dir=""false"" mime=""application/x-msdownload"" cTime=""0"" lastMod=""86400"" /></dir>" &
                  "<PathInfo name=""Data"" dir=""true"" /></files>"
        Dim list = New XmlHelper(xml, False, False).ParseToListValue(Of RemoteFileInformation)("PathInfo")
        Assert.Equal(2, list.Count)
        Assert.Equal(1024UL, list(0).Size)
        Assert.False(list(0).IsDirectory)
        ' Name drops the extension, so Near.exe splits into Near and .exe.
        Assert.Equal("Near", list(0).Name)
        Assert.Equal(".exe", list(0).Extension)
        ' lastMod is 86400 seconds, which is one day past the Unix epoch, so its UTC date is the
        ' day after the epoch. Converting to UTC keeps the check independent of the local time
        ' zone.
        Assert.Equal(New Date(1970, 1, 2), list(0).LastModifiedTime.ToUniversalTime().Date)
        Assert.True(list(1).IsDirectory)
        ' A missing size falls back to zero, and a name with no dot gives an empty Extension.
        Assert.Equal(0UL, list(1).Size)
        Assert.Equal("Data", list(1).Name)
        Assert.Equal("", list(1).Extension)
    End Sub

    <Fact>
    Public Sub ValuesThatAreMissingOrUnreadable()
        Dim h As New XmlHelper("<r><success>true</success><n>x</n></r>", False, False)
        ' The third argument is the fallback value. It goes unused here because success exists and
        ' reads as True.
        Assert.True(h.ParseToValue(Of Boolean)("success", Enums.XmlEntities.DescendantElement, False))
        Assert.False(h.Contains("blocked", Enums.XmlEntities.DescendantElement))
        ' blocked is absent, so the fallback True is returned instead of an exception.
        Assert.True(h.ParseToValue(Of Boolean)("blocked", Enums.XmlEntities.DescendantElement, True))
        ' An element that exists but can't be converted throws rather than falling back, unlike
        ' the missing case above.
        Assert.ThrowsAny(Of FormatException)(Function() h.ParseToValue(Of Integer)("n", Enums.XmlEntities.Element, 0))
        ' Unclosed markup already fails in the constructor, so the text is parsed when the helper
        ' is built.
        Assert.ThrowsAny(Of Xml.XmlException)(Function() New XmlHelper("<r>", False, False))
    End Sub

    <Fact>
    Public Sub ParsesNzbFilesInTheirDefaultNamespace()
        ' The root declares a default namespace, so every element is namespaced and the parser has
        ' to match names inside that namespace.
        Dim nzb = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                  "<nzb xmlns=""http://www.newzbin.com/DTD/2003/nzb""><head><meta type=""title"">Show</meta></head>" &
                  "<file poster=""me@example.org"" date=""1071674882"" subject=""show.part1.rar (1/2)"">" &
                  "<groups><group>alt.binaries.test</group></groups>" &
                  "<segments><segment bytes=""102394"" number=""1"">a@b</segment><segment bytes=""4501"" number=""2"">c@d</segment></segments></file></nzb>"
        ' ParseNzb reads from a stream, so the text is first encoded as UTF-8 into a MemoryStream.
        Dim article = NzbParser.ParseNzb(New MemoryStream(Encoding.UTF8.GetBytes(nzb)))
        Assert.Equal("Show", Assert.Single(article.MetaTags).Value)
        Dim file = Assert.Single(article.Files)
        Assert.Equal("me@example.org", file.Poster)
        Assert.Equal("alt.binaries.test", Assert.Single(file.Groups).Name)
        ' Count and size are compared together as Long values: two segments, with the first
        ' reporting 102394 from its bytes attribute.
        Assert.Equal({2L, 102394L}, {file.Segments.Count, file.Segments(0).Size}.Select(Function(x) CLng(x)).ToArray())
        ' The segment's inner text becomes its MessageId.
        Assert.Equal("c@d", file.Segments(1).MessageId)
    End Sub
End Class

Public Class TorrentTests
    ''' <summary>
    ''' Joins ASCII text and raw byte arrays into one stream, so binary piece hashes can sit inside
    ''' bencoded text.
    ''' </summary>
    Private Shared Function Bytes(ParamArray parts As Object()) As MemoryStream
        Dim ms As New MemoryStream()
        For Each p In parts
            Dim b = If(TypeOf p Is Byte(), DirectCast(p, Byte()), Encoding.ASCII.GetBytes(CStr(p)))
            ms.Write(b, 0, b.Length)
        Next
        ' Rewinding is needed because the writes leave the position at the end, where the parser
        ' would find no data.
        ms.Position = 0
        Return ms
    End Function

    <Fact>
    Public Sub ParsesASingleFileTorrentAndHashesItsInfo()
        ' Forty bytes, 0 through 39, make two 20-byte piece hashes.
        Dim pieces = Enumerable.Range(0, 40).Select(Function(i) CByte(i)).ToArray()
        ' The info dictionary is kept as its own string so the test can rebuild its exact bytes
        ' for hashing. Its pieces prefix 40 matches the byte array appended after it.
        Dim info = "d6:lengthi12345e4:name8:file.bin12:piece lengthi16384e6:pieces40:"
        ' The trailing ee closes the info dictionary and then the outer dictionary.
        Dim s = Bytes("d8:announce31:http://tracker.example/announce7:comment2:hi13:creation datei86400e4:info", info, pieces, "ee")
        Dim t = TorrentParser.ParseTorrent(CType(s, Stream))
        Assert.Equal("http://tracker.example/announce", t.PrimaryTracker.Url)
        Assert.Equal("hi", t.Comment)
        Assert.Equal(16384L, t.PieceLength)
        ' 40 bytes at 20 bytes per hash gives two hashes.
        Assert.Equal(2, t.PieceHashes.Count)
        ' Each hash is written as uppercase hex with no separators, so bytes 0 to 19 become 00
        ' through 13.
        Assert.Equal("000102030405060708090A0B0C0D0E0F10111213", t.PieceHashes(0))
        Dim f = Assert.Single(t.Contents)
        Assert.Equal("file.bin", f.Path)
        Assert.Equal(12345L, f.Length)
        ' Rebuilds the info dictionary's bytes, including its closing e. The info hash must be the
        ' SHA-1 of exactly these bytes.
        Dim raw = Encoding.ASCII.GetBytes(info).Concat(pieces).Concat(Encoding.ASCII.GetBytes("e")).ToArray()
        ' BitConverter produces dash-separated uppercase hex, so the dashes are removed to match
        ' the parser's format.
        Assert.Equal(BitConverter.ToString(System.Security.Cryptography.SHA1.Create().ComputeHash(raw)).Replace("-", ""), t.InfoHash)
    End Sub

    <Fact>
    Public Sub ListsTheFilesOfAMultiFileTorrent()
        ' In the multi-file form, files is a list of dictionaries whose path is a list of
        ' segments, and name gives the root folder.
        Dim s = Bytes("d4:infod5:filesld6:lengthi3e4:pathl1:a5:b.txteed6:lengthi4e4:pathl5:c.txteee4:name4:root12:piece lengthi1e6:pieces0:ee")
        Dim t = TorrentParser.ParseTorrent(CType(s, Stream))
        Assert.Equal("root", t.FilePath)
        ' Path segments are joined with a backslash, so a and b.txt become a\b.txt.
        Assert.Equal({"a\b.txt", "c.txt"}, t.Contents.Select(Function(c) c.Path).ToArray())
        ' 3 + 4 = 7 bytes in all.
        Assert.Equal(7L, t.Contents.Sum(Function(c) c.Length))
    End Sub

    <Fact>
    Public Sub RejectsMalformedData()
        ' A top-level list is valid bencoding, but ParseTorrent rejects it.
        Assert.Throws(Of BencodingException)(Function() TorrentParser.ParseTorrent(CType(Bytes("l1:ae"), Stream)))
        ' This info dictionary holds only a 3-byte pieces entry and has no name or length, and
        ' parsing it throws BencodingException.
        Assert.Throws(Of BencodingException)(Function() TorrentParser.ParseTorrent(CType(Bytes("d4:infod6:pieces3:abcee"), Stream)))
        ' An integer with no closing e is truncated input.
        Assert.Throws(Of BencodingException)(Function() BencodeDecoder.Decode(Bytes("i12")))
        ' A negative integer inside a nested list survives a round trip: the single decoded
        ' dictionary re-encodes to the input unchanged.
        Dim decoded = BencodeDecoder.Decode(Bytes("d3:keyli-4e3:abcee"))
        Assert.Equal("d3:keyli-4e3:abcee", Assert.Single(decoded).ToBencodedString())
    End Sub
End Class

Public Class ByteSizeTests
    <Fact>
    Public Sub FormatsSizesInBinaryUnits()
        ' Formatting follows the current culture's decimal separator, so the test pins
        ' InvariantCulture and restores the previous culture in Finally.
        Dim previous = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Try
            ' Units step by 1024: 1536 / 1024 = 1.50 kB and 3145728 / 1048576 = 3.00 MB, joined
            ' with a slash.
            Assert.Equal("1.50 kB / 3.00 MB", Talmedor.Web.WebHelper.ByteValueConverter(1536UL, 3145728UL))
            ' With one argument only that value is formatted. Below 1024 it stays in Bytes but
            ' still shows two decimals.
            Assert.Equal("512.00 Bytes", Talmedor.Web.WebHelper.ByteValueConverter(512UL))
            ' A second value of zero drops the slash part: 2147483648 / 1073741824 = 2.00 GB.
            Assert.Equal("2.00 GB", Talmedor.Web.WebHelper.ByteValueConverter(2147483648UL, 0UL))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = previous
        End Try
    End Sub
End Class
