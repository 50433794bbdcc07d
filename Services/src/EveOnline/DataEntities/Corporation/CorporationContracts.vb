' Gives the shared contract list, item list and bid list types corporation-specific names,
' inheriting their behaviour without adding members.
Imports Services.EveOnline.DataEntities.Eve
Imports Services.EveOnline.DataEntities.Eve.EveSubClasses

Namespace EveOnline.DataEntities.Corporation
<Serializable()>
Public Class CorporationContractBids
    Inherits ContractBids

End Class

<Serializable()>
Public Class CorporationContractItems
    Inherits ContractItems

End Class

<Serializable()>
Public Class CorporationContracts
    Inherits Contracts

End Class
End Namespace
