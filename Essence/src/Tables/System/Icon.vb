Namespace Tables.System
    ''' <summary>
    ''' An icon of the game's static data. No icon table is read, so entries keep only their icon id.
    ''' </summary>
    Public Class Icon
    End Class
End Namespace
