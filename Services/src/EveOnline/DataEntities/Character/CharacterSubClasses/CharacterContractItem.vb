' Character-side contract item with no members of its own beyond ContractItem; its only
' constructor defers to the base, so fields and parsing are inherited.
Imports Services.EveOnline.Enums
Imports Services.EveOnline.Util
Imports Services.EveOnline.Util.Enums


Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' Holds Informations about a CharacterContractItem.
    ''' </summary>
    <Serializable()>
    Public Class CharacterContractItem : Inherits ContractItem

#Region "New"

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

    End Class
End Namespace
