' Character-level contract items; all fields and parsing come from ContractItems.
Imports Services.EveOnline.Enums

Namespace EveOnline.DataEntities.Character
<Serializable>
Public Class CharacterContractItems
    Inherits ContractItems

End Class
End Namespace
