' Represents one system as an interactive, styled ellipse on the radar. The constructor receives
' five callbacks, and the ellipse's mouse, tooltip and popup events are forwarded to them through
' the dispatcher with this component as the sender. TrySetState keeps one running storyboard per
' system state, stopping those for dropped states and starting new ones for added states.
' SetToolTip rewrites the hover text from system intel. CreateShape must run before TrySetState,
' SetToolTip or any event handler has an ellipse to act on, and Dispose clears the callbacks and
' closes any popup.
Imports System.Drawing
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Media.Animation
Imports Talmedor.Controls
Imports Talmedor.Controls.EventArguments
Imports Near.Core.Entities.EventArguments
Imports Near.Core.Entities.Enums

Namespace Core.Entities.RadarComponents

''' <summary>
''' Defines the most-designed and interactive type of components. These are the circles that represent a specific system. 
''' </summary>
Public Class RadarSimpleSystem
    Inherits RadarComponent


    ''' <summary>
    ''' Any callback may be Nothing, in which case its handler does nothing.
    ''' </summary>
    Public Sub New(ByVal id As String, ByVal key As String, ByVal shapeOutline As RectangleF, ByVal iso As UInteger, ByVal previewMouseLeftButtonUpMethod As PreviewMouseLeftButtonUpDelegate, ByVal previewMouseRightButtonUpMethod As PreviewMouseRightButtonUpDelegate, ByVal mouseEnterMethod As MouseEnterDelegate, ByVal toolTipOpeningMethod As ToolTipOpeningDelegate, popUpTargetPointChanged As PopUpTargetPointChangedDelegate)
        MyBase.New(id, key)
        Me._mouseEnter = mouseEnterMethod
        Me._previewMouseLeftButtonUp = previewMouseLeftButtonUpMethod
        Me._previewMouseRightButtonUp = previewMouseRightButtonUpMethod
        Me._tooltipOpening = toolTipOpeningMethod
        Me._popUpTargetPointChanged = popUpTargetPointChanged

        Me._shape = shapeOutline
        Me._isoLevel = iso
    End Sub

