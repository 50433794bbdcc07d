' Loads an NZB file or stream fully into a string and hands it to Article for XML parsing; a
' missing file path yields Nothing instead of an exception.
Imports System.IO

Namespace Web.Usenet
    Public Class NzbParser
        Public Shared Function ParseNzb(ByVal fPath As String) As Article
            If IO.File.Exists(fPath) Then
                Using stream As New IO.FileStream(fPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Return ParseNzb(stream)
                End Using
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function ParseNzb(ByRef nzbFileStream As Stream) As Article
            Dim xmlData As String = Nothing
            ' Disposing the StreamReader also closes the passed stream.
            Using reader As New StreamReader(nzbFileStream)
                xmlData = reader.ReadToEnd
            End Using

            Return New Article(xmlData)
        End Function
    End Class
End Namespace
