' An editable combo box that filters its items a short delay after the user types. A key release
' starts or stops a DispatcherTimer, depending on how much text is present. When the timer ticks,
' it applies one of two filters. If no SetFilter handler is attached, it sets a case-insensitive
' substring filter on the default collection view of ItemsSource. Otherwise it raises the bubbling
' SetFilter routed event so the subscribers do the filtering. After filtering, the tick opens the
' drop-down, clears the selection, restores the typed text and puts the caret at its end.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Talmedor.Controls.EventArguments

Namespace Controls
    Public Class SearchEnabledComboBox
        Inherits ComboBox

        ''' <summary>
        ''' True while at least one handler is attached through SetFilter. The timer tick reads it
        ''' to choose between subscriber filtering and the built-in filter.
        ''' </summary>
        Private _setFilterHandled As Boolean = False
        ''' <summary>
        ''' Keeps the attached handlers so removal can recompute _setFilterHandled. A handler added
        ''' twice is stored twice, and each removal takes out one occurrence.
        ''' </summary>
        Private _setFilterHandlers As New List(Of SetFilterEventHandler)

        Public Sub New()
            MyBase.New()
        End Sub

        <Category("Search")>
        Public Property SearchDelay As UInt32
            Get
                Return DirectCast(GetValue(SearchDelayProperty), UInteger)
            End Get
            Set(value As UInt32)
                SetValue(SearchDelayProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The value is in milliseconds. The default of 500 matches the timer's initial interval,
        ''' and the change callback copies any new value onto the timer.
        ''' </summary>
        Public Shared ReadOnly SearchDelayProperty As DependencyProperty = DependencyProperty.Register("SearchDelay", GetType(UInt32), GetType(SearchEnabledComboBox), New PropertyMetadata(CType(500, UInteger), AddressOf OnSearchDelayChanged))
        Private Shared Sub OnSearchDelayChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            ' Converts the millisecond value to a TimeSpan and assigns it as the timer's interval.
            CType(sender, SearchEnabledComboBox)._searchDelayComboBoxTimer.Interval = New TimeSpan(0, 0, 0, 0, CInt(DirectCast(e.NewValue, UInteger)))
        End Sub

        <Category("Search")>
        Public Property MinimumTypedCharacters As UInt32
            Get
                Return DirectCast(GetValue(MinimumTypedCharactersProperty), UInteger)
            End Get
            Set(value As UInt32)
                SetValue(MinimumTypedCharactersProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Text lengths from 1 to MinimumTypedCharacters - 1 stop the timer instead of starting it.
        ''' With the default of 3, typing "ab" stops the timer and "abc" starts it.
        ''' </summary>
        Public Shared ReadOnly MinimumTypedCharactersProperty As DependencyProperty = DependencyProperty.Register("MinimumTypedCharacters", GetType(UInt32), GetType(SearchEnabledComboBox), New PropertyMetadata(CType(3, UInteger), Nothing))

        ''' <summary>
        ''' Besides registering the handler for the routed event, adding and removing handlers keeps
        ''' _setFilterHandled in step with the number of attached handlers.
        ''' </summary>
        Public Custom Event SetFilter As SetFilterEventHandler
            AddHandler(ByVal value As SetFilterEventHandler)
                _setFilterHandlers.Add(value)
                _setFilterHandled = True
                Me.AddHandler(SetFilterEvent, value)
            End AddHandler
            RemoveHandler(ByVal value As SetFilterEventHandler)
                _setFilterHandlers.Remove(value)
                _setFilterHandled = _setFilterHandlers.Count > 0
                Me.RemoveHandler(SetFilterEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As SetFilterEventArgs)
                ' Raises the routed event. The sender argument is not used, because routing
                ' supplies the source.
                Me.RaiseEvent(e)
            End RaiseEvent
        End Event
        ''' <summary>
        ''' The event args carry SetFilterEvent as their RoutedEvent, which RaiseEvent needs in
        ''' order to route them.
        ''' </summary>
        Public Sub OnSetFilter(inclusiveFilter As String)
            RaiseEvent SetFilter(Me, New SetFilterEventArgs(inclusiveFilter) With {.RoutedEvent = SetFilterEvent})
        End Sub

        ''' <summary>
        ''' Bubbling routing lets ancestors of the combo box handle the filter request as well.
        ''' </summary>
        Public Shared ReadOnly SetFilterEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SetFilter", RoutingStrategy.Bubble, GetType(SetFilterEventHandler), GetType(SearchEnabledComboBox))
        Public Delegate Sub SetFilterEventHandler(sender As Object, e As SetFilterEventArgs)

        ' Overrides
        Public Overrides Sub OnApplyTemplate()
            MyBase.OnApplyTemplate()
            ' Turns off the built-in prefix search so typing does not auto-select an item.
            ' IsEditable makes the template supply PART_EditableTextBox, which the tick handler
            ' looks up.
            IsTextSearchEnabled = False
            IsEditable = True
        End Sub

        ' Event handlers
        Private WithEvents _searchDelayComboBoxTimer As New DispatcherTimer With {.Interval = New TimeSpan(0, 0, 0, 0, 500)}
        Private Sub SearchEnabledComboBox_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
            ' Arrow, Return and Tab key releases are ignored, so navigating or confirming does not
            ' trigger a new search.
            If Not (e.Key = Key.Down Or e.Key = Key.Left Or e.Key = Key.Up Or e.Key = Key.Right Or e.Key = Key.Return Or e.Key = Key.Tab) Then
                ' Empty text also starts the timer, so clearing the box re-runs filtering.
                ' GenericFilter treats a blank filter as matching every item.
                If Text.Length >= Me.MinimumTypedCharacters OrElse Text.Length = 0 Then
                    _searchDelayComboBoxTimer.Start()
                Else
                    _searchDelayComboBoxTimer.Stop()
                End If
            End If
        End Sub
        Private Sub _searchDelayComboBoxTimer_Tick(sender As Object, e As EventArgs) Handles _searchDelayComboBoxTimer.Tick
            ' Stopping first makes each started countdown produce a single filter pass.
            _searchDelayComboBoxTimer.Stop()
            ' The length is checked again because the text may have changed since the timer was
            ' started.
            If Text.Length >= Me.MinimumTypedCharacters OrElse Text.Length = 0 Then
                ' Filtering and clearing the selection can change Text, so the typed text is
                ' captured here and written back afterwards.
                Dim tempText As String = Text
                If Not _setFilterHandled Then
                    Me.SetFilterInternal(tempText)
                Else
                    OnSetFilter(tempText)
                End If
                IsDropDownOpen = True
                Me.SelectedIndex = -1
                Text = tempText
                ' Requires the applied template to contain a TextBox named PART_EditableTextBox.
                Dim thisComboBoxTextbox = CType(Template.FindName("PART_EditableTextBox", Me), TextBox)
                ' Moving the caret to the end lets the user keep typing after the restored text.
                thisComboBoxTextbox.CaretIndex = thisComboBoxTextbox.Text.Length
            End If
        End Sub

        Private Sub SetFilterInternal(inclusiveFilter As String)
            ' Without an ItemsSource there is no collection view to filter, so nothing happens.
            If Not ItemsSource Is Nothing Then
                CollectionViewSource.GetDefaultView(ItemsSource).Filter = GenericFilter(inclusiveFilter)
            End If
        End Sub

        ' Filters
        Public Function GenericFilter(Optional inclusiveFilterStr As String = Nothing) As Predicate(Of Object)
            Return Function(item As Object)
                       If String.IsNullOrWhiteSpace(inclusiveFilterStr) Then
                           Return True
                       ElseIf item.ToString().ToLower().Contains(inclusiveFilterStr.ToLower()) Then
                           Return True
                       Else
                           Return False
                       End If
                   End Function
        End Function
    End Class
End Namespace
