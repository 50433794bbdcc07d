Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_ParsedIntel.xaml
''' </summary>
Public Class Tactical_ParsedIntel

End Class
End Namespace
