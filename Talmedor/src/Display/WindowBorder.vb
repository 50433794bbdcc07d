Imports System
Imports System.Windows
Imports Talmedor.Display.Enums

Namespace Display
''' <summary>
''' Represents a part of a window that is a border.
''' </summary>
Public Class WindowBorder

#Region "Properties"

    Private _element As FrameworkElement
    Private _position As BorderPosition

    ' Gets the wrapped window border.
    Public Property Element As FrameworkElement
        Get
            Return _element
        End Get
        Private Set(value As FrameworkElement)
            _element = value
        End Set
    End Property

    ' Gets the position of the window border.
    Public Property Position As BorderPosition
        Get
            Return _position
        End Get
        Private Set(value As BorderPosition)
            _position = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Creates a new instance used to identify a border of the window.
    ''' </summary>
    Public Sub New(position As BorderPosition, element As FrameworkElement)
        ' Only the element is required; the position is taken as given. Both are fixed after
        ' construction, and the resizer finds a border by comparing its element with the event
        ' sender.
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If

        ' Initialize properties.
        _position = position
        _element = element
    End Sub

End Class
End Namespace
