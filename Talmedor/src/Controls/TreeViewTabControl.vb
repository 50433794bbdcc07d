' A tab control that mirrors its tab headers into a TreeView named Part_TreeView, taken from its
' template, and navigates tabs from that tree. When the template is applied, each TabItem becomes
' a tree node. TabControls found in tab content become child nodes, and their own tab headers are
' collapsed. Selecting a tree node collects the header chain from that node up to the root.
' FocusTab then walks the tabs from the outer control inward, selecting the first tab at each
' level whose header matches.
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
    Public Class TreeViewTabControl
        Inherits TabControl

        Public Sub New()

        End Sub

        ' Overrides
        Private WithEvents _tView As TreeView
        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            ' If the template lacks this part, no tree is built and tree selection does nothing.
            _tView = TryCast(GetTemplateChild("Part_TreeView"), TreeView)
            If Not _tView Is Nothing Then
                ' The tree is filled once, from the items present when the template is applied.
                For Each item In GetHeaders(Items)
                    _tView.Items.Add(item)
                Next
            End If
        End Sub

        ' Helper functions
        Private Function GetHeaders(fromItems As ItemCollection) As List(Of TreeViewItem)
            Dim returnList As New List(Of TreeViewItem)
            ' Every item must be a TabItem, because the For Each cast throws for any other item
            ' type.
            For Each tabItem As TabItem In fromItems
                Dim sideTreeViewItem As New TreeViewItem With {
                    .Header = tabItem.Header
                }
                If tabItem.HasContent AndAlso TypeOf tabItem.Content Is TabControl Then
                    ' Collapses the nested control's tab headers so navigation happens only
                    ' through the tree. This replaces any ItemContainerStyle that control already
                    ' had.
                    Dim _style As New Style
                    _style.Setters.Add(New Setter(VisibilityProperty, Visibility.Collapsed))
                    CType(tabItem.Content, TabControl).ItemContainerStyle = _style
                    For Each item In GetHeaders(CType(tabItem.Content, TabControl).Items)
                        sideTreeViewItem.Items.Add(item)
                    Next
                End If
                returnList.Add(sideTreeViewItem)
            Next
            Return returnList
        End Function

        Private Sub _tView_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles _tView.SelectedItemChanged
            If e.NewValue IsNot Nothing Then
                If TypeOf e.NewValue Is TreeViewItem Then
                    ' Pushing from the selected node upward leaves the outermost header on top of
                    ' the stack.
                    Dim stack As New Stack(Of String)
                    GetTabHeaders(CType(e.NewValue, TreeViewItem), stack)
                    If stack.Count Then
                        FocusTab(stack, Items)
                    End If
                End If
            End If
        End Sub

        Private Sub GetTabHeaders(tViewItem As TreeViewItem, ByRef st As Stack(Of String))
            st.Push(tViewItem.Header)
            ' A nested node's Parent is its enclosing TreeViewItem. Top-level nodes have the
            ' TreeView as their parent, which ends the recursion.
            If Not tViewItem.Parent Is Nothing Then
                If TypeOf tViewItem.Parent Is TreeViewItem Then
                    GetTabHeaders(CType(tViewItem.Parent, TreeViewItem), st)
                End If
            End If
        End Sub


        Private Sub FocusTab(ByRef st As Stack(Of String), iCollection As ItemCollection)
            If st.Count Then
                For Each tabItem As TabItem In iCollection
                    ' st(0) reads the top of the stack, which is the outermost header not yet
                    ' matched. Headers are compared by value, so the first tab with an equal
                    ' header wins.
                    If tabItem.Header = st(0) Then
                        st.Pop()
                        ' Selects the tab in its owning TabControl before descending, so every
                        ' level on the path becomes visible.
                        CType(tabItem.Parent, TabControl).SelectedItem = tabItem
                        ' Descends only when headers remain and the tab's content is a TabControl.
                        ' Otherwise any remaining headers are left unmatched.
                        If st.Count Then
                            If TypeOf tabItem.Content Is TabControl Then
                                FocusTab(st, CType(tabItem.Content, TabControl).Items)
                                Exit For
                            Else
                                Exit For
                            End If
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If
        End Sub
    End Class
End Namespace
