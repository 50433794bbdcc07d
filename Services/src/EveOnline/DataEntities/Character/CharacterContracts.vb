' Character-level contract list; all fields and parsing come from Contracts.
Imports Services.EveOnline.Enums

Namespace EveOnline.DataEntities.Character
<Serializable>
Public Class CharacterContracts
    Inherits Contracts

End Class
End Namespace
