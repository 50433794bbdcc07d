' Defines a WPF user control shown as the drag preview under the mouse cursor. Its dependency
' properties let a drag-and-drop layer or XAML bindings set the drop state, how that state is
' shown, the dragged content with its template, and the images for an allowed or refused drop. The
' static constructor ties the control to a style keyed by its own type. The instance constructor
' installs a transform group that callers can change to move and shape the preview while it
' follows the cursor.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Talmedor.DragDropExtended.Enums

Namespace DragDropExtended
''' <summary>
''' This Control is used as Preview Content under the Mouse Cursor while Dragging
''' </summary>
Public Class DragDropPreviewControl
    Inherits UserControl

#Region " Dependency Properties "
    ''' <summary>
    ''' Defaults to CannotDrop, so a new preview reports a refused drop until a caller sets a state;
    ''' each change runs OnDropStateChanged.
    ''' </summary>
    Public Shared ReadOnly DropStateProperty As DependencyProperty = _
        DependencyProperty.Register("DropState", GetType(Enums.DropStates), GetType(DragDropPreviewControl), New UIPropertyMetadata(Enums.DropStates.CannotDrop, New PropertyChangedCallback(AddressOf OnDropStateChanged)))
    ''' <summary>
    ''' Defaults to Border and is only stored here for the control's style or template to read,
    ''' since no code in this class acts on it.
    ''' </summary>
    Public Shared ReadOnly DropStateVisualProperty As DependencyProperty = _
        DependencyProperty.Register("DropStateVisual", GetType(Enums.DropStateVisuals), GetType(DragDropPreviewControl), New UIPropertyMetadata(Enums.DropStateVisuals.Border))
    ''' <summary>
    ''' You can Bind actual DragObject on the DragSource, to DragContentProperty
    ''' </summary>
    Public Shared ReadOnly DragContentProperty As DependencyProperty = _
        DependencyProperty.Register("DragContent", GetType(Object), GetType(DragDropPreviewControl), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' You can assign this Property with Custom DataTemplate while DragContent will pass as DataContext Property to this Template
    ''' </summary>
    Public Shared ReadOnly ItemTemplateProperty As DependencyProperty = _
        DependencyProperty.Register("ItemTemplate", GetType(DataTemplate), GetType(DragDropPreviewControl), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Image shown while the Drop is allowed
    ''' </summary>
    Public Shared ReadOnly CanDropImageProperty As DependencyProperty = _
        DependencyProperty.Register("CanDropImage", GetType(ImageSource), GetType(DragDropPreviewControl), New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Image shown while the Drop is not allowed
    ''' </summary>
    Public Shared ReadOnly CannotDropImageProperty As DependencyProperty = _
        DependencyProperty.Register("CannotDropImage", GetType(ImageSource), GetType(DragDropPreviewControl), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' These CLR wrappers only forward to GetValue and SetValue, and bindings and styles set the
    ''' dependency properties directly without calling them, so any logic belongs in property
    ''' callbacks, not in these setters.
    ''' </summary>
    Public Property DropState As DropStates
        Get
            Return GetValue(DropStateProperty)
        End Get
        Set(ByVal value As DropStates)
            SetValue(DropStateProperty, value)
        End Set
    End Property

    Public Property DropStateVisual As DropStateVisuals
        Get
            Return GetValue(DropStateVisualProperty)
        End Get
        Set(ByVal value As DropStateVisuals)
            SetValue(DropStateVisualProperty, value)
        End Set
    End Property

    Public Property DragContent As Object
        Get
            Return GetValue(DragContentProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(DragContentProperty, value)
        End Set
    End Property

    Public Property ItemTemplate As DataTemplate
        Get
            Return GetValue(ItemTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(ItemTemplateProperty, value)
        End Set
    End Property

    Public Property CanDropImage As ImageSource
        Get
            Return GetValue(CanDropImageProperty)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(CanDropImageProperty, value)
        End Set
    End Property

    Public Property CannotDropImage As ImageSource
        Get
            Return GetValue(CannotDropImageProperty)
        End Get
        Set(ByVal value As ImageSource)
            SetValue(CannotDropImageProperty, value)
        End Set
    End Property

    Private Shared Sub OnDropStateChanged(ByVal element As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim dropPreview As DragDropPreviewControl = CType(element, DragDropPreviewControl)
    End Sub

#End Region


    Shared Sub New()
        ' Makes WPF look up the default style by this type instead of UserControl, so the
        ' control's template must come from a theme resource keyed by DragDropPreviewControl.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DragDropPreviewControl), New FrameworkPropertyMetadata(GetType(DragDropPreviewControl)))
    End Sub

    Public Sub New()
        MyBase.New

        ' Initialize TransformGroup, needed for Drag place to keep relation to Mouse Cursor
        Dim transforms As New TransformGroup

        ' Children apply in order: scale, skew and rotate act on the content first, then the
        ' translate moves the result, so shifting the preview does not alter its shape. All start
        ' as identity values (scale 1, angles 0, offset 0), so the preview looks unchanged until a
        ' caller edits them.
        transforms.Children.Add(New ScaleTransform(1.0, 1.0))
        transforms.Children.Add(New SkewTransform(0.0, 0.0))
        transforms.Children.Add(New RotateTransform(0.0))
        transforms.Children.Add(New TranslateTransform(0.0, 0.0))

        ' A render transform affects only drawing, not layout, so moving the preview does not make
        ' its parent arrange it again.
        RenderTransform = transforms
    End Sub


End Class

End Namespace
