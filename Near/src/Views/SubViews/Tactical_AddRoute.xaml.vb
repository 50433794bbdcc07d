' Code-behind whose only logic is one SetFilter handler shared by SystemASearchComboBox and
' SystemBSearchComboBox through a Handles clause.
Imports Talmedor.Controls

Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_AddRoute.xaml
''' </summary>
Public Class Tactical_AddRoute

  ''' <summary>
  ''' Sender is ignored, so both boxes are treated the same way.
  ''' </summary>
  Private Sub SystemsSearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) Handles SystemASearchComboBox.SetFilter, SystemBSearchComboBox.SetFilter
    e.Handled = True
  End Sub

End Class
End Namespace
