' Code-behind holding a single SetFilter handler for RegionSearchComboBox, which sets Handled on
' the event arguments and nothing else.
Imports Talmedor.Controls

Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_AddRegion.xaml
''' </summary>
Public Class Tactical_AddRegion
  Private Sub RegionSearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) Handles RegionSearchComboBox.SetFilter
    e.Handled = True
  End Sub
End Class
End Namespace
