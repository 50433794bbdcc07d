Namespace Controls.ControlHelpers.WorkSpaceHelpers
    ''' <summary>
    ''' Carries the command parameter of the context-menu item a workspace item was clicked with.
    ''' </summary>
    Public Class ContextMenuItemClickedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Parameters As Object

        Public Sub New(p As Object)
            Parameters = p
        End Sub
    End Class
End Namespace
