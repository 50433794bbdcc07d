' Holds one system name, fixed at construction and read through SystemName, for an event about
' showing extended information.
Namespace EventArguments
    Public Class ShowExtendedInfoEventArgs
        Inherits EventArgs

        Private ReadOnly _systemName As String

        Public ReadOnly Property SystemName As String
            Get
                Return _systemName
            End Get
        End Property

        Public Sub New(ByVal sysName As String)
            _systemName = sysName
        End Sub

        ''' <summary>
        ''' Formatting through {0} gives an empty string, not Nothing, when the name is Nothing.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0}", _systemName)
        End Function
    End Class
End Namespace
