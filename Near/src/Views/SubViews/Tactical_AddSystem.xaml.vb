' Code-behind with one SetFilter handler for SystemsSearchComboBox; it only sets Handled on the
' event arguments.
Imports Talmedor.Controls

Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_AddSystem.xaml
''' </summary>
Public Class Tactical_AddSystem

  Private Sub SystemsSearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) Handles SystemsSearchComboBox.SetFilter
    e.Handled = True
  End Sub

End Class
End Namespace
