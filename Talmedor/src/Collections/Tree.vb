Imports Talmedor.Collections.Enums
Imports Talmedor.Collections.Exceptions

Namespace Collections
    ''' <summary>
    ''' A tree of elements with a movable cursor (CurrentNode). Size is a running count kept by the
    ''' add and remove methods, and each node's descendant count is rebuilt from the root after
    ''' every structural change. Enumeration order follows TraversalType.
    ''' </summary>
    Public Class Tree(Of E)
        Implements IEnumerable(Of E)

#Region " Fields "

        ''' <summary>
        ''' The tree's root node.
        ''' </summary>
        Protected _Root As TreeNode(Of E) = Nothing

        ''' <summary>
        ''' The tree's current node.
        ''' <para>In other words, the last added or removed node.</para>
        ''' </summary>
        Protected _CurrentNode As TreeNode(Of E) = Nothing

        ''' <summary>
        ''' The total size of the tree - or in other words, the amount of nodes.
        ''' </summary>
        Protected _Size As Integer = Nothing

        ''' <summary>
        ''' Defines if nodes are locked (and thus can't be deleted without the parent and/or child being deleted).
        ''' </summary>
        Private _areNodesLocked As Boolean = True

        ''' <summary>
        ''' Defines what traversal type should be used when working with the tree.
        ''' </summary>
        Private _traversalType As TreeTraversalTypes = TreeTraversalTypes.PreOrder
#End Region


#Region " Delegates "

        ''' <summary>
        ''' Handles the Euler Tour Action moments.
        ''' </summary>
        Public Delegate Sub EulerTourDelegate(ByVal e As EulerTourActionArgs(Of E))

        ''' <summary>
        ''' Handles the Euler Tour Action moments with an argument passed along the tour.
        ''' </summary>
        Public Delegate Sub EulerTourWithArgDelegate(ByVal e As EulerTourActionArgs(Of E), ByRef arg As Object)

#End Region


#Region " Properties "

        ''' <summary>
        ''' Returns true if the tree is empty.
        ''' </summary>
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                ' Emptiness is read from the size counter, not from _Root, so _Size has to be
                ' reset to 0 wherever the root is cleared.
                Return Me.Size = 0
            End Get
        End Property

        ''' <summary>
        ''' Returns the root of the tree.
        ''' </summary>
        Public ReadOnly Property Root As TreeNode(Of E)
            Get
                Return Me._Root
            End Get
        End Property

        ''' <summary>
        ''' Returns the current node of the tree.
        ''' </summary>
        Public ReadOnly Property CurrentNode As TreeNode(Of E)
            Get
                Return Me._CurrentNode
            End Get
        End Property

        ''' <summary>
        ''' Returns the amount of nodes in this tree.
        ''' </summary>
        Public ReadOnly Property Size As Integer
            Get
                Return Me._Size
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the nodes to be locked or unlocked. Default is locked.
        ''' <para>In other words a parent or child node cannot be removed unless Unlocked.</para>
        ''' </summary>
        Public Property AreNodesLocked As Boolean
            Get
                Return Me._areNodesLocked
            End Get
            Set(value As Boolean)
                ' SetNodeLockedState walks the whole tree, so it runs only when the value actually
                ' changes.
                If Me._areNodesLocked <> value Then
                    Me._areNodesLocked = value
                    Me.SetNodeLockedState()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Tree's traversal type.
        ''' </summary>
        Public Property TraversalType As TreeTraversalTypes
            Get
                Return Me._traversalType
            End Get
            Set(value As TreeTraversalTypes)
                If _traversalType <> value Then
                    _traversalType = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns all the tree's nodes based on the current set traversal method.
        ''' </summary>
        Public ReadOnly Property Nodes As IEnumerable(Of TreeNode(Of E))
            Get
                ' Nodes is not an iterator itself, so the InOrder case throws as soon as the
                ' property is read, not when the result is enumerated. Values not listed fall back
                ' to pre-order.
                Select Case Me._traversalType
                    Case TreeTraversalTypes.PreOrder
                        Return Me.PreOrder()
                    Case TreeTraversalTypes.PostOrder
                        Return Me.PostOrder()
                    Case TreeTraversalTypes.BreadthFirst
                        Return Me.BreadthFirst()
                    Case TreeTraversalTypes.InOrder
                        Throw New NotImplementedException("InOrder is not implemented as it's applicable only to Binary Trees.")
                    Case TreeTraversalTypes.EulerTour
                        Return Me.EulerTour()
                    Case Else
                        Return Me.PreOrder()
                End Select
            End Get
        End Property

#End Region


        ''' <summary>
        ''' Initializes a new <see cref="Tree"/>.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializes a with the given root element.
        ''' </summary>
        ''' <param name="rootElement">The element to be set as the root of the tree.</param>
        Public Sub New(ByVal rootElement As E)
            Me.AddRoot(rootElement)
        End Sub

        ''' <summary>
        ''' Initializes a with the given root element.
        ''' </summary>
        ''' <param name="rootElement">The element to be set as the root of the tree.</param>
        ''' <param name="areNodesLocked">Defines if nodes should be locked. Locked nodes cannot be 
        ''' removed if it has children or a parent. Default is Locked. This can also be modified after
        ''' using the <see cref="AreNodesLocked"/> instance.</param>
        Public Sub New(ByVal rootElement As E, ByVal areNodesLocked As Boolean)
            ' Must be set before AddRoot, because CreateNode passes the current lock setting to
            ' the new root.
            Me._areNodesLocked = areNodesLocked
            Me.AddRoot(rootElement)
        End Sub


