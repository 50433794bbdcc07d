' Saves any object whose type has a parameterless constructor to an XML file with XmlSerializer,
' and reads such a file back into a new object. Each call opens its own file stream and closes it
' in a Finally block, even when serialization throws, so no stream stays open between calls.
Imports System.IO
Imports System.Xml.Serialization

Namespace Util
    ''' <summary>Provides methods to store an object in an XML file.</summary>
    Public NotInheritable Class XmlSerialization

        ''' <summary>
        ''' The private constructor prevents instances, so the class is used only through its Shared
        ''' methods.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Sub WriteToXmlFile(Of T As New)(ByVal filePath As String,
                                                      ByVal objectToWrite As T,
                                                      Optional ByVal append As Boolean = False)
            Dim writer As TextWriter = Nothing
            Try
                Dim serializer As New XmlSerializer(GetType(T))
                ' With append set to True, the XML is written after the file's existing content.
                ' Otherwise the file is overwritten, or created if it does not exist.
                writer = New StreamWriter(filePath, append)
                serializer.Serialize(writer, objectToWrite)
            Finally
                If writer IsNot Nothing Then writer.Close()
            End Try
        End Sub

        Public Shared Function ReadFromXmlFile(Of T As New)(ByVal filePath As String) As T
            Dim reader As TextReader = Nothing
            Try
                Dim serializer As New XmlSerializer(GetType(T))
                reader = New StreamReader(filePath)
                ' The Finally block closes the reader only after Deserialize has built the whole
                ' object.
                Return CType(serializer.Deserialize(reader), T)
            Finally
                If reader IsNot Nothing Then reader.Close()
            End Try
        End Function
    End Class
End Namespace
