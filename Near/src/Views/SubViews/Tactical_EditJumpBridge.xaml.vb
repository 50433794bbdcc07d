' Code-behind whose only logic is a SetFilter handler shared by SystemAEditSearchComboBox and
' SystemBEditSearchComboBox.
Imports Talmedor.Controls

Namespace Views.SubViews
''' <summary>
''' Interaction logic for Tactical_EditJumpBridge.xaml
''' </summary>
Public Class Tactical_EditJumpBridge

  ''' <summary>
  ''' Neither sender nor any other field of the arguments is read; each event is simply marked
  ''' handled.
  ''' </summary>
  Private Sub SystemsSearchComboBox_SetFilter(sender As Object, e As Talmedor.Controls.EventArguments.SetFilterEventArgs) Handles SystemAEditSearchComboBox.SetFilter, SystemBEditSearchComboBox.SetFilter
    e.Handled = True
  End Sub

End Class
End Namespace
