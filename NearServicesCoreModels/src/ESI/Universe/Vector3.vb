Namespace ESI.Universe
''' <summary>
''' A position in space, as ESI gives it for a structure.
''' </summary>
<Serializable()>
Public Class Vector3
    Public Property X As Double

    Public Property Y As Double

    Public Property Z As Double
End Class
End Namespace
