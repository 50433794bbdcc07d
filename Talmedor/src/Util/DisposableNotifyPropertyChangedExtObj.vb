Namespace Util
    ''' <summary>
    ''' <see cref="NotifyPropertyChangedExtObject"/> with the IDisposable pattern.
    ''' </summary>
    <Serializable>
    Public Class DisposableNotifyPropertyChangedExtObj
        Inherits NotifyPropertyChangedExtObject
        Implements IDisposable

        Private _disposedValue As Boolean

#Region "IDisposable"
        ''' <summary>
        ''' Derived classes release their resources here and call the base.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            _disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposedValue Then Return
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
