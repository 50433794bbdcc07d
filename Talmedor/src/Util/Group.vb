Namespace Util
    ''' <summary>
    ''' A hierarchical category (of log messages, cache entries, ...). A ParentGroupId of 0 means no parent.
    ''' </summary>
    <Serializable>
    Public Class Group
        Implements ICloneable

#Region "Properties"
        Public ReadOnly Property Id As Integer

        Public ReadOnly Property Name As String

        ''' <summary>
        ''' The id of the parent group, 0 if there is none.
        ''' </summary>
        Public ReadOnly Property ParentGroupId As Integer

        ''' <summary>
        ''' The parent group, set by the group manager when it links its groups.
        ''' </summary>
        Public Property ParentGroup As Group
#End Region

#Region "Constructor"
        Public Sub New(name As String, id As Integer, Optional parentId As Integer = 0)
            Me.Name = name
            Me.Id = id
            ParentGroupId = parentId
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' A copy without the link to the parent group.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New Group(Name, Id, ParentGroupId)
        End Function

        Public Shared Operator =(a As Group, b As Group) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Id = b.Id AndAlso a.Name = b.Name AndAlso a.ParentGroupId = b.ParentGroupId
        End Operator

        Public Shared Operator <>(a As Group, b As Group) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return $"{Id}: {Name}"
        End Function
#End Region

    End Class
End Namespace
