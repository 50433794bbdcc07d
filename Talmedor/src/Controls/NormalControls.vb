' Declares plain subclasses of Label, TextBlock and Button that add no members.
Imports System.Windows.Controls

Namespace Controls

Public Class NormalLabel
    Inherits Label
End Class

Public Class NormalTextBlock
    Inherits TextBlock
End Class

Public Class HiddenButton
    Inherits Button
End Class
End Namespace