#Region " Methods "


#Region " Methods - Enumeration "

        ''' <summary>
        ''' Returns an enumerator of the tree's elements based on the current set traversal method.
        ''' </summary>
        ''' <returns></returns>
        Public Function GetEnumerator() As IEnumerator(Of E) Implements IEnumerable(Of E).GetEnumerator
            ' Same choice as Nodes but over elements; InOrder throws when the enumerator is
            ' requested.
            Select Case Me._traversalType
                Case TreeTraversalTypes.PreOrder
                    Return Me.PreOrderElementEnumerator()
                Case TreeTraversalTypes.PostOrder
                    Return Me.PostOrderElementEnumerator()
                Case TreeTraversalTypes.BreadthFirst
                    Return Me.BreadthFirstElementEnumerator()
                Case TreeTraversalTypes.InOrder
                    Throw New NotImplementedException("InOrder is not implemented as it's applicable only to Binary Trees.")
                Case TreeTraversalTypes.EulerTour
                    Return Me.EulerTourElementEnumerator()
                Case Else
                    Return Me.PreOrderElementEnumerator()
            End Select
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Me.GetEnumerator()
        End Function

#End Region


#Region " Methods - Modification "

#Region " Methods - Modification - Adding "

        ''' <summary>
        ''' Returns a new instance of a <see cref="TreeNode(Of E)"/> populated with the passed arguments.
        ''' <para>This method is used internally when creating new nodes.</para>
        ''' </summary>
        ''' <param name="e">The element of the node.</param>
        ''' <param name="n">The element's parent node.</param>
        ''' <param name="c">The element's children nodes.</param>
        ''' <returns></returns>
        Protected Function CreateNode(e As E, n As TreeNode(Of E), Optional c As IEnumerable(Of TreeNode(Of E)) = Nothing) As TreeNode(Of E)
            ' Each new node takes the lock setting in force at the moment it is created;
            ' SetNodeLockedState changes it later for all reachable nodes.
            Return New TreeNode(Of E)(e, n, c, Me._areNodesLocked)
        End Function

        ''' <summary>
        ''' Adds the root of the <see cref="Tree(Of E)"/>.
        ''' </summary>
        ''' <param name="e">The element to be set as the root of the <see cref="Tree(Of E)"/>.</param>
        ''' <returns></returns>
        Public Function AddRoot(ByVal e As E) As TreeNode(Of E)
            ' Valid only on an empty tree; afterwards the root is also the cursor and Size is 1.
            If Not Me.IsEmpty Then Throw New IllegalStateException("Tree is not empty.")
            Me._Root = Me.CreateNode(e, Nothing, Nothing)
            Me._CurrentNode = Me._Root
            Me._Size = 1
            Me.UpdateDescendants()

            Return Me._Root
        End Function

        ''' <summary>
        ''' Adds a node to a parent node.
        ''' </summary>
        ''' <param name="n">The node to add a new child node to.</param>
        ''' <param name="e">The element to be added as a child of the parent node.</param>
        ''' <returns></returns>
        Public Function AddNode(ByVal n As TreeNode(Of E), ByVal e As E) As TreeNode(Of E)
            ' If tree has no root, addRoot is called.
            If Me.IsEmpty Then
                ' On an empty tree n is ignored and e becomes the root.
                Return Me.AddRoot(e)
            Else
                ' The parent is unlocked only around AddChild and set back to locked afterwards.
                n._Locked = False

                ' Create new node.
                Dim TreeNode As TreeNode(Of E) = Me.CreateNode(e, n, Nothing)

                ' Add Node.
                n.AddChild(TreeNode)
                Me._CurrentNode = TreeNode
                Me.UpdateDescendants()

                ' Lock node.
                n._Locked = True

                ' Increment tree size.
                Me._Size += 1

                ' Returns the node for further use outside the function.
                Return TreeNode

            End If

        End Function

        ''' <summary>
        ''' Adds a node to the <see name="CurrentNode"/>. If <seealso cref="CurrentNode"/> is empty and <seealso cref="_Root"/> is null, then <seealso cref="AddRoot(E)"/> is called.
        ''' <seealso cref="CurrentNode"/> can be set by using <seealso cref="MoveDown"/>, <seealso cref="MoveUp"/>, <seealso cref="MoveLeft"/> or <seealso cref="MoveRight"/>.
        ''' </summary>
        ''' <param name="e">The element to be added as a child of the CurrentNode.</param>
        ''' <returns></returns>
        ''' <exception cref="IllegalStateException"></exception>
        Public Function AddNode(ByVal e As E) As TreeNode(Of E)
            ' If current node and root are null, then root is added.
            If Me._Root Is Nothing AndAlso Me._CurrentNode Is Nothing Then
                ' Both being unset means an empty tree. If there is a root but no cursor, the call
                ' throws instead of choosing a place to attach.
                Return Me.AddRoot(e)
            Else
                If Me._CurrentNode Is Nothing Then Throw New IllegalStateException("CurrentNode is not set.")
                ' Adds node to <see cref="CurrentNode"/>.
                Return Me.AddNode(Me._CurrentNode, e)
            End If

        End Function

