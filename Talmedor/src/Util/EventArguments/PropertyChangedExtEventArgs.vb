Imports System.ComponentModel

Namespace Util.EventArguments
    ''' <summary>
    ''' PropertyChangedEventArgs which also carry the value before and after the change.
    ''' </summary>
    Public Class PropertyChangedExtEventArgs(Of T)
        Inherits PropertyChangedEventArgs

#Region "Properties"
        ''' <summary>
        ''' The value before the change.
        ''' </summary>
        Public ReadOnly Property OldValue As T

        ''' <summary>
        ''' The value after the change.
        ''' </summary>
        Public ReadOnly Property NewValue As T
#End Region

#Region "Constructor"
        Public Sub New(oldVal As T, newVal As T, Optional propName As String = Nothing)
            MyBase.New(propName)
            OldValue = oldVal
            NewValue = newVal
        End Sub
#End Region

    End Class
End Namespace