#Region "Fields"
    Private _shape As RectangleF
    ''' <summary>
    ''' Because this field is WithEvents, each CreateShape call that assigns a new ellipse moves the
    ''' Handles subscriptions below onto it and off the previous one.
    ''' </summary>
    Private WithEvents _currentEllipse As Ellipse
    Private _previewMouseLeftButtonUp As PreviewMouseLeftButtonUpDelegate
    Private _previewMouseRightButtonUp As PreviewMouseRightButtonUpDelegate
    Private _mouseEnter As MouseEnterDelegate
    Private _tooltipOpening As ToolTipOpeningDelegate
    Private _popUpTargetPointChanged As PopUpTargetPointChangedDelegate
    ''' <summary>
    ''' Holds one storyboard per state; TrySetState stops an entry before removing or replacing it.
    ''' </summary>
    Private ReadOnly _animationDictionary As New Dictionary(Of SystemStates, Storyboard)
    Private ReadOnly _isoLevel As UInteger
    Private WithEvents _popUp As PopUpToolTip
#End Region

#Region "Properties"
    Public Property Shape As RectangleF
        Get
            Return Me._shape
        End Get
        Set(value As RectangleF)
            If _shape <> value Then
                Me._shape = value

            End If
        End Set
    End Property

    Public ReadOnly Property IsoLevel As UInteger
        Get
            Return Me._isoLevel
        End Get
    End Property

#End Region

#Region "Methods"


    Public Overrides Function CreateShape() As Shapes.Shape
        ' The tooltip starts as the id until SetToolTip replaces it.
        Me._currentEllipse = New Ellipse() With {
            .Width = Me._shape.Width,
            .Height = Me._shape.Height,
            .ToolTip = Me._Id,
            .Style = Application.Current.FindResource(Me._StyleKey)
        }

        ' Location is the centre, so subtracting half the width and height gives the top-left
        ' corner. For example, centre (200,120) and size 16×16 give left 192 and top 112.
        Controls.Canvas.SetLeft(Me._currentEllipse, Me._shape.Location.X - (Me._shape.Width / 2))
        Controls.Canvas.SetTop(Me._currentEllipse, Me._shape.Location.Y - (Me._shape.Height / 2))
        ' Z-index 3 keeps systems above visualizers (2) and above connections and text (1).
        Controls.Panel.SetZIndex(Me._currentEllipse, 3)
        Return Me._currentEllipse
    End Function



    Public Overrides Function CreateObject() As Object
        Return Me.CreateShape
    End Function

    Public Overrides Function Dispose() As Boolean
        ' With the callbacks cleared, the handlers below forward nothing if the ellipse still
        ' raises events after disposal.
        Me._previewMouseLeftButtonUp = Nothing
        Me._previewMouseRightButtonUp = Nothing
        Me._mouseEnter = Nothing
        Me._tooltipOpening = Nothing
        Me._popUpTargetPointChanged = Nothing

        If Not Me._popUp Is Nothing Then
            Me._popUp.ClosePopUp()
            Me._popUp = Nothing
        End If

        Return True

    End Function

    ''' <summary>
    ''' Tries to apply all state changes for this object.
    ''' </summary>
    ''' <param name="stateChanges">The changes to be reflected.</param>
    ''' <param name="stateObj">The System's current state object</param>
    Public Overrides Function TrySetState(ByVal stateChanges As SystemStateChangedEventArgs, Optional ByVal stateObj As Object = Nothing) As Boolean

        ' Removals run first, so dropped states lose their animations even when the method later
        ' returns False.
        For Each stateDrop In stateChanges.RemovedStates
            If Me._animationDictionary.ContainsKey(stateDrop) Then
                Me._animationDictionary(stateDrop).Stop(Me._currentEllipse)
                Me._animationDictionary.Remove(stateDrop)
            End If
        Next

        ' Without a RenderState no storyboards can be built, so the method reports False after
        ' applying the removals.
        If stateObj Is Nothing Then
            Return False

        End If

        ' DirectCast throws InvalidCastException if stateObj is not a RenderState.
        Dim castObj As RenderState = DirectCast(stateObj, RenderState)
        For Each stateAdd In stateChanges.AddedStates
            ' Intel is typed Object, so GetStateElapsedTime is bound at run time against the
            ' SystemIntel it holds.
            Dim anim As Storyboard = ApplicationConstants.GetAnimation(Me, stateAdd, castObj.Intel.GetStateElapsedTime(stateAdd), castObj.RenderMode, castObj.Intel)
            ' A state with no storyboard, or a call made before CreateShape, is skipped silently
            ' and still leaves the result True.
            If Not (anim Is Nothing) AndAlso Not (Me._currentEllipse Is Nothing) Then
                Try
                    anim.Begin(Me._currentEllipse, True)
                Catch ex As Exception
                    ' A failed Begin ends the method at once: this state's storyboard is not
                    ' stored and later added states are not started.
                    Return False
                End Try

                ' The new storyboard starts before the old one for the same state is stopped, and
                ' only the newest stays in the dictionary, so the Add below never meets a
                ' duplicate key. For example, adding state X while X already animates stops the
                ' old X storyboard and stores the new one.
                If Me._animationDictionary.ContainsKey(stateAdd) Then
                    Me._animationDictionary(stateAdd).Stop(Me._currentEllipse)
                    Me._animationDictionary.Remove(stateAdd)
                End If

                Me._animationDictionary.Add(stateAdd, anim)

            End If
        Next


        Return True

    End Function

    Public Overrides Function TrySetStyle(ByVal newStyle As Style, Optional ByVal key As String = Nothing) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Function TryStartAnimation(ByVal anim As Storyboard) As Boolean
        Throw New NotImplementedException()
    End Function


    ''' <summary>
    ''' Needs the ellipse from CreateShape. Without active intel the tooltip is just the system
    ''' name; otherwise it is the name and a colon, then a line break and the intel's channel
    ''' messages.
    ''' </summary>
    Public Sub SetToolTip(ByVal intel As IntelEntities.SystemIntel)
        If Not intel.HasActiveIntel Then
            Me._currentEllipse.ToolTip = intel.SystemName
        Else
            Me._currentEllipse.ToolTip = intel.SystemName & ":" & vbCrLf & intel.ChannelMessagesExt
        End If
    End Sub

    Public Sub ResetPopUpToolTip()
        If Not Me._popUp Is Nothing Then
            ' Closes the popup only when it is loaded; an unloaded or absent popup is left alone.
            If _popUp.IsLoaded Then Me._popUp.ClosePopUp()

        End If
    End Sub

    Private Sub _popUp_OnCustomContentCommandOccurred(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs) Handles _popUp.OnCustomContentCommandOccurred

    End Sub

    Private Sub _currentEllipse_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles _currentEllipse.PreviewMouseLeftButtonDown
        ' Marking the tunneling press as handled keeps the bubbling MouseLeftButtonDown for a
        ' click on a system from reaching the canvas and other ancestors.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Despite its name, this handler runs on PreviewMouseLeftButtonUp, as its Handles clause sets.
    ''' BeginInvoke queues the callback, so it runs after this event finishes routing, with the
    ''' component rather than the ellipse as sender.
    ''' </summary>
    Private Sub _currentEllipse_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _currentEllipse.PreviewMouseLeftButtonUp
        If Not Me._previewMouseLeftButtonUp Is Nothing Then
            Application.Current.Dispatcher.BeginInvoke(Me._previewMouseLeftButtonUp, New Object() {Me, e})
        End If

    End Sub

    Private Sub _currentEllipse_PreviewMouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _currentEllipse.PreviewMouseRightButtonUp
        If Not Me._previewMouseRightButtonUp Is Nothing Then
            Application.Current.Dispatcher.BeginInvoke(Me._previewMouseRightButtonUp, New Object() {Me, e})
        End If
    End Sub

    Private Sub _currentEllipse_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles _currentEllipse.MouseEnter
        If Not Me._mouseEnter Is Nothing Then
            Application.Current.Dispatcher.BeginInvoke(Me._mouseEnter, New Object() {Me, e})
        End If
    End Sub

    Private Sub _currentEllipse_ToolTipOpening(sender As Object, e As System.Windows.Controls.ToolTipEventArgs) Handles _currentEllipse.ToolTipOpening
        If Not Me._tooltipOpening Is Nothing Then
            Application.Current.Dispatcher.BeginInvoke(Me._tooltipOpening, New Object() {Me, e})
        End If
    End Sub

    Private Sub _popUp_TargetPointChanged(ByVal sender As Object, ByVal e As TargetPointChangedEventArgs) Handles _popUp.TargetPointChanged
        If Not Me._popUpTargetPointChanged Is Nothing Then
            Application.Current.Dispatcher.BeginInvoke(Me._popUpTargetPointChanged, New Object() {Me, e})
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return $"{Me._Id}"
    End Function
#End Region

#Region "Delegates"
    ''' <summary>
    ''' These nested delegate types, referenced from outside with the RadarSimpleSystem prefix, fix
    ''' the signatures that the constructor's callbacks must match.
    ''' </summary>
    Public Delegate Sub PreviewMouseLeftButtonUpDelegate(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
    Public Delegate Sub PreviewMouseRightButtonUpDelegate(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
    Public Delegate Sub MouseEnterDelegate(sender As Object, e As System.Windows.Input.MouseEventArgs)
    Public Delegate Sub ToolTipOpeningDelegate(sender As Object, e As System.Windows.Controls.ToolTipEventArgs)
    Public Delegate Sub PopUpTargetPointChangedDelegate(sender As Object, e As TargetPointChangedEventArgs)
#End Region

End Class
End Namespace