#End Region


#Region " Methods - Modification - Editing "

        ''' <summary>
        ''' Replaces the given nodes element with the given element and returns its previous element.
        ''' </summary>
        ''' <param name="n">The node whose element is to be replaced.</param>
        ''' <param name="e">The element to be set at position given by the node.</param>
        ''' <returns></returns>
        Public Function SetElement(ByVal n As TreeNode(Of E), ByVal e As E) As E
            Dim updatedE As E
            n._Locked = False
            ' The previous element is returned so the caller can keep or restore it.
            updatedE = n.Element
            n.Element = e
            n._Locked = True

            Return updatedE
        End Function

#End Region


#Region " Methods - Modification - Removing "

        ''' <summary>
        ''' Removes the root of a tree and returns it.
        ''' <para>Cannot remove root if it has children.</para>
        ''' </summary>
        ''' <returns></returns>
        Public Function RemoveRoot() As TreeNode(Of E)
            ' Only a childless root can be removed here; a root with children has to go through
            ' RemoveTree.
            If Me._Root.ChildNodeCount <> 0 Then
                Throw New IllegalStateException("Root has children - consider using 'RemoveTree'.")
            End If

            Dim oldRoot As TreeNode(Of E) = Me._Root
            Me._Root = Nothing
            Me._CurrentNode = Nothing
            ' Nothing assigned to an Integer is 0, which makes IsEmpty true again.
            Me._Size = Nothing

            Return oldRoot
        End Function


        ''' <summary>
        ''' Removes the given node from the <see cref="Tree(Of E)"/> and returns the node removed.
        ''' </summary>
        ''' <param name="n">The node to be removed.</param>
        ''' <returns></returns>
        Public Function RemoveNode(ByVal n As TreeNode(Of E)) As TreeNode(Of E)
            ' Removes the Node from the Tree.
            If Me.IsEmpty Then
                ' Removing from an empty tree returns Nothing instead of throwing.
                Return Nothing
            Else
                If Me._Root Is n Then
                    ' RemoveRoot throws if the root still has children.
                    Return Me.RemoveRoot()
                Else
                    If n.Parent Is Nothing Then Throw New IllegalStateException("Trying to delete a node with no parent.")

                    ' Add branches of current node to parent node, delete the current node then update parent children to show changes.
                    Dim parentNode As TreeNode(Of E) = n.Parent()
                    parentNode._Locked = False

                    ' RemoveChild hands back the removed node's children, and each is reattached
                    ' to the parent, so only the one node leaves the tree and Size drops by
                    ' exactly 1.
                    For Each childNode As TreeNode(Of E) In parentNode.RemoveChild(n)
                        parentNode.AddChild(childNode)
                    Next

                    ' The cursor moves to the parent, so a following RemoveNode() or AddNode(e)
                    ' works from there.
                    Me._CurrentNode = parentNode
                    Me.UpdateDescendants()
                    parentNode._Locked = True

                    ' Decrement the size of the tree.
                    Me._Size -= 1

                    ' Returns the removed node for further use.
                    Return n
                End If
            End If
        End Function

        ''' <summary>
        ''' Removes the <seealso cref="CurrentNode"/> from the tree and returns it.
        ''' </summary>
        ''' <returns></returns>
        ''' <exception cref="IllegalStateException"></exception>
        Public Function RemoveNode() As TreeNode(Of E)
            If Me._CurrentNode Is Nothing Then Throw New IllegalStateException("CurrentNode is not set.")

            Return Me.RemoveNode(Me._CurrentNode)
        End Function


        ''' <summary>
        ''' Adds a tree to a parent node.
        ''' </summary>
        ''' <param name="n">The node that will be the parent of the new tree.</param>
        ''' <param name="t">The tree to be added.</param>
        Public Sub AddTree(ByVal n As TreeNode(Of E), ByVal t As Tree(Of E))
            ' Unlock.
            n._Locked = False
            ' Setting the property on t runs SetNodeLockedState over all of t's nodes.
            t.AreNodesLocked = False

            ' Define the parent.
            t.Root.Parent = n

            ' Add the root of the tree as a child of the parent node, then update the descendants to show changes.
            n.AddChild(t.Root)
            Me.UpdateDescendants()

            ' Points to the last added node and appends to that.
            Me._CurrentNode = t.Root
            While Me.MoveDown()
            End While

            ' Lock Node behaviors.
            n._Locked = True
            t.AreNodesLocked = Me._areNodesLocked

            ' Increment the size of the Tree.
            Me._Size += t.Size
        End Sub

        ''' <summary>
        ''' Removes the tree at the given node.
        ''' </summary>
        ''' <param name="n">The node to be removed along with its descendants.</param>
        Public Sub RemoveTree(ByVal n As TreeNode(Of E))
            If Me.IsEmpty Then Return

            ' Removing the root drops every node at once; Nothing assigned to an Integer is 0, so
            ' the tree is empty and AddRoot can be called again.
            If Me._Root Is n Then
                ' Reset root.
                Me._Root = Nothing
                Me._CurrentNode = Nothing
                Me._Size = Nothing
            Else
                If n.Parent Is Nothing Then Throw New IllegalStateException("Trying to delete a node with no parent.")

                Dim parentNode As TreeNode(Of E) = n.Parent
                parentNode._Locked = False
                parentNode.RemoveChild(n)
                Me._CurrentNode = parentNode
                Me.UpdateDescendants()
                parentNode._Locked = True
                ' n was detached before UpdateDescendants ran, so its count was not recomputed and
                ' still covers the removed subtree. Example: removing a node with 3 descendants
                ' lowers Size by 4.
                Me._Size -= (n.Descendants + 1)
            End If
        End Sub

