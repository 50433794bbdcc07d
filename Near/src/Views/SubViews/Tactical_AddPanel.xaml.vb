Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_AddPanel.xaml
''' </summary>
Public Class Tactical_AddPanel

End Class
End Namespace
