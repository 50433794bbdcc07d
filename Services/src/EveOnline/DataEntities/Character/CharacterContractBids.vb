' Character-level contract bids; all fields and parsing come from ContractBids.
Imports Services.EveOnline.Enums

Namespace EveOnline.DataEntities.Character
<Serializable>
Public Class CharacterContractBids
    Inherits ContractBids

End Class
End Namespace
