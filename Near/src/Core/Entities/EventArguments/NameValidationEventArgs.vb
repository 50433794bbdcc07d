' Result counts from a name validation pass: how many names were checked, how many were valid and
' how many duplicates were found. All three are unsigned and fixed at construction.
Namespace Core.Entities.EventArguments
    Public Class NameValidationEventArgs
        Inherits EventArgs

        Private ReadOnly _namesCount As UInteger
        Public ReadOnly Property NamesCount As UInteger
            Get
                Return _namesCount
            End Get
        End Property
        Private ReadOnly _validNamesCount As UInteger
        Public ReadOnly Property ValidNamesCount As UInteger
            Get
                Return _validNamesCount
            End Get
        End Property
        Private ReadOnly _duplicateNamesCount As UInteger
        Public ReadOnly Property DuplicateNamesCount As UInteger
            Get
                Return _duplicateNamesCount
            End Get
        End Property

        ''' <summary>
        ''' All three parameters share one type, so their positional order is the only thing keeping
        ''' the counts from being mixed up.
        ''' </summary>
        Public Sub New(namesCount As UInteger, validNamesCount As UInteger, duplicateNamesCount As UInteger)
            _namesCount = namesCount
            _validNamesCount = validNamesCount
            _duplicateNamesCount = duplicateNamesCount
        End Sub

        Public Overrides Function ToString() As String
            ' The duplicate count is not shown; e.g. 20 names with 17 valid give "Names: 20 -
            ' Valid: 17".
            Return String.Format("Names: {0} - Valid: {1}", _namesCount, _validNamesCount)
        End Function

    End Class
End Namespace
