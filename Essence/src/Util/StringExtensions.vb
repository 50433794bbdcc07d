Imports System.Runtime.CompilerServices

Namespace Util
    ''' <summary>
    ''' String helpers used as extension methods.
    ''' </summary>
    Public Module StringExtensions
        ''' <summary>
        ''' Capitalises the first character of each space-separated token and lowercases the rest:
        ''' "hello WORLD" gives "Hello World". Empty tokens from repeated or leading spaces add
        ''' nothing, a trailing space is kept, and an empty input gives an empty string.
        ''' </summary>
        <Extension>
        Public Function ToProper(ByVal str As String) As String
            Dim tmp As String = String.Empty
            Dim splitstr() As String = Split(str, " ")
            For i = 0 To splitstr.GetUpperBound(0)
                Dim tSplitStr As String = splitstr(i)
                For j = 0 To tSplitStr.Length - 1
                    If j = 0 Then
                        tmp += Char.ToUpper(tSplitStr.Chars(j))
                    Else
                        tmp += Char.ToLower(tSplitStr.Chars(j))
                    End If
                    If i <> splitstr.GetUpperBound(0) And j = tSplitStr.Length - 1 Then
                        tmp += " "
                    End If
                Next
            Next

            Return tmp
        End Function
    End Module
End Namespace
