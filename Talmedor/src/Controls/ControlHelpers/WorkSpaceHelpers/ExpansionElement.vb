Imports System.Windows
Imports Talmedor.Controls.Enums

Namespace Controls.ControlHelpers.WorkSpaceHelpers
''' <summary>
''' One cell of the <see cref="ExpansionMatrix"/>: its place (X = column, Y = row) and the ids of the
''' workspace items lying fully or partially in it.
''' </summary>
Public Class ExpansionElement
    Public Sub New(ByVal row As Long, ByVal column As Long)
        _position = New Point(column, row)
    End Sub

    ''' <summary>
    ''' Records the item in this cell, or updates how it lies in it.
    ''' </summary>
    Public Sub UpdateOrAddToElement(ByVal id As Long, ByVal containment As ContainmentTypes)
        _contents(id) = containment
    End Sub

    ''' <summary>
    ''' Removes the item from this cell and returns how it lay in it; None if it wasn't here.
    ''' </summary>
    Public Function RemoveFromElement(ByVal id As Long) As ContainmentTypes
        Dim containment As ContainmentTypes = ContainmentTypes.None
        If _contents.TryGetValue(id, containment) Then
            _contents.Remove(id)
        End If
        Return containment
    End Function

    Public Sub UpdateColumnPosition(ByVal delta As Integer)
        _position = New Point(_position.X + delta, _position.Y)
    End Sub

    Public Sub UpdateRowPosition(ByVal delta As Integer)
        _position = New Point(_position.X, _position.Y + delta)
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("({0},{1}): {2}", _position.Y, _position.X, _contents.Count)
    End Function

    Public ReadOnly Property Position As Point
        Get
            Return _position
        End Get
    End Property

    Public ReadOnly Property Contents As Dictionary(Of Long, ContainmentTypes)
        Get
            Return _contents
        End Get
    End Property

    Private _position As Point
    Private ReadOnly _contents As Dictionary(Of Long, ContainmentTypes) = New Dictionary(Of Long, ContainmentTypes)()
End Class
End Namespace
