' Read-only event data carrying a resource name and the kind of change. The loader's watcher
' handlers raise it, and ToString returns just the name.
Imports Talmedor.Styling.Enums

Namespace Styling.EventArguments
Public Class ResourceChangeEventArgs
	Inherits EventArgs

	Private ReadOnly _resourceName As String
	Public ReadOnly Property ResourceName As String
		Get
			Return _resourceName
		End Get
	End Property

	Private ReadOnly _change As ResourceChanges
	Public ReadOnly Property Change As ResourceChanges
		Get
			Return _change
		End Get
	End Property

	Public Sub New(resourceName As String, change As ResourceChanges)
		_resourceName = resourceName
		_change = change
	End Sub

	Public Overrides Function ToString() As String
		Return _resourceName
	End Function
End Class
End Namespace
