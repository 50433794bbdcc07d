Imports Services.EveOnline.DataEntities.Eve
Imports Services.EveOnline.DataEntities.Eve.EveSubClasses

Namespace EveOnline.DataEntities.Corporation.CorporationSubClasses
''' <summary>
''' Empty subclasses of the Eve contract row types. Serializable is repeated on each because it is
''' not inherited.
''' </summary>
<Serializable()>
Public Class CorporationContractItem
    Inherits ContractItem

End Class

<Serializable()>
Public Class CorporationContract
    Inherits Contract

End Class

<Serializable()>
Public Class CorporationContractBid
    Inherits ContractBid

End Class
End Namespace