#End Region

#End Region


#Region " Methods - Uncategorized "

        ''' <summary>
        ''' Gives a dynamic way of visiting each node, where a common application is rendering a 
        ''' graphical representation of the tree with the assistance of info stored in TreeNode.
        ''' </summary>
        ''' <param name="visitActionHandler">A delegate to handle the Euler Tour Action moments.</param>
        ''' <param name="startNode">The starting node to start walking the tree's nodes. If not set,
        ''' the root node will be used.</param>
        Public Sub EulerTour(ByVal visitActionHandler As EulerTourDelegate, Optional ByVal startNode As TreeNode(Of E) = Nothing)
            ' Returns if the Tree is empty.
            If startNode Is Nothing AndAlso Me._Root Is Nothing Then Exit Sub

            ' Set startNode to Root since there's no startNode specified.
            If startNode Is Nothing Then startNode = Me._Root

            ' Invokes the delegate with the needed args.
            If visitActionHandler IsNot Nothing Then visitActionHandler.Invoke(New EulerTourActionArgs(Of E)(startNode, EulerTourStates.PreVisit))

            ' The handler is optional; without one the walk still visits every node but does
            ' nothing.
            For Each ChildNode As TreeNode(Of E) In startNode.Children
                Me.EulerTour(visitActionHandler, ChildNode)
            Next

            ' Invokes the delegate with the needed args.
            If visitActionHandler IsNot Nothing Then visitActionHandler.Invoke(New EulerTourActionArgs(Of E)(startNode, EulerTourStates.PostVisit))

        End Sub

        ''' <summary>
        ''' Gives a dynamic way of visiting each node, where a common application is rendering a 
        ''' graphical representation of the tree with the assistance of info stored in TreeNode.
        ''' </summary>
        ''' <param name="visitActionHandler">A delegate to handle the Euler Tour Action moments.</param>
        ''' <param name="arg">An object to pass across to the <see cref="EulerTourWithArgDelegate"/>
        ''' delegate. The delegate can modify it and this reflects in the program
        ''' on the delegate's callback.</param>
        ''' <param name="startNode">The starting node to start walking the tree's nodes. If not set,
        ''' the root node will be used.</param>
        Public Sub EulerTour(ByVal visitActionHandler As EulerTourWithArgDelegate, ByRef arg As Object,
                             Optional ByVal startNode As TreeNode(Of E) = Nothing)
            ' Returns if the Tree is empty.
            If startNode Is Nothing AndAlso Me._Root Is Nothing Then Exit Sub

            ' Set startNode to Root since there's no startNode specified.
            If startNode Is Nothing Then startNode = Me._Root

            ' Invokes the delegate with the needed args.
            If visitActionHandler IsNot Nothing Then visitActionHandler.Invoke(New EulerTourActionArgs(Of E)(startNode, EulerTourStates.PreVisit), arg)

            For Each ChildNode As TreeNode(Of E) In startNode.Children
                ' arg is passed ByRef down the recursion, so a change the handler makes at one
                ' node is seen at every later visit and the final value reaches the caller.
                Me.EulerTour(visitActionHandler, arg, ChildNode)
            Next

            ' Invokes the delegate with the needed args.
            If visitActionHandler IsNot Nothing Then visitActionHandler.Invoke(New EulerTourActionArgs(Of E)(startNode, EulerTourStates.PostVisit), arg)

        End Sub


        ''' <summary>
        ''' Moves the current position of the tree up one level and returns it.
        ''' </summary>
        Public Function MoveUp() As Boolean
            ' Can't move up if parent is indefined (such as with root in which Parent = Nothing)
            If Me._CurrentNode Is Nothing OrElse Me._CurrentNode.Parent Is Nothing Then
                ' The root and an unset cursor have nothing above them; the cursor is left
                ' unchanged.
                Return False
            Else
                Me._CurrentNode = Me._CurrentNode.Parent
                Return True
            End If
        End Function

        ''' <summary>
        ''' Moves the current position of the tree down one level and returns it.
        ''' </summary>
        Public Function MoveDown() As Boolean
            ' Return False if no child
            If Me._CurrentNode Is Nothing OrElse Me._CurrentNode.ChildNodeCount = 0 Then
                Return False
            Else
                ' Moving down always goes to the first child.
                Me._CurrentNode = Me._CurrentNode.Children(0)
                Return True
            End If
        End Function

        ''' <summary>
        ''' Moves the current position of the tree to the right and returns it.
        ''' </summary>
        Public Function MoveRight() As Boolean
            ' Return False if at root or if node has only one child
            If Me._CurrentNode Is Nothing OrElse Me._CurrentNode.Parent Is Nothing OrElse Me._CurrentNode.Parent.ChildNodeCount < 2 Then
                ' With fewer than two children under the parent there is no sibling to move to. On
                ' False the cursor is left where it was.
                Return False
            Else

                ' Get the parent & children list to compare the index (so as to compare for change)
                Dim parentNode As TreeNode(Of E) = Me._CurrentNode.Parent
                ' The cursor's position among its siblings is found by its index in the parent's
                ' Children.
                Dim childIndex As Integer = parentNode.Children.IndexOf(Me._CurrentNode)

                ' If last in the children, then return False as it can't possibly move right for sure without a new parent
                If childIndex = parentNode.Children.Count - 1 Then
                    ' The last child has no right sibling.
                    Return False
                Else
                    Me._CurrentNode = parentNode.Children(childIndex + 1)
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Moves the current position of the tree to the left and returns it.
        ''' </summary>
        Public Function MoveLeft() As Boolean
            ' Return False if at root or if node has only one child
            If Me._CurrentNode Is Nothing OrElse Me._CurrentNode.Parent Is Nothing OrElse Me._CurrentNode.Parent.ChildNodeCount < 2 Then
                Return False
            Else

                ' Get the parent & children list to compare the index (so as to compare for change)
                Dim parentNode As TreeNode(Of E) = Me._CurrentNode.Parent
                Dim childIndex As Integer = parentNode.Children.IndexOf(Me._CurrentNode)

                ' If first in the children, then return False as it can't possibly move left for sure without a new parent
                If childIndex = 0 Then
                    ' The first child has no left sibling.
                    Return False
                Else
                    Me._CurrentNode = parentNode.Children(childIndex - 1)
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns a string representing this instance.
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function ToString() As String
            ' Height walks the whole tree each time this is called.
            Return String.Format("Size: {0} - Height: {1}", Me._Size, Me.Height())
        End Function


#Region " Methods - Uncategorized - Helper Methods "

        ''' <summary>
        ''' Only nodes reachable from the root are changed; an empty tree is left as it is.
        ''' </summary>
        Private Sub SetNodeLockedState()
            For Each node As TreeNode(Of E) In Me.PreOrder()
                node._Locked = Me._areNodesLocked
            Next
        End Sub


        ''' <summary>
        ''' Recounts descendants for every node reachable from the root, so each add or remove costs
        ''' a full walk of the tree. Nodes already cut off from the root are not visited and keep
        ''' the counts they had before.
        ''' </summary>
        Private Sub UpdateDescendants()
            Dim descendantCount As Integer = 0
            ' descendantCount is only the starting value of the counter; the results are written
            ' into the nodes and its final value is not used.
            Me.EulerTour(AddressOf Me.UpdateDescendantsActionHandler, descendantCount)
        End Sub

        ''' <summary>
        ''' Computes each node's descendant count in one Euler tour, using _Descendants as scratch
        ''' space between the two visits. On PreVisit it stores how many nodes were counted before
        ''' this one. On PostVisit the counter has moved past the whole subtree, so the counter
        ''' minus the stored start minus the node itself is its descendant count. Example: a root
        ''' with two leaves stores 0 at PreVisit, the counter ends at 3, and 3 - 0 - 1 = 2.
        ''' </summary>
        Private Sub UpdateDescendantsActionHandler(ByVal e As EulerTourActionArgs(Of E), ByRef arg As Object)
            Select Case e.State
                Case EulerTourStates.PreVisit
                    e.Node._Descendants = CInt(arg)
                    ' arg is a boxed Integer passed ByRef through every recursive call, so this
                    ' increment is seen by the rest of the tour; it counts nodes in PreVisit
                    ' order.
                    arg += 1

                Case EulerTourStates.PostVisit
                    ' By now every node below this one has been counted, and _Descendants still
                    ' holds this node's PreVisit count. Leaf example: stored 1, counter 2, giving
                    ' 2 - 1 - 1 = 0.
                    e.Node._Descendants = CInt(arg - e.Node._Descendants - 1)

            End Select
        End Sub

