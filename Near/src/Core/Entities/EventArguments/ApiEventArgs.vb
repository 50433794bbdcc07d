' Event data pairing the previous and the new API entity when one replaces the other; both are
' read-only after construction.
Imports Near.Core.Entities.ApiEntities

Namespace Core.Entities.EventArguments
    Public Class ApiEventArgs
        Inherits EventArgs

        Private ReadOnly _oldApi As ApiEntity
        Public ReadOnly Property OldApi As ApiEntity
            Get
                Return _oldApi
            End Get

        End Property

        Private ReadOnly _newApi As ApiEntity
        Public ReadOnly Property NewApi As ApiEntity
            Get
                Return _newApi
            End Get

        End Property


        Public Sub New(oldA As ApiEntity, newA As ApiEntity)
            _oldApi = oldA
            _newApi = newA
        End Sub

        Public Overrides Function ToString() As String
            ' Delegates to the base implementation, so the text is the type name rather than
            ' anything about either entity.
            Return MyBase.ToString()
        End Function
    End Class
End Namespace
