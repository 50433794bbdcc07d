' Serializable value holding an enclosure's Uri, its type string and its Length as a Long.
Namespace Web.Structs
    <Serializable()>
    Public Structure RfiEnclosure

#Region "Fields"

        Public Url As Uri
        Public Type As String
        Public Length As Long

#End Region

    End Structure
End Namespace