#End Region

#End Region


#Region " FindFirstOrDefault | FindAll "

        ''' <summary>
        ''' Finds the first element that matches the given predicate.
        ''' return the first element that matches the predicate.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="tType"></param>
        ''' <returns></returns>
        Public Function FindFirstOrDefault(ByVal e As Predicate(Of E),
                                           Optional ByVal tType As TreeTraversalTypes = TreeTraversalTypes.PreOrder) As TreeNode(Of E)
            ' Save current tType & set to tType.
            Dim temp_TraversalType As TreeTraversalTypes = Me._traversalType
            ' Nodes reads _traversalType, so it is switched to tType for this search and put back
            ' before returning. Passing InOrder throws NotImplementedException from Nodes before
            ' any element is tested.
            Me._traversalType = tType

            ' Find the node.
            Dim foundNode As TreeNode(Of E) = Nothing
            Try
                For Each node As TreeNode(Of E) In Me.Nodes
                    ' Leaving the loop stops the lazy traversal, so nodes after the first match are
                    ' never visited.
                    If e.Invoke(node.Element) Then
                        foundNode = node
                        Exit For
                    End If
                Next
            Finally
                ' Reset tType to old state & return first element found or Nothing.
                Me._traversalType = temp_TraversalType
            End Try
            Return foundNode
        End Function

        ''' <summary>
        ''' Finds all the elements that match the given predicate.
        ''' Return all elements that match the predicate.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <param name="tType"></param>
        ''' <returns></returns>
        Public Function FindAll(ByVal e As Predicate(Of E),
                                Optional ByVal tType As TreeTraversalTypes = TreeTraversalTypes.PreOrder) As IEnumerable(Of TreeNode(Of E))
            ' Save current tType & set to tType.
            Dim temp_TraversalType As TreeTraversalTypes = Me._traversalType
            Me._traversalType = tType

            ' Find the nodes.
            Dim foundNodes As New List(Of TreeNode(Of E))
            ' With EulerTour every node is visited twice, so each matching node appears twice in
            ' the result.
            Try
                For Each node As TreeNode(Of E) In Me.Nodes
                    If e.Invoke(node.Element) Then foundNodes.Add(node)
                Next
            Finally
                ' Reset tType to old state & return all elements that matched.
                Me._traversalType = temp_TraversalType
            End Try
            Return foundNodes
        End Function

