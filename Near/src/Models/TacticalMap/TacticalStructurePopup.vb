' Shows a TacticalSystem in a popup box of explicit width and height on the workspace, with
' optional self-removal after a delay. The box at _x, _y, sized by Width and Height, drives the
' full and partial containment checks and the midpoint. Auto-removal needs StartAutoRemoval, which
' swaps in a started timer. That timer's Tick stops it and raises OnRemoveMe with this popup as
' sender.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Namespace Models.TacticalMap
    Public Class TacticalStructurePopup
        Inherits TacticalRemovableItem

        ''' <summary>
        ''' Created with a 10-second interval but never started by the constructor. WithEvents lets
        ''' the Tick handler follow any reassignment of this field.
        ''' </summary>
        Protected WithEvents _autoRemovalTimer As New DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(10)}

        Private _tacticalSystem As TacticalSystem
        Public Property TacticalSystem As TacticalSystem
            Set
                SetProperty(_tacticalSystem, Value)
            End Set
            Get
                Return _tacticalSystem
            End Get
        End Property


        Public Sub New(id As Long, n As String, x As Double, y As Double, w As Double, h As Double, ts As TacticalSystem, fs As Double)
            ' Z-index 10, and every behaviour flag is False. The user cannot select, outline or
            ' move the popup, and it does not pass on connected-item updates or removals.
            MyBase.New(id, x, y, 10, n, False, False, False, False, False, False, False, False, False)

            Me.Width = w
            Me.Height = h

            TacticalSystem = ts
            FontSize = fs
        End Sub

        Public Overrides Function Clone() As Object
            ' Copies position, size, system and font size; the clone starts with its own idle
            ' timer.
            Return New TacticalStructurePopup(_id, _itemName, _x, _y, Me.Width, Me.Height, _tacticalSystem, FontSize)
        End Function

        Public Overrides Function IsContainedIn(selectionRectangle As Shapes.Rectangle) As Boolean
            ' Builds a Rect from the shape's Canvas.Left and Canvas.Top values and its size, then
            ' defers to the Rect overload.
            Return IsContainedIn(New Rect(Canvas.GetLeft(selectionRectangle), Canvas.GetTop(selectionRectangle), selectionRectangle.Width, selectionRectangle.Height))
        End Function

        Public Overrides Function IsContainedIn(selectionRectangle As Rect) As Boolean
            ' True only when the whole popup box lies inside the selection. For example, a
            ' selection (0, 0, 300, 200) holds a 200 x 88 popup at (50, 50).
            Return selectionRectangle.Contains(New Rect(_x, _y, Me.Width, Me.Height))
        End Function

        Public Overrides Function IsPartiallyContainedIn(r As Shapes.Rectangle) As Boolean
            Return Me.IsPartiallyContainedIn(New Rect(Canvas.GetLeft(r), Canvas.GetTop(r), r.Width, r.Height))
        End Function

        Public Overrides Function IsPartiallyContainedIn(r As Rect) As Boolean
            Return r.IntersectsWith(New Rect(_x, _y, Me.Width, Me.Height))
        End Function

        Public Overrides Function CheckContainment(r As Shapes.Rectangle) As Talmedor.Controls.Enums.ContainmentTypes
            Return CheckContainment(New Rect(Canvas.GetLeft(r), Canvas.GetTop(r), r.Width, r.Height))
        End Function

        ''' <summary>
        ''' Order matters: a box that is fully inside would also pass the intersection test.
        ''' </summary>
        Public Overrides Function CheckContainment(r As Rect) As Talmedor.Controls.Enums.ContainmentTypes
            If IsContainedIn(r) Then
                Return Talmedor.Controls.Enums.ContainmentTypes.Full
            ElseIf IsPartiallyContainedIn(r) Then
                Return Talmedor.Controls.Enums.ContainmentTypes.Partial
            End If
            Return Talmedor.Controls.Enums.ContainmentTypes.None
        End Function

        Public Overrides Function GetSaveData() As Object
            Throw New NotImplementedException()
        End Function

        Public Overrides Function GetMidPoint() As Point
            Return New Point(_x + Me.Width / 2, _y + Me.Height / 2)
        End Function

        Public Overrides Sub UpdateConnectedItem(connectedItemSender As Talmedor.Controls.ControlHelpers.WorkSpaceHelpers.WorkSpaceItem, newConnectionPointPosition As Point)
            Throw New NotImplementedException()
        End Sub

        Public Overloads Sub StartAutoRemoval(delay As TimeSpan)
            ' The old timer is stopped before it is replaced so it cannot raise a second removal.
            ' Calling this again restarts the delay.
            _autoRemovalTimer?.Stop()
            _autoRemovalTimer = New DispatcherTimer() With {.Interval = delay}
            _autoRemovalTimer.Start()
        End Sub

        Private Overloads Sub _autoRemovalTimer_Tick(sender As Object, e As EventArgs) Handles _autoRemovalTimer.Tick
            ' Stopping here makes the removal request one-shot.
            _autoRemovalTimer.Stop()
            OnRemoveMe(Me, Nothing)
        End Sub

        Public Overrides Function ToString() As String
            Return $"{_itemName}: ({Math.Round(_x, 2)}, {Math.Round(_y, 2)}) - {Math.Round(Me.Width, 2)} x {Math.Round(Me.Height, 2)}"
        End Function
    End Class
End Namespace
