' Records the licence decision on the shared manager: accepting sets AppSettings.EulaAccepted and
' saves through SaveSystems before closing, while declining closes without changing settings.
Imports System.Windows

Public Class EulaWindow
    Private WithEvents _nearManager As Near.Core.NearManager

    Public Sub New(manager As Near.Core.NearManager)
        InitializeComponent()
        _nearManager = manager
    End Sub

    Private Sub AcceptButton_Click(sender As Object, e As RoutedEventArgs) Handles AcceptButton.Click
        _nearManager.AppSettings.EulaAccepted = True
        _nearManager.SaveSystems()
        Me.Close()
    End Sub

    Private Sub NotAcceptButton_Click(sender As Object, e As RoutedEventArgs) Handles NotAcceptButton.Click
        Me.Close()
    End Sub
End Class
