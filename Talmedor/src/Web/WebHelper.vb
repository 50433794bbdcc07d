' Shared helpers for web data: turning a Unix time in seconds into local time, and formatting byte
' counts as readable sizes. ByteValueConverter formats the current value, then formats an optional
' total with the same unit rules, and joins the two with " / " only when a nonzero total was
' given. Both methods are stateless.
Namespace Web
    Public Class WebHelper

#Region "Methods"

        ''' <summary>
        ''' Adds the given seconds to the Unix epoch and converts the result to local time; a Double
        ''' allows fractional seconds. For example, 86400 gives 2 January 1970 at midnight UTC,
        ''' shown in the local offset.
        ''' </summary>
        Public Shared Function UnixTimeStampToDateTime(ByVal unixTimeStamp As Double) As DateTime
            ' Kind Utc marks the epoch as UTC, so ToLocalTime shifts it by the machine's offset.
            Dim dateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)

            dateTime = dateTime.AddSeconds(unixTimeStamp).ToLocalTime()

            Return dateTime
        End Function

        ''' <summary>
        ''' Picks the largest unit of 1024, 1024² (1048576) or 1024³ (1073741824) that the value
        ''' reaches and prints two decimals in the current thread's culture. For example, 1536 gives
        ''' 1.50 kB and 500 gives 500 with the culture's default decimals plus " Bytes".
        ''' ofTotalByteValue defaults to 0, which means no total is shown.
        ''' </summary>
        Public Shared Function ByteValueConverter(ByVal byteValue As ULong, Optional ByVal ofTotalByteValue As ULong = Nothing) As String
            Dim currentDownloadSizeString = String.Empty
            Dim totalDownloadSizeString As String = Nothing

            If byteValue >= 1024 Then
                If byteValue >= 1048576 Then
                    ' GB is the top unit, so 5 TB prints as 5,120.00 GB in a culture using commas.
                    If byteValue >= 1073741824 Then
                        currentDownloadSizeString = (CDbl(byteValue) / 1024 / 1024 / 1024).ToString("n2",
                                                                                                    System.Threading.Thread.CurrentThread.CurrentCulture) & " GB"
                    Else
                        currentDownloadSizeString = (CDbl(byteValue) / 1024 / 1024).ToString("n2",
                                                                                            System.Threading.Thread.CurrentThread.CurrentCulture) & " MB"
                    End If
                Else
                    currentDownloadSizeString = (CDbl(byteValue) / 1024).ToString("n2",
                                                                                System.Threading.Thread.CurrentThread.CurrentCulture) & " kB"
                End If
            Else
                ' The "n" format with no precision uses the culture's default number of decimals
                ' and group separators.
                currentDownloadSizeString = byteValue.ToString("n",
                                                               System.Threading.Thread.CurrentThread.CurrentCulture) & " Bytes"
            End If

            ' A total of 0, the default, skips this block, so totalDownloadSizeString stays
            ' Nothing.
            If ofTotalByteValue <> 0 Then
                If ofTotalByteValue >= 1024 Then
                    If ofTotalByteValue >= 1048576 Then
                        If ofTotalByteValue >= 1073741824 Then
                            totalDownloadSizeString = (CDbl(ofTotalByteValue) / 1024 / 1024 / 1024).ToString("n2",
                                                                                                             System.Threading.Thread.CurrentThread.CurrentCulture) & " GB"
                        Else
                            totalDownloadSizeString = (CDbl(ofTotalByteValue) / 1024 / 1024).ToString("n2",
                                                                                                     System.Threading.Thread.CurrentThread.CurrentCulture) & " MB"
                        End If
                    Else
                        totalDownloadSizeString = (CDbl(ofTotalByteValue) / 1024).ToString("n2",
                                                                                           System.Threading.Thread.CurrentThread.CurrentCulture) & " kB"
                    End If
                Else
                    totalDownloadSizeString = ofTotalByteValue.ToString("n",
                                                                        System.Threading.Thread.CurrentThread.CurrentCulture) & " Bytes"
                End If
            End If

            ' Without a total only the current size is returned; with one, for example 1536 of
            ' 2097152, the result is "1.50 kB / 2.00 MB".
            If totalDownloadSizeString = Nothing Then
                Return currentDownloadSizeString
            Else
                Return currentDownloadSizeString & " / " & totalDownloadSizeString
            End If
        End Function

#End Region

    End Class
End Namespace
