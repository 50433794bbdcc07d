' Lets a check box toggle when Enter is released while it has keyboard focus.
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Controls
Public Class NormalCheckBox
    Inherits CheckBox

    Private Sub NormalCheckBox_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
        If e.Key = Key.Enter Then
            ' An indeterminate state becomes checked, because Not applied to Nothing stays
            ' Nothing.
            If Me.IsChecked IsNot Nothing Then
                Me.IsChecked = Not Me.IsChecked
            Else
                Me.IsChecked = True
            End If
        End If
    End Sub
End Class
End Namespace
