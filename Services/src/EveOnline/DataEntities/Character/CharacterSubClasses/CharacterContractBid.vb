' Character-side bid type that adds nothing to ContractBid; construction and parsing all come from
' the base class.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums


Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    <Serializable()>
    Public Class CharacterContractBid : Inherits ContractBid

#Region "New"

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

    End Class
End Namespace
