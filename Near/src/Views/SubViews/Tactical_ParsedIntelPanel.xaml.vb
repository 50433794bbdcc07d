Imports Near.Core
Imports Near.Util.Common.ExtensionMethods
Namespace Views.SubViews
''' <summary>
''' Declares the panel class inside Views.SubViews with no members of its own.
''' </summary>
Public Class Tactical_ParsedIntelPanel

End Class
End Namespace