#End Region


#End Region

#Region " Depth & Height Helper Methods "

        ''' <summary>
        ''' Returns the depth of the current node.
        ''' </summary>
        ''' <param name="n"></param>
        ''' <returns></returns>
        Public Overridable Function Depth(ByVal n As TreeNode(Of E)) As Integer
            ' Follows Parent links up to the root, adding one per level; a child of the root has
            ' depth 1.
            If n.IsRoot Then ' If the current is the root, then return 0.
                Return 0
            Else ' If not, then the depth adds up.
                Return 1 + Depth(n.Parent)
            End If
        End Function

        ''' <summary>
        ''' Returns the height of the tree.
        ''' </summary>
        ''' <param name="n"></param>
        ''' <returns></returns>
        Public Overridable Function Height(Optional ByVal n As TreeNode(Of E) = Nothing) As Integer
            ' With no node given, the height of the whole tree is computed; an empty tree returns
            ' 0 on the next step.
            If n Is Nothing Then n = Me._Root

            ' Returns 0 if the tree is empty.
            If Me._Root Is Nothing Then Return 0

            ' Nothing is 0 for an Integer, so a leaf has height 0. Example: root, one child and
            ' one grandchild give a height of 2.
            Dim localHeight As Integer = Nothing
            For Each childNode As TreeNode(Of E) In n.Children
                localHeight = System.Math.Max(localHeight, 1 + Me.Height(childNode))
            Next

            Return localHeight
        End Function

#End Region

#Region " Traversals "


