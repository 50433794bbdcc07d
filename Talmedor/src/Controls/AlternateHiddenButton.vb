Namespace Controls
    ''' <summary>
    ''' AlternateHiddenButton example
    ''' </summary>
    Public Class AlternateHiddenButton
        Inherits System.Windows.Controls.Button


    End Class

End Namespace
