Namespace Controls.ControlHelpers.WorkSpaceHelpers
''' <summary>
''' One column of the <see cref="ExpansionMatrix"/>, holding the same element objects as its rows.
''' </summary>
Public Class ExpansionColumn
    Public Sub New(ByVal elements As List(Of ExpansionElement))
        _elements = elements
    End Sub

    'Used to determine whether this column is empty or not
    Public Function IsEmpty() As Boolean
        For Each element As ExpansionElement In _elements
            If element.Contents.Count <> 0 Then
                Return False
            End If
        Next

        Return True
    End Function

    Public ReadOnly Property Elements() As List(Of ExpansionElement)
        Get
            Return _elements
        End Get
    End Property

    Private ReadOnly _elements As List(Of ExpansionElement)
End Class
End Namespace