#Region " Traversals - PreOrder "

        ''' <summary>
        ''' Returns an enumerator of the tree in a <see cref="Enums.TreeTraversalTypes"/> PreOrder.
        ''' </summary>
        ''' <returns></returns>
        Private Iterator Function PreOrderElementEnumerator() As IEnumerator(Of E)
            For Each treeElement As E In Me.PreOrderElement()
                Yield treeElement
            Next
        End Function


        ''' <summary>
        ''' Returns an IEnumerable of the tree's elements in a <see cref="Enums.TreeTraversalTypes"/> PreOrder.
        ''' </summary>
        ''' <param name="n">The node to be used as beginning traversal to the tree.</param>
        ''' <returns></returns>
        Public Iterator Function PreOrderElement(Optional ByVal n As TreeNode(Of E) = Nothing) As IEnumerable(Of E)
            ' Returns if the Tree is empty.
            If n Is Nothing AndAlso Me._Root Is Nothing Then Return

            ' Set n to Root since there's no start node specified.
            If n Is Nothing Then n = Me._Root

            ' Because this is an iterator, the empty check and the default to the root run only
            ' when enumeration starts. With a start node given, only that node's subtree is
            ' walked.
            Yield n.Element

            For Each childNode As TreeNode(Of E) In n.Children
                For Each childElement As E In Me.PreOrderElement(childNode)
                    Yield childElement
                Next
            Next
        End Function


        ''' <summary>
        ''' Returns an enumerator of the tree in a <see cref="Enums.TreeTraversalTypes"/> PreOrder.
        ''' </summary>
        ''' <returns></returns>
        Protected Iterator Function PreOrderEnumerator() As IEnumerator(Of TreeNode(Of E))
            For Each treeNode As TreeNode(Of E) In Me.PreOrder()
                Yield treeNode
            Next
        End Function


        ''' <summary>
        ''' Returns a IEnumerable of the tree in a <see cref="Enums.TreeTraversalTypes"/> PreOrder.
        ''' </summary>
        ''' <param name="n">The node to be used as beginning traversal to the tree.</param>
        ''' <returns></returns>
        Public Iterator Function PreOrder(Optional ByVal n As TreeNode(Of E) = Nothing) As IEnumerable(Of TreeNode(Of E))
            ' Returns if the Tree is empty.
            If n Is Nothing AndAlso Me._Root Is Nothing Then Return

            ' Set n to Root since there's no start node specified.
            If n Is Nothing Then n = Me._Root

            ' Nested iterators pass each item up through every level, so an item at depth d goes
            ' through d + 1 iterators and a deep tree nests that many enumerators.
            Yield n

            For Each childNode As TreeNode(Of E) In n.Children
                For Each descendantNode As TreeNode(Of E) In Me.PreOrder(childNode)
                    Yield descendantNode
                Next
            Next
        End Function

#End Region

#Region " Traversals - PostOrder "

        ''' <summary>
        ''' Returns an enumerator of the tree in a <see cref="Enums.TreeTraversalTypes"/> PostOrder.
        ''' </summary>
        ''' <returns></returns>
        Protected Iterator Function PostOrderElementEnumerator() As IEnumerator(Of E)
            For Each treeElement As E In Me.PostOrderElement()
                Yield treeElement
            Next
        End Function


        ''' <summary>
        ''' Returns an IEnumerable of the tree's elements in a <see cref="Enums.TreeTraversalTypes"/> PostOrder.
        ''' </summary>
        ''' <param name="n">The node to be used as beginning traversal to the tree.</param>
        ''' <returns></returns>
        Public Iterator Function PostOrderElement(Optional ByVal n As TreeNode(Of E) = Nothing) As IEnumerable(Of E)
            ' Returns if the Tree is empty.
            If n Is Nothing AndAlso Me._Root Is Nothing Then Return

            ' Set n to Root since there's no start node specified.
            If n Is Nothing Then n = Me._Root

            For Each childNode As TreeNode(Of E) In n.Children
                For Each childElement As E In Me.PostOrderElement(childNode)
                    Yield childElement
                Next
            Next

            Yield n.Element
        End Function


        ''' <summary>
        ''' Returns an enumerator of the tree in a <see cref="Enums.TreeTraversalTypes"/> PostOrder.
        ''' </summary>
        ''' <returns></returns>
        Protected Iterator Function PostOrderEnumerator() As IEnumerator(Of TreeNode(Of E))
            For Each treeNode As TreeNode(Of E) In Me.PostOrder()
                Yield treeNode
            Next
        End Function


        ''' <summary>
        ''' Returns a IEnumerable of the tree in a <see cref="Enums.TreeTraversalTypes"/> PostOrder.
        ''' </summary>
        ''' <param name="n">The node to be used as beginning traversal to the tree.</param>
        ''' <returns></returns>
        Public Iterator Function PostOrder(Optional ByVal n As TreeNode(Of E) = Nothing) As IEnumerable(Of TreeNode(Of E))
            ' Returns if the Tree is empty.
            If n Is Nothing AndAlso Me._Root Is Nothing Then Return

            ' Set n to Root since there's no start node specified.
            If n Is Nothing Then n = Me._Root

            For Each childNode As TreeNode(Of E) In n.Children
                For Each descendantNode As TreeNode(Of E) In Me.PostOrder(childNode)
                    Yield descendantNode
                Next
            Next

            Yield n
        End Function

#End Region

