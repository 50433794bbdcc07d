' CheckBox subclass that also toggles IsChecked when Enter is released; checked becomes unchecked,
' while unchecked or indeterminate becomes checked.
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Controls
    Public Class ThemedCheckBox
        Inherits CheckBox

        Public Sub New()
            MyBase.New()
        End Sub

        ' Handlers
        Private Sub ThemedCheckBox_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
            If e.Key = Key.Enter Then
                If IsChecked = True Then
                    IsChecked = False
                Else
                    IsChecked = True
                End If
            End If
        End Sub
    End Class
End Namespace
