' Bundles a system's intel with a radar render mode so that both can be passed to a component's
' TrySetState as its state object.
Imports Near.Core.Entities.IntelEntities
Imports Near.Core.Entities.Enums

Namespace Core.Entities
Public Class RenderState
    Private ReadOnly _intel As SystemIntel
    ''' <summary>
    ''' Stays Unknown when the one-argument constructor is used.
    ''' </summary>
    Private ReadOnly _renderMode As RadarRenderModes = RadarRenderModes.Unknown

    ''' <summary>
    ''' Exposed as Object, so callers must late-bind or cast to reach SystemIntel members.
    ''' </summary>
    Public ReadOnly Property Intel As Object
        Get
            Return _intel
        End Get
    End Property

    Public ReadOnly Property RenderMode As RadarRenderModes
        Get
            Return Me._renderMode
        End Get
    End Property

    Public Sub New(ByVal sysIntel As SystemIntel)
        Me._intel = sysIntel
    End Sub

    Public Sub New(ByVal sysIntel As SystemIntel, ByVal mode As RadarRenderModes)
        Me._intel = sysIntel
        Me._renderMode = mode
    End Sub
End Class
End Namespace
