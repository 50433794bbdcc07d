' Holds the leaving and entering variable names of one pivot step.
Imports System.Runtime.CompilerServices

Namespace Math.Optimization.Structs
Public Structure PivotResult
    Public LeavingVariable As String
    Public EnteringVariable As String

    ''' <summary>
    ''' The constructor takes leaving then entering, but ToString prints entering first.
    ''' </summary>
    Public Sub New(ByVal l As String, ByVal e As String)
        LeavingVariable = l
        EnteringVariable = e
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Entering: {0}, leaving: {1}", EnteringVariable, LeavingVariable)
    End Function
End Structure
End Namespace
