''' <summary>
''' Adds no code-behind members to the class declared here.
''' </summary>
Public Class Tactical_WorkSpace

End Class
