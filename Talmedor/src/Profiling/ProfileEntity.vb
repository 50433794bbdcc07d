Imports Talmedor.Util
Imports System.Xml.Serialization

Namespace Profiling
''' <summary>
''' Base Class for all other Classes in Project Talmedor
''' </summary>
<Serializable>
Public MustInherit Class ProfileEntity
    Inherits NotifyPropertyChangedExtObject
    Implements IComparable(Of ProfileEntity)

#Region " Public Methods "
    ''' <summary>
    ''' Sorting by Name uses the invariant culture and ignores case, so order does not change with
    ''' the user's locale. A Nothing name sorts before any other name, and other must not be
    ''' Nothing.
    ''' </summary>
    Public Overridable Overloads Function CompareTo(ByVal other As ProfileEntity) As Integer Implements IComparable(Of ProfileEntity).CompareTo
        Return String.Compare(Me._Name, other._Name, StringComparison.InvariantCultureIgnoreCase)
    End Function
#End Region

#Region " Public Properties "
    Protected _Name As String
    ''' <summary>
    ''' Represents the Name of the Project
    ''' </summary>
    <XmlAttribute>
    Public Property Name As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            ' VB string equality treats Nothing and "" as equal, so switching between them raises
            ' no PropertyChanged.
            If (Me._Name = value) Then Exit Property

            Me._Name = value
            OnPropertyChanged("Name")
        End Set
    End Property
#End Region

#Region " ctor "
    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    ''' <remarks>Used for XML - Serialize</remarks>
    Public Sub New()
        MyBase.New
    End Sub
#End Region

#Region " Public Overrides "
    ''' <summary>
    ''' Returns a String that represents the Current Project
    ''' </summary>
    ''' <returns>Project Name</returns>
    Public Overrides Function ToString() As String
        ' Format turns a Nothing name into an empty string, so ToString never returns Nothing.
        Return String.Format("{0}", Me.Name)
    End Function
#End Region

End Class

End Namespace
