Namespace Api
    ''' <summary>
    ''' ESI sovereignty routes.
    ''' </summary>
    Public Class SovereigntyApi
        Inherits ApiClient

        ''' <summary>
        ''' Creates the API on the ESI address of the given configuration.
        ''' </summary>
        Public Sub New(configuration As Configuration)
            MyBase.New(configuration)
        End Sub

#Region "Methods"

        ''' <summary>
        ''' GET /sovereignty/map/: the sovereignty holder of every solar system.
        ''' </summary>
        Public Function GetSovereigntyMapAsyncWithHttpInfo(Optional datasource As String = Nothing,
                                                           Optional ifNoneMatch As String = Nothing) As Task(Of ApiResponse(Of List(Of GetSovereigntyMap200Ok)))
            Return GetAsync(Of List(Of GetSovereigntyMap200Ok))("/sovereignty/map/", datasource, ifNoneMatch)
        End Function

#End Region

    End Class
End Namespace
