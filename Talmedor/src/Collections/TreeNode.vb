' Holds one tree node: an element, a link to its parent and a list of child nodes, with a lock
' flag that makes the Element and Parent setters and the AddChild and RemoveChild methods throw
' IllegalAccessException. The lock and the descendant count are Friend fields, so only code in the
' same assembly can set them, and the node never updates the count itself. Linking is one-sided:
' AddChild and RemoveChild change only this node's list and leave the child's Parent as it was, so
' callers must keep both sides in step.
Imports Talmedor.Collections.Exceptions

Namespace Collections

    <Serializable()>
    Public Class TreeNode(Of T)

#Region "Constructors"

        ''' <summary>
        ''' Defines a null node to avoid <see cref="NullReferenceException"/>
        ''' </summary>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' Builds an unlocked node. When c is already a List(Of TreeNode(Of T)), that same list
        ''' object becomes the child list, so later changes made through either reference show in
        ''' both. Any other sequence is copied into a new list, and Nothing keeps the empty list
        ''' from the field initializer.
        ''' </summary>
        Public Sub New(e As T, n As TreeNode(Of T),
                       Optional c As IEnumerable(Of TreeNode(Of T)) = Nothing)
            _element = e
            _parent = n
            If c IsNot Nothing Then _children = If(TryCast(c, List(Of TreeNode(Of T))), New List(Of TreeNode(Of T))(c))
        End Sub

        ''' <summary>
        ''' Same as the constructor above, but it also sets the lock, which defaults to True here.
        ''' </summary>
        Public Sub New(e As T, n As TreeNode(Of T),
                       c As IEnumerable(Of TreeNode(Of T)), Optional locked As Boolean = True)
            _element = e
            _parent = n
            _Locked = locked
            If c IsNot Nothing Then _children = If(TryCast(c, List(Of TreeNode(Of T))), New List(Of TreeNode(Of T))(c))
        End Sub

#End Region

#Region "Properties"


        Private _element As T = Nothing

        Public Property Element As T
            Get
                Return _element
            End Get
            Set(value As T)
                If (Locked = True) Then Throw New IllegalAccessException _
                    ("The Node is locked. Only the owning Tree can modify the data: 'Element'.")
                _element = value
            End Set
        End Property

        Private _parent As TreeNode(Of T) = Nothing

        Public Overridable Property Parent As TreeNode(Of T)
            Get
                Return _parent
            End Get
            Set(value As TreeNode(Of T))
                ' Assigning the node that is already the parent does nothing and does not throw,
                ' even on a locked node; only a real change is checked against the lock.
                If _parent IsNot value Then
                    If (Locked = True) Then Throw New IllegalAccessException _
                    ("The Node is locked. Only the owning Tree can modify the data: 'Parent'.")
                    _parent = value
                End If
            End Set
        End Property

        Private _children As New List(Of TreeNode(Of T))

        Public Overridable Property Children As List(Of TreeNode(Of T))
            Get
                Return _children
            End Get
            Set(value As List(Of TreeNode(Of T)))
                ' Unlike the other setters, this one does not check Locked, and it accepts
                ' Nothing; the three child-count properties below test for Nothing for that
                ' reason.
                If _children IsNot value Then
                    _children = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Friend, so code in this assembly can lock or unlock a node after construction; outside
        ''' callers see only the read-only Locked.
        ''' </summary>
        Friend _Locked As Boolean

        Public ReadOnly Property Locked As Boolean
            Get
                Return _Locked
            End Get
        End Property

        ''' <summary>
        ''' Nothing in this class writes this count, so it reports 0 until code in the same assembly
        ''' sets it.
        ''' </summary>
        Friend _Descendants As Integer

        ''' <summary>
        ''' Returns an integer of the number of descendants in a node.
        ''' </summary>
        ''' <returns>Integer</returns>
        Public ReadOnly Property Descendants As Integer
            Get
                Return _Descendants
            End Get
        End Property

        ''' <summary>
        ''' Returns true if the Node has no parent.
        ''' </summary>
        Public ReadOnly Property IsRoot As Boolean
            Get
                Return _parent Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns true if the node has one or more children.
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property IsInternal As Boolean
            Get
                If _children Is Nothing Then
                    Return False
                End If

                Return _children.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Returns true if the Node has zero children.
        ''' </summary>
        Public ReadOnly Property IsExternal As Boolean
            Get
                If _children Is Nothing Then
                    Return True
                End If

                Return _children.Count = 0
            End Get
        End Property

        ''' <summary>
        ''' Returns number as integer of how many children a Node has.
        ''' </summary>
        Public ReadOnly Property ChildNodeCount As Integer
            Get
                If _children Is Nothing Then
                    Return 0
                End If

                Return _children.Count
            End Get
        End Property

#End Region

#Region "Methods"

        Public Sub AddChild(n As TreeNode(Of T))
            If (Locked = True) Then Throw New IllegalAccessException _
                    ("The Node is locked. Only the owning Tree can modify the data: 'Children'.")
            _children.Add(n)
        End Sub

        ''' <summary>
        ''' Returns the removed node's own children so the caller can re-attach them elsewhere.
        ''' List.Remove removes the first matching entry, and TreeNode does not override Equals, so
        ''' matching is by reference. A node that is not found raises IllegalStateException instead
        ''' of returning False.
        ''' </summary>
        Public Function RemoveChild(n As TreeNode(Of T)) As IEnumerable(Of TreeNode(Of T))
            If (Locked = True) Then Throw New IllegalAccessException _
                    ("The Node is locked. Only the owning Tree can modify the data: 'Children'.")

            If Not _children.Remove(n) _
                Then Throw New IllegalStateException _
                    ("Could not locate child node to be removed.")

            Return n.Children
        End Function

        Public Overrides Function ToString() As String
            ' For a node with no element, this falls back to Object.ToString, which gives the type
            ' name.
            Return If(_element IsNot Nothing, _element.ToString(), MyBase.ToString())
        End Function

#End Region

    End Class


End Namespace
