' Contract for holding Group objects in a dictionary keyed by Integer id. Groups are added singly
' or in bulk, with linking on by default, and removed by id or by instance. Parent–child
' membership is tested by id or by instance; the Try methods report success as a Boolean, and
' LinkGroups links the stored groups.
Namespace Util.Interfaces
    Public Interface IGroupManager
        ReadOnly Property GroupsDictionary As Dictionary(Of Integer, Group)

#Region "Methods"

        Function TryAddGroup(g As Group, Optional ByVal link As Boolean = True) As Boolean
        Function TryAddGroup(groups As IEnumerable(Of Group), Optional link As Boolean = True) As Boolean
        Function TryRemoveGroup(ByVal id As Integer) As Boolean
        Function TryRemoveGroup(ByVal g As Group) As Boolean
        Function IsChildOrEqual(ByVal cId As Integer, ByVal pId As Integer) As Boolean
        Function IsChildOrEqual(ByVal cg As Group, ByVal pg As Group) As Boolean
        Sub LinkGroups()

#End Region

    End Interface
End Namespace
