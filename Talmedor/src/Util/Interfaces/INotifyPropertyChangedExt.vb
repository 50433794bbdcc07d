Imports System.ComponentModel

Namespace Util.Interfaces
    ''' <summary>
    ''' INotifyPropertyChanged whose PropertyChanged may carry a <see cref="EventArguments.PropertyChangedExtEventArgs(Of T)"/> with the old and new values.
    ''' </summary>
    Public Interface INotifyPropertyChangedExt
        Inherits INotifyPropertyChanged
    End Interface
End Namespace
