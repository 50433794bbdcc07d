Imports Talmedor.Util.Interfaces

Namespace Controls.ControlHelpers.WorkSpaceHelpers
    ''' <summary>
    ''' Event handler when a property on an IWorkspaceItem is edited.
    ''' </summary>
    Public Class WorkSpaceItemPropertyEditedEventArgs
            ''' <summary>
            ''' Holds any object the raiser supplies. No type is enforced, so handlers must cast it
            ''' to what they expect.
            ''' </summary>
            Private ReadOnly _parameter As Object

            Public ReadOnly Property Parameter As Object
                Get
                    Return _parameter
                End Get
            End Property

            Public Sub New(p As Object)
                _parameter = p
            End Sub
        End Class
End Namespace
