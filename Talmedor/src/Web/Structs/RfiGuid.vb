' Serializable value pairing a guid string with a flag telling whether it is a permalink.
Namespace Web.Structs
    <Serializable()>
    Public Structure RfiGuid

#Region "Fields"

        Public Guid As String
        Public IsPermaLink As Boolean

#End Region

    End Structure
End Namespace
