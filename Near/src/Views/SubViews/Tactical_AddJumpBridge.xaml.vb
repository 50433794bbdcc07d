' Code-behind whose only logic is one SetFilter handler, wired through a Handles clause to both
' system search combo boxes.
Imports Talmedor.Controls

Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_AddJumpBridge.xaml
''' </summary>
Public Class Tactical_AddJumpBridge

  ''' <summary>
  ''' Sender is never read, so either box raising SetFilter gets identical treatment.
  ''' </summary>
  Private Sub SystemsSearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) Handles SystemASearchComboBox.SetFilter, SystemBSearchComboBox.SetFilter
    e.Handled = True
  End Sub

End Class
End Namespace
