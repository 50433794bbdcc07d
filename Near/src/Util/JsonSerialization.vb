Imports System.IO
Imports Newtonsoft.Json

Namespace Util
Public NotInheritable Class JsonSerialization

    ''' <summary>
    ''' TypeNameHandling.Auto writes a type name only where the runtime type differs from the
    ''' declared one, and the same settings are used for reading, so such members deserialize to
    ''' their original types.
    ''' </summary>
    Private Shared _jsonSettings = New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto, .Formatting = Formatting.Indented}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' With append True the JSON text is added after the file's existing content; otherwise the
    ''' file is overwritten. A missing file is created.
    ''' </summary>
    Public Shared Sub WriteToJsonFile(Of T As New)(filePath As String, objectToWrite As T, Optional append As Boolean = False)

        Dim textWriter As TextWriter = Nothing
        Try
            Dim output = JsonConvert.SerializeObject(objectToWrite, _jsonSettings)

            textWriter = New StreamWriter(filePath, append)
            textWriter.Write(output)
        Finally
            ' Make sure that the stream is correctly closed regardless of any errors.
            If textWriter IsNot Nothing Then
                textWriter.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A missing or unreadable file throws from the StreamReader constructor; the Finally block
    ''' closes the reader only if it was opened.
    ''' </summary>
    Public Shared Function ReadFromJsonFile(Of T As New)(filePath As String) As T

        Dim textReader As TextReader = Nothing
        Try
            textReader = New StreamReader(filePath)

            Dim fileContents = textReader.ReadToEnd()
            Dim output = JsonConvert.DeserializeObject(Of T)(fileContents, _jsonSettings)
            Return output

        Finally
            If textReader IsNot Nothing Then
                textReader.Close()
            End If
        End Try
    End Function
End Class

End Namespace
