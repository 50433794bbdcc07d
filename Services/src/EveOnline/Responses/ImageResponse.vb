Imports System.Windows.Media.Imaging
Imports System.IO
Imports Services.EveOnline.ErrorEntities
Imports Services.EveOnline.Enums
Imports System.Threading

Namespace EveOnline.Responses
    ''' <summary>
    ''' A bitmap loaded from a cached file. Load failures become SystemError 9, with Source set to
    ''' Error.
    ''' </summary>
    Public Class ImageResponse
        Friend _ErrorList As New List(Of ErrorEntity)
        Friend _Source As ResponseSource
        Protected _responseData As BitmapImage

        ''' <summary>
        '''     The list of errors that occurred trying to parse the xml response.
        ''' </summary>
        Public ReadOnly Property Errors As List(Of ErrorEntity)
            Get
                Return _ErrorList
            End Get
        End Property

        ''' <summary>
        '''     Gets the category of where the response was received from.
        ''' </summary>
        Public ReadOnly Property Source As ResponseSource
            Get
                Return _Source
            End Get
        End Property

        ''' <summary>
        '''     The BitmapImage
        ''' </summary>
        Public ReadOnly Property ResponseData() As BitmapImage
            Get
                Return _responseData
            End Get
        End Property

        Public Sub New(ByVal filePath As String, ByVal source As ResponseSource,
                       Optional ByVal retryCount As UInteger = 5, Optional ByVal retryDelay As Long = 1000,
                       Optional ByVal freezeImage As Boolean = True)
            Dim i As UInteger = 0
            ' Blocks the calling thread until the file can be opened exclusively. The body runs at
            ' most retryCount + 1 times, so the defaults allow up to six waits of 1000 ms.
            ' retryDelay must fit in an Integer or CInt throws.
            While Not CanOpenExclusively(New FileInfo(filePath)) AndAlso i <= retryCount
                Thread.Sleep(CInt(retryDelay))
                i += 1
            End While

            ' One last check after the loop; a missing file also fails here.
            If Not CanOpenExclusively(New FileInfo(filePath)) Then
                _ErrorList.Add(New SystemError(9))
                _Source = ResponseSource.Error
                Return
            End If

            Try
                Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim bi As BitmapImage = New BitmapImage()
                    bi.BeginInit()
                    bi.StreamSource = stream
                    ' OnLoad decodes the whole image during EndInit, so the stream can be closed
                    ' when the Using block ends.
                    bi.CacheOption = BitmapCacheOption.OnLoad
                    bi.EndInit()
                    ' A frozen bitmap is read-only and can be used from other threads.
                    If freezeImage Then bi.Freeze()
                    _responseData = bi
                End Using
                _Source = source
            Catch ex As Exception
                _ErrorList.Add(New SystemError(9))
                _Source = ResponseSource.Error
            End Try
        End Sub

        Public Sub New(ByVal errorList As List(Of ErrorEntity))
            _ErrorList = errorList
            _Source = ResponseSource.Error
        End Sub

        Private Function CanOpenExclusively(file As FileInfo) As Boolean
            Try
                ' Returns True when the file is free, meaning it opens for read with no
                ' sharing. Any exception gives False, including a missing file.
                Dim stream As FileStream = file.Open(FileMode.Open, FileAccess.Read, FileShare.None)
                stream.Close()
            Catch ex As Exception
                'the file is unavailable because it is:
                'still being written to
                'or being processed by another thread
                'or does not exist (has already been processed)
                If TypeOf ex Is IOException Then IsFileLocked(ex)
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        '''     Detects if file is Locked
        ''' </summary>
        ''' <param name="exception">The exception.</param>
        ''' <returns>Boolean - returns true if file is Locked</returns>
        Private Shared Function IsFileLocked(exception As Exception) As Boolean
            ' The mask keeps the low 16 bits of the HRESULT; for example, 0x80070020 gives 32.
            Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(exception) And
                                       ((1 << 16) - 1)
            Return errorCode = 32 OrElse errorCode = 33
        End Function


        ''' <summary>
        '''     Print some helpful information about the response.
        ''' </summary>
        ''' <returns>System.String.</returns>
        Public Overrides Function ToString() As String
            Return _
                String.Format("{0} -- Errors: {1} -- Image: {2}", _Source.ToString(), _ErrorList.Count.ToString(),
                              IIf(_responseData IsNot Nothing, "True", "False"))
        End Function
    End Class
End Namespace
