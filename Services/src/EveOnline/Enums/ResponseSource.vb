Namespace EveOnline.Enums
    ''' <summary>
    ''' Defines the source of the response.
    ''' </summary>
    <System.Flags()>
    Public Enum ResponseSource
        ''' <summary>
        ''' The response is loaded directly from cache because cache is not out of date.
        ''' </summary>
        CacheValid = 1

        ''' <summary>
        ''' The response is loaded from HttpWebRequest because chache was out of date.
        ''' </summary>
        CacheInValid = 2

        ''' <summary>
        ''' The resposne is loaded from Http-WebRequest.
        ''' </summary>
        HttpWebRequest = 4

        ''' <summary>
        ''' An error occured.
        ''' </summary>
        [Error] = 8

        ''' <summary>
        ''' The data is available from an ftp-server.
        ''' </summary>
        FtpDownload = 16
    End Enum
End Namespace
