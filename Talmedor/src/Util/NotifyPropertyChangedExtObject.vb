Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Talmedor.Util.EventArguments
Imports Talmedor.Util.Interfaces

Namespace Util
    ''' <summary>
    ''' Base class for objects which notify about property changes, optionally with the old and new values.
    ''' </summary>
    <Serializable>
    Public Class NotifyPropertyChangedExtObject
        Implements INotifyPropertyChangedExt

#Region "INotifyProperty"
        ''' <summary>
        ''' INotifyPropertyChanged implementation
        ''' </summary>
        <NonSerialized>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(Of T)(oldVal As T, newVal As T, <CallerMemberName> Optional propName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedExtEventArgs(Of T)(oldVal, newVal, propName))
        End Sub

        Protected Sub OnPropertyChanged(<CallerMemberName> Optional propName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Sets the backing field and raises PropertyChanged if the value changed. Returns whether it changed.
        ''' </summary>
        Protected Function SetProperty(Of T)(ByRef backingField As T, newVal As T, <CallerMemberName> Optional propName As String = Nothing, Optional provideChange As Boolean = True) As Boolean
            Dim oldVal As T = backingField
            If EqualityComparer(Of T).Default.Equals(backingField, newVal) Then Return False

            backingField = newVal
            If provideChange Then OnPropertyChanged(oldVal, newVal, propName) Else OnPropertyChanged(propName)
            Return True
        End Function
#End Region

    End Class
End Namespace
