' Holds a version string in a serializable object that has a parameterless constructor.
Namespace Core.Entities
<Serializable>
Public Class UpdateVersion
    Private _Version As String

    Public Sub New()

    End Sub
    Public Property Version() As String
        Get
            Return Me._Version
        End Get
        Set(value As String)
            Me._Version = value
        End Set
    End Property

End Class
End Namespace
