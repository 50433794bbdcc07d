Imports System.Runtime.CompilerServices
Imports Near.Core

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

        ''' <summary>
        ''' Capitalises the first character of each space-separated word and lowercases the rest
        ''' (see <see cref="ApplicationConstants.ToProper"/>).
        ''' </summary>
        <Extension()>
        Public Function ToProper(str As String) As String
            Return ApplicationConstants.ToProper(str)
        End Function

    End Module

End Namespace
