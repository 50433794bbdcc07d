' Holds one row of ExpansionElement objects, created as n elements tagged with the row number and
' column indexes 0 to n-1. The Elements list is returned as is, so ExpansionMatrix grows and
' shrinks this row by editing that list directly.
Namespace Controls.ControlHelpers.WorkSpaceHelpers
Public Class ExpansionRow
    Public Sub New(ByVal n As UInteger, ByVal rowNumber As UInteger)
        ' A row must hold at least one element, because ExpansionMatrix reads its column count
        ' from the first row's element count.
        If n = 0 Then
            Throw New ArgumentException("Row needs at least 1 element.", "n")
        End If

        ' Create all n elements for this row
        For i As Long = 0 To n - 1
            _elements.Add(New ExpansionElement(rowNumber, i))
        Next
    End Sub

    'Used to determine whether this row is empty or not 
    Public Function IsEmpty() As Boolean
        For Each element As ExpansionElement In _elements
            If element.Contents.Count <> 0 Then
                Return False
            End If
        Next

        Return True
    End Function

    Public Overrides Function ToString() As String
        Dim retstr As String = Nothing
        For index As Integer = 0 To _elements.Count - 1
            If index = 0 Then
                retstr += vbTab & _elements(index).ToString()
            Else
                ' The first element is preceded by one tab and each later element by two.
                retstr += (vbTab & vbTab) + _elements(index).ToString()
            End If
        Next
        Return retstr
    End Function

    Public ReadOnly Property Elements() As List(Of ExpansionElement)
        Get
            Return _elements
        End Get
    End Property

    Private ReadOnly _elements As List(Of ExpansionElement) = New List(Of ExpansionElement)()
End Class
End Namespace
