Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_EditSystem.xaml
''' </summary>
Public Class Tactical_EditSystem

End Class
End Namespace
