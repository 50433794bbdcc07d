Imports System.IO
Imports System.Text

Namespace Web.Torrent.Bencoding
    ''' <summary>
    ''' Reads bencoded elements from a stream.
    ''' </summary>
    Public NotInheritable Class BencodeDecoder

        ''' <summary>
        ''' Reads every top-level element of the stream.
        ''' </summary>
        Public Shared Function Decode(s As Stream) As List(Of IBElement)
            Dim result As New List(Of IBElement)
            ' Disposing the BinaryReader also closes s, and the reader decodes characters as
            ' UTF-8, its default.
            Using reader As New BinaryReader(s)
                ' PeekChar returns -1 at the end and on a stream that can't seek, so an empty or
                ' non-seekable stream gives an empty list; otherwise elements are read back to
                ' back.
                Do While reader.PeekChar() <> -1
                    result.Add(ReadElement(reader))
                Loop
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Reads the element that starts at the reader's position.
        ''' </summary>
        Public Shared Function ReadElement(reader As BinaryReader) As IBElement
            ' Peeks without consuming, so the chosen reader sees its own marker or, for a string,
            ' its first length digit.
            Dim c = reader.PeekChar()
            If c = -1 Then Throw New BencodingException(String.Format("Unexpected end of stream at index {0}.", reader.BaseStream.Position))
            Select Case ChrW(c)
                Case "i"c
                    Return ReadInteger(reader)
                Case "l"c
                    Return ReadList(reader)
                Case "d"c
                    Return ReadDictionary(reader)
                ' Only strings begin with a digit, since their length prefix comes first, as in
                ' "4:spam".
                Case "0"c To "9"c
                    Return ReadString(reader)
                Case Else
                    Throw New BencodingException(String.Format("Invalid bencoded element at index {0} in stream.", reader.BaseStream.Position))
            End Select
        End Function

        Public Shared Function ReadInteger(reader As BinaryReader) As BInteger
            If reader.ReadChar() <> "i"c Then Throw New BencodingException(String.Format("Invalid bencoded integer at index {0} in stream: missing 'i'.", reader.BaseStream.Position))
            Dim text = ReadUntil(reader, "e"c)
            Dim value As Long
            ' A leading sign is allowed but no spaces: "i-3e" gives -3, "i+3e" and "i03e" give 3,
            ' while "ie" or a value beyond the Long range throws.
            If Not Long.TryParse(text, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, value) Then
                Throw New BencodingException(String.Format("Invalid bencoded integer at index {0} in stream.", reader.BaseStream.Position))
            End If
            Return New BInteger(value)
        End Function

        Public Shared Function ReadString(reader As BinaryReader) As BString
            Dim lengthText = ReadUntil(reader, ":"c)
            Dim length As Integer
            ' NumberStyles.None takes digits only, so a sign or space in the length throws; "0:"
            ' gives an empty string.
            If Not Integer.TryParse(lengthText, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, length) Then
                Throw New BencodingException(String.Format("Invalid bencoded string at index {0} in stream.", reader.BaseStream.Position))
            End If
            ' ReadBytes returns fewer bytes when the stream ends early, which the next check turns
            ' into an error.
            Dim bytes = reader.ReadBytes(length)
            If bytes.Length <> length Then Throw New BencodingException(String.Format("Invalid bencoded string at index {0} in stream: too short.", reader.BaseStream.Position))
            Return New BString(Encoding.UTF8.GetString(bytes))
        End Function

        Public Shared Function ReadList(reader As BinaryReader) As BList
            If reader.ReadChar() <> "l"c Then Throw New BencodingException(String.Format("Invalid bencoded list at index {0} in stream: missing 'l'.", reader.BaseStream.Position))
            Dim result As New BList
            ' Reads elements until the next character is "e"; "le" gives an empty list and
            ' "li1ei2ee" gives 1 and 2.
            Do While reader.PeekChar() <> -1 AndAlso ChrW(reader.PeekChar()) <> "e"c
                result.Add(ReadElement(reader))
            Loop
            ' If the loop stopped at the end of the stream, Read returns -1 and this check throws.
            If reader.Read() <> AscW("e"c) Then Throw New BencodingException(String.Format("Invalid bencoded list at index {0} in stream: missing 'e'.", reader.BaseStream.Position))
            Return result
        End Function

        Public Shared Function ReadDictionary(reader As BinaryReader) As BDictionary
            If reader.ReadChar() <> "d"c Then Throw New BencodingException(String.Format("Invalid bencoded dictionary at index {0} in stream: missing 'd'.", reader.BaseStream.Position))
            Dim result As New BDictionary
            Do While reader.PeekChar() <> -1 AndAlso ChrW(reader.PeekChar()) <> "e"c
                ' Keys go through ReadString, so a key that isn't a bencoded string throws; pairs
                ' keep file order and repeats are kept, so "d3:fooi5ee" gives foo with 5.
                Dim key = ReadString(reader)
                result.Add(New KeyValuePair(Of BString, IBElement)(key, ReadElement(reader)))
            Loop
            If reader.Read() <> AscW("e"c) Then Throw New BencodingException(String.Format("Invalid bencoded dictionary at index {0} in stream: missing 'e'.", reader.BaseStream.Position))
            Return result
        End Function

        ''' <summary>
        ''' Reads characters up to the terminator, which is consumed and not returned.
        ''' </summary>
        Private Shared Function ReadUntil(reader As BinaryReader, terminator As Char) As String
            Dim builder As New StringBuilder()
            Do
                ' The terminator is consumed but not returned, so "42e" yields "42" with the
                ' reader just past the "e"; reaching the end first throws.
                Dim c = reader.Read()
                If c = -1 Then Throw New BencodingException(String.Format("Unexpected end of stream at index {0}: missing '{1}'.", reader.BaseStream.Position, terminator))
                If ChrW(c) = terminator Then Exit Do
                builder.Append(ChrW(c))
            Loop
            Return builder.ToString()
        End Function

    End Class
End Namespace
