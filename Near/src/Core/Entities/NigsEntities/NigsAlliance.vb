' Represents an alliance entity mapped to the Alliances table, with a member collection,
' name-based ordering and a ToString that shows the name.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Xml.Serialization

Namespace Core.Entities.NigsEntities
    <Serializable()> <Table("Alliances")>
    Public Class NigsAlliance
        Inherits NigsEntity
        Implements IComparable(Of NigsAlliance)

#Region "Private vars"
        Dim _members As ICollection(Of NigsCharacter)
#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Compares names case-insensitively under the invariant culture; both names must be
        ''' non-null, because ToLower is called on each before comparing.
        ''' </summary>
        Public Overloads Function CompareTo(other As NigsAlliance) As Integer Implements IComparable(Of NigsAlliance).CompareTo
            Return String.Compare(_Name.ToLower(), other._Name.ToLower(), StringComparison.InvariantCultureIgnoreCase)
        End Function
        Public Property Members As ICollection(Of NigsCharacter)
            Set(value As ICollection(Of NigsCharacter))
                ' Compares by reference, so reassigning the same collection raises no
                ' notification, and adding or removing members inside it never does.
                If Not _members Is value Then
                    _members = value
                    OnPropertyChanged()
                End If
            End Set
            Get
                Return _members
            End Get
        End Property
#End Region

#Region "Conctructors and initializers"
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(name As String, id As Long)
            MyBase.New(name, id)
        End Sub
#End Region

        Public Overrides Function ToString() As String
            ' String.Format renders a Nothing name as an empty string.
            Return String.Format("{0}", _Name)
        End Function
    End Class
End Namespace
