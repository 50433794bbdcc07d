Imports System.Runtime.CompilerServices

Namespace Util

    ''' <summary>
    ''' Extension methods for strings.
    ''' </summary>
    Public Module StringExtensions

        ''' <summary>
        ''' Compares two strings ordinally, ignoring case.
        ''' </summary>
        <Extension()>
        Public Function EqualsOic(str As String, other As String) As Boolean
            Return String.Equals(str, other, StringComparison.OrdinalIgnoreCase)
        End Function

    End Module

End Namespace
