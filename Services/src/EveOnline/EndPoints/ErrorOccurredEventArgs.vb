' Carries a list of error entities as event data; the constructor keeps the caller's list itself,
' not a copy, so the Errors property and ToString both see whatever that list holds.
Imports System.Collections.Generic
Imports Services.EveOnline.ErrorEntities

Namespace EveOnline.EndPoints

    <Serializable()>
    Public Class ErrorOccurredEventArgs
        Inherits EventArgs

        Private ReadOnly _errors As List(Of ErrorEntity)

        Public ReadOnly Property Errors As List(Of ErrorEntity)
            Get
                Return _errors
            End Get
        End Property

        Public Sub New(errList As List(Of ErrorEntity))
            _errors = errList
        End Sub

        Public Overrides Function ToString() As String
            ' With three entities this returns "Errors: 3"; the list passed to the constructor
            ' must not be Nothing here.
            Return String.Format("Errors: {0}", _errors.Count.ToString())
        End Function

    End Class

End Namespace
