Namespace Models.IO

    ''' <summary>
    ''' A profile file: its full path and its name without the extension.
    ''' </summary>
    Public Class FileInfo

#Region "Properties"

        ''' <summary>
        ''' Gets the full path of the file.
        ''' </summary>
        Public ReadOnly Property FullPath As String

        ''' <summary>
        ''' Gets the file name without its extension (the profile name).
        ''' </summary>
        Public ReadOnly Property Name As String

#End Region

        Public Sub New(path As String)
            FullPath = path
            Name = System.IO.Path.GetFileNameWithoutExtension(path)
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

End Namespace
