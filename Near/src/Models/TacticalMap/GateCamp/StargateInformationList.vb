' Serializable holder for gate information, with the list created empty so it never starts as
' Nothing.
Namespace Models.TacticalMap.GateCamp
<Serializable()>
Public Class StargateInformationList

#Region "Properties"

    Public Property TacticalGateInformations As List(Of TacticalGateInformation) = New List(Of TacticalGateInformation)

#End Region 'Properties

End Class
End Namespace
