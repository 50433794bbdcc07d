Imports Services.EveOnline.Enums


Namespace EveOnline.DataEntities.Character.CharacterSubClasses
    ''' <summary>
    ''' CharacterContract class.
    ''' Contains a Contract of an EveOnline Character ( <b>char/Contracts.xml.aspx</b> ).
    ''' </summary>
    <Serializable()>
    Public Class CharacterContract : Inherits Contract

#Region "Constructor"

        ''' <summary>
        ''' Adds no members; fields, parsing and the DataEntityTypes.Contract tag all come from
        ''' Contract.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
#End Region

    End Class
End Namespace
