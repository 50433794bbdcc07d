Imports System.IO
Imports System.IO.Compression

Namespace Compression
    Public MustInherit Class ZipSupport
        ''' <summary>
        ''' Iterate <paramref name="zipFileName"/> for <paramref name="entryName"/>.
        ''' If found, open stream and return.
        ''' </summary>
        Protected Function GetZipEntryStream(filePath As String, zipFileName As String, entryName As String) As Stream

            ' filePath and zipFileName are joined as plain strings, so filePath must end with a
            ' directory separator.
            Using archive = System.IO.Compression.ZipFile.OpenRead(filePath & zipFileName)
                For Each e In archive.Entries
                    ' Matches the entry's file name only, not its folder path, and the first match
                    ' wins.
                    If e.Name = entryName Then
                        ' The entry is copied to memory so that the archive can be closed here.
                        Dim ms As New MemoryStream
                        Using entryStream = e.Open()
                            entryStream.CopyTo(ms)
                        End Using
                        ms.Position = 0
                        Return ms
                    End If
                Next
            End Using

            Throw New ArgumentException($"The zip file doesn't contain an entry named: {entryName}")

        End Function
        ''' <summary>
        ''' Iterate <paramref name="zipFileName"/> for <paramref name="entryName"/>.
        ''' If found, return true.
        ''' If not found, return false.
        ''' </summary>
        Protected Function ZipContainsEntry(filePath As String, zipFileName As String, entryName As String) As Boolean

            ' Uses the same name-only match as GetZipEntryStream, so both methods agree on whether
            ' an entry exists.
            Using archive = System.IO.Compression.ZipFile.OpenRead(filePath & zipFileName)
                For Each e In archive.Entries

                    If e.Name = entryName Then
                        Return True
                    End If

                Next
            End Using

            Return False

        End Function
    End Class
End Namespace
