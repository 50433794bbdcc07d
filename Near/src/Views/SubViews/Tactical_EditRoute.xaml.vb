' Code-behind whose only logic is one SetFilter handler wired to both edit search combo boxes for
' the route's systems.
Imports Talmedor.Controls

Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_EditRoute.xaml
''' </summary>
Public Class Tactical_EditRoute

  ''' <summary>
  ''' Sender is ignored, so both boxes are treated identically.
  ''' </summary>
  Private Sub SystemsSearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) Handles SystemAEditSearchComboBox.SetFilter, SystemBEditSearchComboBox.SetFilter
    e.Handled = True
  End Sub

End Class
End Namespace