#Region " Traversals - BreadthFirst "

        ''' <summary>
        ''' Returns an enumerator of the tree in a <see cref="Enums.TreeTraversalTypes"/> BreadthFirst.
        ''' </summary>
        ''' <returns></returns>
        Private Iterator Function BreadthFirstElementEnumerator() As IEnumerator(Of E)
            For Each treeElement As E In Me.BreadthFirstElement()
                Yield treeElement
            Next
        End Function


        ''' <summary>
        ''' Returns an IEnumerable of the tree's elements in a <see cref="Enums.TreeTraversalTypes"/> BreadthFirst.
        ''' </summary>
        ''' <returns></returns>
        Public Iterator Function BreadthFirstElement() As IEnumerable(Of E)
            ' The tree is empty if there is no root, move on.
            If Me._Root Is Nothing Then Return

            ' Tree isn't empty, so lets enqueue the root node.
            Dim queue As New Queue(Of TreeNode(Of E))()
            queue.Enqueue(Me._Root)

            While queue.Count <> 0
                Dim node As TreeNode(Of E) = queue.Dequeue()

                Yield node.Element

                ' Add the dequeued node's children into the queue.
                For Each child As TreeNode(Of E) In node.Children
                    queue.Enqueue(child)
                Next
            End While
        End Function


        ''' <summary>
        ''' Returns an enumerator of the tree in a <see cref="Enums.TreeTraversalTypes"/> BreadthFirst.
        ''' </summary>
        ''' <returns></returns>
        Protected Iterator Function BreadthFirstEnumerator() As IEnumerator(Of TreeNode(Of E))
            For Each treeNode As TreeNode(Of E) In Me.BreadthFirst()
                Yield treeNode
            Next
        End Function


        ''' <summary>
        ''' Returns a IEnumerable of the tree in a <see cref="Enums.TreeTraversalTypes"/> BreadthFirst.
        ''' </summary>
        ''' <returns></returns>
        Public Iterator Function BreadthFirst() As IEnumerable(Of TreeNode(Of E))
            ' The tree is empty if there is no root, move on.
            If Me._Root Is Nothing Then Return

            ' Tree isn't empty, so lets enqueue the root node.
            Dim queue As New Queue(Of TreeNode(Of E))()
            ' Always starts from the root; children are queued after their parent, so the tree is
            ' yielded level by level.
            queue.Enqueue(Me._Root)

            While queue.Count <> 0
                Dim node As TreeNode(Of E) = queue.Dequeue()

                Yield node

                ' Add the dequeued node's children into the queue.
                For Each child As TreeNode(Of E) In node.Children
                    queue.Enqueue(child)
                Next
            End While
        End Function

#End Region

#Region " Traversals - EulerTour "

        ''' <summary>
        ''' Returns an enumerator of the tree in a <see cref="Enums.TreeTraversalTypes"/> EulerTour.
        ''' </summary>
        ''' <returns></returns>
        Private Iterator Function EulerTourElementEnumerator() As IEnumerator(Of E)
            For Each treeElement As E In Me.EulerTourElement()
                Yield treeElement
            Next
        End Function


        ''' <summary>
        ''' Returns an IEnumerable of the tree's elements in a <see cref="Enums.TreeTraversalTypes"/> EulerTour.
        ''' </summary>
        ''' <param name="n">The node to be used as beginning traversal to the tree.</param>
        ''' <returns></returns>
        Public Iterator Function EulerTourElement(Optional ByVal n As TreeNode(Of E) = Nothing) As IEnumerable(Of E)
            ' Returns if the Tree is empty.
            If n Is Nothing AndAlso Me._Root Is Nothing Then Return

            ' Set n to Root since there's no start node specified.
            If n Is Nothing Then n = Me._Root

            ' As in EulerTour, each element appears twice, once on the way down and once on the
            ' way back up.
            Yield n.Element

            For Each childNode As TreeNode(Of E) In n.Children
                For Each childElement As E In Me.EulerTourElement(childNode)
                    Yield childElement
                Next
            Next

            Yield n.Element
        End Function


        ''' <summary>
        ''' Returns an enumerator of the tree in a <see cref="Enums.TreeTraversalTypes"/> EulerTour.
        ''' </summary>
        ''' <returns></returns>
        Protected Iterator Function EulerTourEnumerator() As IEnumerator(Of TreeNode(Of E))
            For Each treeNode As TreeNode(Of E) In Me.EulerTour()
                Yield treeNode
            Next
        End Function


        ''' <summary>
        ''' Returns a IEnumerable of the tree in a <see cref="Enums.TreeTraversalTypes"/> EulerTour.
        ''' </summary>
        ''' <param name="n">The node to be used as beginning traversal to the tree.</param>
        ''' <returns></returns>
        Public Iterator Function EulerTour(Optional ByVal n As TreeNode(Of E) = Nothing) As IEnumerable(Of TreeNode(Of E))
            ' Returns if the Tree is empty.
            If n Is Nothing AndAlso Me._Root Is Nothing Then Return

            ' Set n to Root since there's no start node specified.
            If n Is Nothing Then n = Me._Root

            ' Each node is yielded twice, before and after its children, so the sequence has 2 ×
            ' Size items. Example: root R with children A and B gives R, A, A, B, B, R.
            Yield n

            For Each childNode As TreeNode(Of E) In n.Children
                For Each descendantNode As TreeNode(Of E) In Me.EulerTour(childNode)
                    Yield descendantNode
                Next
            Next

            Yield n
        End Function

#End Region

#End Region

    End Class

End Namespace
