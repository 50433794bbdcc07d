' Holds a read-only key id and verification code. The two-argument constructor is the only path
' that sets them, and it rejects ids of zero or less and blank codes. DeepCopy goes back through
' that same check.
Namespace EveOnline

    ''' <summary>
    ''' Implementation for the Eve Online api keys.
    ''' </summary>
    <Serializable>
    Public Class ApiKey


        Private ReadOnly _keyId As Integer
        Public ReadOnly Property KeyId As Integer
            Get
                Return Me._keyId
            End Get
        End Property

        Private ReadOnly _verCode As String
        Public ReadOnly Property VerCode As String
            Get
                Return Me._verCode
            End Get
        End Property

        ''' <summary>
        ''' Leaves KeyId at 0 and VerCode at Nothing with no check, so calling DeepCopy on such an
        ''' instance throws ArgumentException.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal kId As Integer, vCode As String)

            If kId <= 0 OrElse String.IsNullOrWhiteSpace(vCode) Then Throw New ArgumentException("Invalid api key parameter.")

            Me._keyId = kId
            Me._verCode = vCode

        End Sub

        ''' <summary>
        ''' A key 123 with code "abc" gives "123 - abc".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{Me._keyId.ToString} - {Me._verCode}"
        End Function

        Public Function DeepCopy() As ApiKey
            Return New ApiKey(Me._keyId, Me._verCode)
        End Function

    End Class

End Namespace
