Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_Note.xaml
''' </summary>
Public Class Tactical_Note

End Class
End Namespace
