''' <summary>
''' Declares an empty class with no members or behavior of its own.
''' </summary>
Public Class Tactical_ParsedIntel

End Class
