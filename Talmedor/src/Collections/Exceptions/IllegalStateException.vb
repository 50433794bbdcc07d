' Exception that keeps a caller-supplied message and returns exactly that text from both Message
' and ToString, bypassing the base formatting.
Namespace Collections.Exceptions
Public Class IllegalStateException
	Inherits Exception

	Private ReadOnly _msg As String

	Public Overrides ReadOnly Property Message As String
		Get
			Return _msg
		End Get
	End Property

	Public Sub New(msg As String)
		_msg = msg
	End Sub

	Public Overrides Function ToString() As String
		Return _msg
	End Function
End Class
End Namespace
