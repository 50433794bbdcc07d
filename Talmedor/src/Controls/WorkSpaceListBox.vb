' Declares a WPF ListBox subclass that adds no members of its own.
Imports System.Windows.Controls

Namespace Controls
	Public Class WorkSpaceListBox
		Inherits ListBox
	End Class
End Namespace
