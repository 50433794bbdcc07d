Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_EditPanel.xaml
''' </summary>
Public Class Tactical_EditPanel

End Class
End Namespace
