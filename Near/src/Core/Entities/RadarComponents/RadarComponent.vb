' Base for radar elements: each gets an id and a style key once, in the constructor, and
' subclasses supply how to build a WPF shape and an underlying object, how to release themselves,
' and how to apply state changes, styles and storyboards.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports Near.Core.Entities.EventArguments

Namespace Core.Entities.RadarComponents
    Public MustInherit Class RadarComponent

        Protected _Id As String
        Public ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Protected _StyleKey As String
        Public ReadOnly Property StyleKey As String
            Get
                Return _StyleKey
            End Get
        End Property

        Public Sub New(cId As String, key As String)
            _Id = cId
            _StyleKey = key
        End Sub

        Public MustOverride Function CreateShape() As Shape
        Public MustOverride Function CreateObject() As Object
        Public MustOverride Function Dispose() As Boolean
        ''' <summary>
        ''' Each Try method returns a Boolean so callers can tell whether the change took effect.
        ''' </summary>
        Public MustOverride Function TrySetState(stateChanges As SystemStateChangedEventArgs, Optional stateObj As Object = Nothing) As Boolean
        Public MustOverride Function TrySetStyle(newStyle As Style, Optional key As String = Nothing) As Boolean
        Public MustOverride Function TryStartAnimation(anim As Storyboard) As Boolean

    End Class
End Namespace
