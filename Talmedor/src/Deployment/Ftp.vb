' Wraps FtpWebRequest calls for one server, whose URL and credentials come from the
' ServerInformation given to the constructor. ListDirectory sends LIST and turns each reply line
' into an FtpLineResult by trying three regular-expression layouts in turn. Both download methods
' call it to learn a file's size when the caller passes none, matching the server URL plus each
' listed name against the requested path. Downloads read the response in chunks, raise progress
' events, and poll the shared CancelDownload flag before every read, clearing it when they stop.
' Failures inside the request blocks come back as False or -1, but DownloadFile and GetFileSize
' catch only WebException, so other errors there reach the caller.
#Region "Option/Import statements"

Option Explicit On
Option Strict Off

Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Talmedor.Deployment.Enums
Imports Talmedor.Deployment.EventArguments
Imports Talmedor.FileSystem

#End Region

Namespace Deployment

    ''' <summary>
    ''' Each method builds its own FtpWebRequest, so calls share only _serverInfo and the cancel
    ''' flag. If two downloads run at once on one instance, both see one cancel request, and
    ''' whichever polls first clears it while the other keeps going.
    ''' </summary>
    Public Class Ftp

#Region "Regular expressions"
        ''' <summary>
        ''' Matches a Unix listing line that shows a time instead of a year, anchored at both ends.
        ''' For example, drwxr-xr-x 2 owner group 4096 Mar 5 14:07 docs gives dir d, size 4096,
        ''' month Mar, day 5, hour 14, minutes 07 and name docs. The link-count column is matched
        ''' but not captured, and name takes the rest of the line, spaces included.
        ''' </summary>
        Private ReadOnly _unixStyle As New _
            Regex(
                "^(?<dir>[-dl])(?<ownerSec>[-r][-w][-x])(?<groupSec>[-r][-w][-x])(?<everyoneSec>[-r][-w][-x])\s+(?:\d+)\s+" _
                & "(?<owner>\w+)\s+(?<group>\w+)\s+(?<size>\d+)\s+(?<month>\w+)\s+(?<day>\d{1,2})\s+" _
                & "(?<hour>\d{1,2}):(?<minutes>\d{1,2})\s+" & "(?<name>.*)$", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Matches the Unix layout that has a word such as a year where the time would be. The year
        ''' group accepts only word characters, and ParseMatch converts it with CInt.
        ''' </summary>
        Private ReadOnly _unixYearStyle As New _
            Regex(
                "(?<dir>[-dl])(?<ownerSec>)[-r][-w][-x]" & "(?<groupSec>)[-r][-w][-x]" & "(?<everyoneSec>)[-r][-w][-x]" _
                & "\s+(?:\d+)\s+(?<owner>\w+)\s+(?<group>\w+)\s+" & "(?<size>\d+)\s+(?<month>\w+)\s+(?<day>\d{1,2})\s+" _
                & "(?<year>\w+)\s+(?<name>.*)$", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Matches DOS-style listings: month-day-two-digit-year, a 12-hour time with am or pm, then
        ''' either &lt;dir&gt; for a folder or a byte size, then the name. On a folder line the size
        ''' group stays empty.
        ''' </summary>
        Private ReadOnly _winStyle As New _
            Regex(
                "^(?<month>\d{1,2})-(?<day>\d{1,2})-(?<year>\d{1,2})\s+(?<hour>\d{1,2}):(?<minutes>\d{1,2})(?<ampm>am|pm)" _
                & "\s+(?<dir>[<]dir[>])?\s+(?<size>\d+)?\s+" & "(?<name>.*)$", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Supplies the URL listed by ListDirectory and the user name and password sent with every
        ''' request; it is set once in the constructor.
        ''' </summary>
        Private ReadOnly _serverInfo As ServerInformation

        Public Sub New(serverInfo As ServerInformation)
            _serverInfo = serverInfo
        End Sub
#End Region

        ''' <summary>
        ''' Sends LIST to the server URL and appends one parsed entry per reply line to result,
        ''' creating the list when the caller passes Nothing. Any exception makes it return False,
        ''' including a timeout or the exception ParseFtpLine throws for an unrecognised line, and
        ''' entries added before the failure stay in result.
        ''' </summary>
        Public Function ListDirectory(ByRef result As IList(Of FtpLineResult)) As Boolean
            Try
                Dim request As FtpWebRequest = DirectCast(WebRequest.Create(_serverInfo.Url), FtpWebRequest)
                request.Credentials = New NetworkCredential(_serverInfo.UserName, _serverInfo.Password)
                request.Timeout = 5000
                request.Method = "LIST"
                If result Is Nothing Then
                    result = New List(Of FtpLineResult)
                End If
                Using response As FtpWebResponse = DirectCast(request.GetResponse, FtpWebResponse)
                    Dim stream As New StreamReader(response.GetResponseStream)
                    ' Reads until the stream ends, so an empty listing adds nothing and still
                    ' returns True.
                    Do While Not stream.EndOfStream
                        result.Add(ParseFtpLine(stream.ReadLine))
                    Loop
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Downloads a remote file in ASCII transfer mode and appends its text to result, which is
        ''' not cleared first, so existing content stays in front. Returns True when the stream
        ''' ends, and False on cancellation or on any exception inside the Try block; text already
        ''' appended stays in result.
        ''' </summary>
        Function DownloadTextFile(remoteFilePath As String, ByRef result As String, _
                                  Optional remoteFileSize As ULong = 0, Optional chunkSize As UInteger = 4096, _
                                  Optional convertLfToCrLf As Boolean = True) As Boolean
            ' WebRequest.Create yields an FtpWebRequest only for an ftp URI; any other scheme
            ' makes this DirectCast throw, outside the Try block.
            Dim reqFtp As FtpWebRequest = DirectCast(WebRequest.Create(remoteFilePath), FtpWebRequest)
            reqFtp.Credentials = New NetworkCredential(_serverInfo.UserName, _serverInfo.Password)
            reqFtp.KeepAlive = True
            reqFtp.Proxy = Nothing
            reqFtp.Timeout = 5000
            reqFtp.UsePassive = True
            ' False selects ASCII transfer mode, whereas DownloadFile uses binary.
            reqFtp.UseBinary = False
            reqFtp.Method = "RETR"
            ' Without a size from the caller, the server URL's listing is searched for an entry
            ' whose name appended to that URL equals remoteFilePath exactly. The last such entry
            ' wins, and if the listing fails or nothing matches, the size stays 0; the size only
            ' feeds the progress event.
            If remoteFileSize = 0 Then
                Dim directoryList As New List(Of FtpLineResult)
                If ListDirectory(directoryList) Then
                    For Each line As FtpLineResult In directoryList
                        If _serverInfo.Url & line.Name = remoteFilePath Then
                            remoteFileSize = CULng(line.Size)
                        End If
                    Next
                End If
            End If
            Dim remoteFile As New FileInformation(remoteFilePath)
            Try
                Using response As FtpWebResponse = DirectCast(reqFtp.GetResponse, FtpWebResponse)
                    Using stream As Stream = response.GetResponseStream()
                        ' New Byte(chunkSize - 1) allocates chunkSize bytes, 4096 by default.
                        Dim buffer As Byte() = New Byte(chunkSize - 1) {}
                        Dim readDataCount As ULong
                        Dim lastByte As Byte
                        Do
                            ' The flag is checked before each read and reset to False once
                            ' honoured, so a later download starts uncancelled; a flag set while
                            ' nothing is downloading cancels the next download at its first check.
                            If CancelDownload Then
                                CancelDownload = False
                                reqFtp.Abort()
                                response.Close()
                                Return False
                            End If
                            readDataCount = CULng(stream.Read(buffer, 0, buffer.Length))
                            ' Continue Do jumps to the Loop While test, which is false at zero, so
                            ' a zero-byte read ends the loop without raising a progress event.
                            If readDataCount = 0 Then
                                Continue Do
                            End If
                            ' A short read shrinks the buffer so the conversion below walks only
                            ' the bytes just read; the shrunk buffer also caps every later read at
                            ' that size.
                            If readDataCount < chunkSize Then
                                ReDim Preserve buffer(CInt(readDataCount) - 1)
                            End If
                            ' Each byte becomes one character through Chr rather than being
                            ' decoded through an Encoding.
                            Dim convertedBuffer As New StringBuilder(buffer.Length)
                            For i As UInteger = 0 To buffer.Length - 1
                                ' A lone LF becomes CRLF, while an LF already preceded by CR is
                                ' kept. For example, the bytes "a", LF, "b" become "a" CRLF "b".
                                ' An LF at the very start of a chunk is checked against the last
                                ' byte of the previous chunk.
                                If buffer(i) = 10 And convertLfToCrLf Then
                                    If i > 0 Then
                                        If buffer(i - 1) <> 13 Then
                                            convertedBuffer.Append(vbCrLf)
                                        Else
                                            convertedBuffer.Append(Chr(buffer(CInt(i))))
                                        End If
                                    ElseIf lastByte <> 13 Then
                                        convertedBuffer.Append(vbCrLf)
                                    Else
                                        convertedBuffer.Append(Chr(buffer(CInt(i))))
                                    End If
                                Else
                                    convertedBuffer.Append(Chr(buffer(CInt(i))))
                                End If
                            Next
                            ' Kept so that an LF opening the next chunk can be checked against a
                            ' CR ending this one; it starts at 0, so an LF as the file's first
                            ' byte becomes CRLF.
                            lastByte = buffer(buffer.Length - 1)
                            result = result & convertedBuffer.ToString
                            ' Reports this chunk's byte count alone, not a running total, together
                            ' with the size found above and empty save-path and speed strings.
                            RaiseEvent DownloadedNrOfBytesText(Me, _
                                                               New DownloadEventArgs(readDataCount, remoteFileSize, _
                                                                                     remoteFile.NameAndExtension, _
                                                                                     String.Empty, String.Empty))
                        Loop While readDataCount <> 0
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Raised once per non-empty chunk during DownloadTextFile.
        ''' </summary>
        Event DownloadedNrOfBytesText(sender As Object, e As DownloadEventArgs)

        '' <param name="remoteFilePath">Full path to the file on the FTP-Server.</param>
        '' <param name="clientSavePath">Path where the file will be saved. [OPTIONAL]</param>
        ''
        '' <returns>Boolean value, either true or false.</returns>
        Public Function DownloadFile(remoteFilePath As String, Optional clientSavePath As String = Nothing, _
                              Optional ByVal remoteFileSize As ULong = 0, Optional chunkSize As UInteger = 4096) As _
            Boolean
            ' With no save path given, the file lands in the folder that holds the running
            ' assembly.
            If String.IsNullOrWhiteSpace(clientSavePath) Then
                clientSavePath = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
            End If
            ' One trailing backslash is dropped because the file path is later built as folder,
            ' backslash, name; for example, C:\Temp\ becomes C:\Temp.
            If clientSavePath.EndsWith("\") Then
                clientSavePath = clientSavePath.Remove(clientSavePath.LastIndexOf("\", StringComparison.Ordinal))
            End If
            Dim reqFtp As FtpWebRequest = DirectCast(WebRequest.Create(remoteFilePath), FtpWebRequest)
            reqFtp.Credentials = New NetworkCredential(_serverInfo.UserName, _serverInfo.Password)
            reqFtp.KeepAlive = True
            reqFtp.Proxy = Nothing
            reqFtp.Timeout = 5000
            reqFtp.UsePassive = True
            ' Binary mode keeps the bytes unchanged, which suits writing them through
            ' BinaryWriter.
            reqFtp.UseBinary = True
            reqFtp.Method = "RETR"
            '' Because there's no ContentLength for requesting a file, except when using SIZE method ->
            '' :(80:"C:\ProgramData\Gigabyte\@BIOS\AUTOBACK.BIN"
            '' :(80:113 "\n" expected, received none:
            '' 550 C:\ProgramData\Gigabyte\@BIOS\AUTOBACK.BIN: The system cannot find the file specified.
            '' The ftp server doesn't want to return a correct SIZE response -> SIZE method code throws an exception.
            '' But: C:\WINDOWS -> even gives a correct size when using FTP.GetFileSize -> legit.
            If remoteFileSize = 0 Then
                ' Same lookup as in DownloadTextFile: server URL plus name must equal
                ' remoteFilePath exactly, the last match wins, and the size stays 0 if none
                ' matches.
                Dim directoryList As New List(Of FtpLineResult)
                If ListDirectory(directoryList) Then
                    For Each line As FtpLineResult In directoryList
                        If _serverInfo.Url & line.Name = remoteFilePath Then
                            remoteFileSize = CULng(line.Size)
                        End If
                    Next
                End If
            End If
            Dim remoteFile As New FileInformation(remoteFilePath)
            ' The folder is created before the request so the FileStream below can open;
            ' CreateDirectory also builds missing parent folders.
            If Not Directory.Exists(clientSavePath) Then
                Directory.CreateDirectory(clientSavePath)
            End If
            ' Only WebException is caught below, so an IOException from opening or writing the
            ' local file reaches the caller.
            Try
                ' FileMode.Create overwrites any existing file of that name, and FileShare.Read
                ' lets other readers open it while it is being written.
                Using fileIO As New FileStream(clientSavePath & "\" & remoteFile.NameAndExtension, FileMode.Create, _
                                               FileAccess.Write, FileShare.Read)
                    Using bw As New BinaryWriter(fileIO)
                        Using response As FtpWebResponse = DirectCast(reqFtp.GetResponse(), FtpWebResponse)
                            Using stream As Stream = response.GetResponseStream()
                                Dim buffer As Byte() = New Byte(chunkSize - 1) {}
                                Dim readDataCount As ULong
                                ' Counts bytes since the last progress event, not since the start.
                                Dim totalDownload As ULong = 0
                                Dim sw As New Stopwatch
                                sw.Start()
                                Do
                                    ' The writer is closed first so the file handle is released
                                    ' before the partial file is deleted; the flag is reset as in
                                    ' DownloadTextFile.
                                    If CancelDownload Then
                                        CancelDownload = False
                                        bw.Close()
                                        reqFtp.Abort()
                                        response.Close()
                                        Dim deletedFile As New FileInfo(clientSavePath & "\" & remoteFile.NameAndExtension)
                                        deletedFile.Delete()
                                        Return False
                                    End If
                                    readDataCount = CULng(stream.Read(buffer, 0, buffer.Length))
                                    ' A zero-byte read ends the loop through the Loop While test.
                                    If readDataCount = 0 Then Continue Do
                                    If readDataCount < chunkSize Then
                                        ReDim Preserve buffer(CInt(readDataCount) - 1)
                                    End If
                                    ' Writes only readDataCount bytes, so the buffer shrink above
                                    ' does not change what is written.
                                    bw.Write(buffer, 0, CInt(readDataCount))
                                    ' Progress is raised at most about once per second. The bytes
                                    ' gathered since the last event are reported both as the first
                                    ' figure and, through ByteValueConverter with a /s suffix, as
                                    ' a speed, and then the counter and stopwatch restart. For
                                    ' example, three 4096-byte chunks in one window give 12288,
                                    ' shown as 12.00 kB/s.
                                    If sw.ElapsedMilliseconds >= 1000 Then
                                        totalDownload += readDataCount
                                        RaiseEvent DownloadedNrOfBytes(Me, _
                                                                       New DownloadEventArgs(totalDownload, _
                                                                                             remoteFileSize, _
                                                                                             remoteFile. _
                                                                                             NameAndExtension, _
                                                                                             clientSavePath, _
                                                                                             ByteValueConverter( _
                                                                                                 totalDownload) & _
                                                                                             "/s"))
                                        totalDownload = 0
                                        sw.Restart()

                                    Else
                                        totalDownload += readDataCount
                                    End If
                                Loop While readDataCount <> 0
                            End Using
                        End Using
                    End Using
                End Using
                Return True
            Catch wex As WebException
                ' A WebException removes the partial local file; an error while deleting is
                ' swallowed so that False is still returned.
                Try
                    File.Delete(clientSavePath & "\" & remoteFile.NameAndExtension)
                Catch
                End Try
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Raised by DownloadFile at most once per timing window of at least one second.
        ''' </summary>
        Event DownloadedNrOfBytes(sender As Object, e As DownloadEventArgs)

#Region "Utilities"
        ''' <summary>
        ''' Parses a line from FTP's LIST function.
        ''' </summary>
        ''' <param name="line"> A single line from the LIST function.</param>
        ''' <returns>Returns the parsed values into an FtpLineResult object.</returns>
        Private Function ParseFtpLine(line As String) As FtpLineResult
            ' The layouts are tried as Unix-with-time, Windows, then Unix-with-year, and the first
            ' match wins. The two Unix patterns cannot both match one line, because the year slot
            ' takes only word characters and a time contains a colon.
            Dim match = _unixStyle.Match(line)
            If match.Success Then
                Return ParseMatch(match.Groups, FtpDirectoryListTypes.Unix, line)
            End If

            match = _winStyle.Match(line)
            If match.Success Then
                Return ParseMatch(match.Groups, FtpDirectoryListTypes.Windows, line)
            End If

            match = _unixYearStyle.Match(line)
            If match.Success Then
                Return ParseMatch(match.Groups, FtpDirectoryListTypes.UnixYear, line)
            End If

            ' This exception ends the whole ListDirectory call with False.
            Throw New Exception("Invalid line format")
        End Function

        ''' <summary>
        ''' Parses the output (match) from calling an Regex.Match.
        ''' </summary>
        ''' <param name="matchGroups">The .Match method from an Regex object filled with values gathered from MatchGroup(...).</param>
        ''' <param name="type">The type of FTP listing style.</param>
        ''' <returns>The led out FtpLineResult object.</returns>
        Private Function ParseMatch(matchGroups As GroupCollection, type As FtpDirectoryListTypes, line As String) As _
            FtpLineResult
            ' For Unix lines the dir group holds one character, where d marks a folder and - or l
            ' do not. For Windows lines it holds either <dir> or nothing, and the comparison below
            ' ignores case.
            Dim dirString As String
            If type = FtpDirectoryListTypes.Unix Or type = FtpDirectoryListTypes.UnixYear Then
                dirString = "d"
            Else
                dirString = "<dir>"
            End If
            Dim timeStamp As DateTime
            Select Case type
                ' Time-style Unix lines carry no year, so the current local year is used; Mar 5
                ' 14:07 becomes March 5 of this year at 14:07:00. An unknown month name gives 0
                ' from MonthStrToValue, which the DateTime constructor rejects with an exception.
                Case FtpDirectoryListTypes.Unix
                    timeStamp = _
                        New DateTime(My.Computer.Clock.LocalTime.Year, MonthStrToValue(matchGroups("month").Value), _
                                     CInt(matchGroups("day").Value), CInt(matchGroups("hour").Value), _
                                     CInt(matchGroups("minutes").Value), 0)
                ' Year-style lines give only a date, so the time is midnight.
                Case FtpDirectoryListTypes.UnixYear
                    timeStamp =
                        New DateTime(CInt(matchGroups("year").Value), MonthStrToValue(matchGroups("month").Value), _
                                     CInt(matchGroups("day").Value))
                ' Two-digit years are widened with the invariant calendar's ToFourDigitYear. The
                ' 12-hour clock maps to 24 hours as hour Mod 12, plus 12 for pm: 12AM gives 0,
                ' 12PM gives 12 and 02PM gives 14.
                Case FtpDirectoryListTypes.Windows
                    timeStamp =
                        New DateTime(CultureInfo.InvariantCulture.Calendar.ToFourDigitYear(CInt(matchGroups("year").Value)), _
                                     CInt(matchGroups("month").Value), _
                                     CInt(matchGroups("day").Value), _
                                     (CInt(matchGroups("hour").Value) Mod 12) + _
                                     If(matchGroups("ampm").Value.Equals("pm", StringComparison.OrdinalIgnoreCase), 12, 0), _
                                     CInt(matchGroups("minutes").Value), 0)
            End Select

            ' Size is parsed only for entries that are not folders, which keeps Long.Parse away
            ' from the empty size group of a Windows <dir> line; folders get 0.
            Dim dSize As Long = 0
            Dim isDirectory = matchGroups("dir").Value.Equals(dirString, StringComparison.InvariantCultureIgnoreCase)
            If Not isDirectory Then
                dSize = Long.Parse(matchGroups("size").Value)
            End If

            ' The Friend backing fields are set directly because FtpLineResult exposes only
            ' read-only properties.
            Return _
                New FtpLineResult _
                    With {
                        ._Type = type,
                        ._IsDirectory = isDirectory,
                        ._LineResponse = line,
                        ._Name = matchGroups("name").Value,
                        ._Size = dSize,
                        ._TimeStamp = timeStamp
                    }
        End Function

        ''' <summary>
        ''' Returns the value of a String representing a month.
        ''' </summary>
        ''' <param name="month">Short version of the month's name.</param>
        ''' <returns>Value of the month or 0 if invalid format.</returns>
        Private Function MonthStrToValue(month As String) As UInteger
            ' Only the three-letter English abbreviations as written here are recognised; any
            ' other text falls to 0.
            Select Case month
                Case "Jan"
                    Return 1
                Case "Feb"
                    Return 2
                Case "Mar"
                    Return 3
                Case "Apr"
                    Return 4
                Case "May"
                    Return 5
                Case "Jun"
                    Return 6
                Case "Jul"
                    Return 7
                Case "Aug"
                    Return 8
                Case "Sep"
                    Return 9
                Case "Oct"
                    Return 10
                Case "Nov"
                    Return 11
                Case "Dec"
                    Return 12
                Case Else
                    Return 0
            End Select
        End Function
#End Region

#Region "Router/UI functions"
        ''' <summary>
        ''' Asks for the size with the SIZE command and returns the reply's ContentLength. A
        ''' WebException, such as a server refusing SIZE, gives -1, while other exceptions reach the
        ''' caller.
        ''' </summary>
        Function GetFileSize(remotefilePath As String) As Long
            Try
                Dim request As FtpWebRequest = DirectCast(WebRequest.Create(remotefilePath), FtpWebRequest)
                request.Credentials = New NetworkCredential(_serverInfo.UserName, _serverInfo.Password)
                request.Timeout = 5000
                request.Method = "SIZE"
                Using response As FtpWebResponse = DirectCast(request.GetResponse, FtpWebResponse)
                    Return response.ContentLength
                End Using
            Catch ex As WebException
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' Formats a byte count with binary thresholds: below 1024 as Bytes, then kB, MB and GB,
        ''' dividing by 1024 at each step, in the current thread culture with two decimals from kB
        ''' up. For example, 1536 with a total of 3145728 gives 1.50 kB / 3.00 MB in an English
        ''' culture, and a total of 0 leaves out the second part.
        ''' </summary>
        Function ByteValueConverter(byteValue As ULong, Optional ofTotalByteValue As ULong = 0) As String
            Dim returner As String = Nothing
            Dim singleByteReturner As String
            If byteValue >= 1024 Then
                If byteValue >= 1048576 Then
                    If byteValue >= 1073741824 Then
                        singleByteReturner = "" & (byteValue/1024/1024/1024).ToString("n2", _
                                                                                      Thread.CurrentThread.CurrentCulture) _
                                             & " GB"
                        
                    Else
                        singleByteReturner = "" & (byteValue/1024/1024).ToString("n2", Thread.CurrentThread.CurrentCulture) _
                                             & " MB"

                    End If
                Else
                    singleByteReturner = "" & (byteValue/1024).ToString("n2", Thread.CurrentThread.CurrentCulture) & " kB"

                End If
            Else
                ' The n format takes its number of decimals from the culture.
                singleByteReturner = "" & byteValue.ToString("n", Thread.CurrentThread.CurrentCulture) & " Bytes"

            End If
            If ofTotalByteValue <> 0 Then
                If ofTotalByteValue >= 1024 Then
                    If ofTotalByteValue >= 1048576 Then
                        If ofTotalByteValue >= 1073741824 Then
                            returner = "" & (ofTotalByteValue/1024/1024/1024).ToString("n2", _
                                                                                       Thread.CurrentThread.CurrentCulture) _
                                       & " GB"

                        Else
                            returner = "" & (ofTotalByteValue/1024/1024).ToString("n2", Thread.CurrentThread.CurrentCulture) _
                                       & " MB"

                        End If
                    Else
                        returner = "" & (ofTotalByteValue/1024).ToString("n2", Thread.CurrentThread.CurrentCulture) &
                                   " kB"

                    End If
                Else
                    returner = "" & ofTotalByteValue.ToString("n", Thread.CurrentThread.CurrentCulture) & " Bytes"

                End If

            End If
            ' returner stays Nothing only when ofTotalByteValue is 0, since every other branch
            ' assigns a non-empty string.
            If returner = Nothing Then
                Return singleByteReturner
            Else
                Return singleByteReturner & " / " & returner
            End If
        End Function
       
#End Region

        ''' <summary>
        ''' Cancel request read by both download methods before each chunk; they set it back to
        ''' False when they act on it.
        ''' </summary>
        Private _CancelDownload As Boolean
        Property CancelDownload As Boolean
            Get
                Return _CancelDownload
            End Get
            Set(value As Boolean)
                _CancelDownload = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Represents an item in a listing
    ''' </summary>
    Public Class FtpLineResult
        ''' <summary>
        ''' The Friend fields let code in this assembly, such as ParseMatch, fill an entry while
        ''' callers can only read it through the properties.
        ''' </summary>
        Friend _Type As FtpDirectoryListTypes
        Public ReadOnly Property Type As FtpDirectoryListTypes
            Get
                Return _Type
            End Get
        End Property

        Friend _Name As String
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        ''' <summary>
        ''' For time-style Unix lines the year is the local year at parse time; year-style lines
        ''' have no time of day.
        ''' </summary>
        Friend _TimeStamp As DateTime
        Public ReadOnly Property TimeStamp As DateTime
            Get
                Return _TimeStamp
            End Get
        End Property

        Friend _IsDirectory As Boolean
        Public ReadOnly Property IsDirectory As Boolean
            Get
                Return _IsDirectory
            End Get
        End Property

        ''' <summary>
        ''' Byte size from the listing, or 0 for a folder.
        ''' </summary>
        Friend _Size As Long
        Public ReadOnly Property Size As Long
            Get
                Return _Size
            End Get
        End Property

        ''' <summary>
        ''' The unparsed listing line, which ToString also returns.
        ''' </summary>
        Friend _LineResponse As String
        Public ReadOnly Property LineResponse As String
            Get
                Return _LineResponse
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return LineResponse
        End Function
    End Class


End Namespace
