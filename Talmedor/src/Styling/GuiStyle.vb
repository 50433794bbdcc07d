' Wraps one ResourceFile as a style set, exposing its name and dictionary, or an empty name and
' Nothing when it is absent. It also holds sorted collections for color schemes and control
' styles, which are filled only through the collections this class hands out. Ordering compares
' names.
Imports System.Windows
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Talmedor.Collections
Imports Talmedor.Styling.Enums

Namespace Styling
<Serializable> _
Public Class GuiStyle
	Implements IComparable(Of GuiStyle)
	Implements INotifyPropertyChanged

	<NonSerialized> _
	Public Event PropertyChanged As PropertyChangedEventHandler _
		Implements INotifyPropertyChanged.PropertyChanged

	Protected Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propName As String = Nothing)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	''' <summary>
	''' Uses VB string &lt; and &gt;, so the order follows the project's Option Compare setting. For
	''' example, "Blue" against "Dark" gives -1, and a style without a set has an empty name and
	''' sorts before named ones.
	''' </summary>
	Public Function CompareTo(ByVal other As GuiStyle) As Integer Implements IComparable(Of GuiStyle).CompareTo
		If Name < other.Name Then
			Return -1
		ElseIf Name > other.Name Then
			Return 1
		Else
			Return 0
		End If
	End Function

	Public ReadOnly Property Name() As String
		Get
			If _controlStyleSet Is Nothing Then
				Return String.Empty
			Else
				Return _controlStyleSet.Name
			End If
		End Get
	End Property

	Public ReadOnly Property Dictionary() As ResourceDictionary
		Get
			If _controlStyleSet Is Nothing Then
				Return Nothing
			Else
				Return _controlStyleSet.Dictionary
			End If
		End Get
	End Property


	Private ReadOnly _controlStyleSet As ResourceFile
	Public ReadOnly Property ControlStyleSet() As ResourceFile
		Get
			Return _controlStyleSet
		End Get
	End Property

	Private ReadOnly _colorSchemes As New SortedObservableCollection(Of ResourceFile)
	Public ReadOnly Property ColorSchemes() As SortedObservableCollection(Of ResourceFile)
		Get
			Return _colorSchemes
		End Get
	End Property

	Private ReadOnly _controlStyles As New SortedObservableCollection(Of ResourceFile)
	Public ReadOnly Property ControlStyles As SortedObservableCollection(Of ResourceFile)
		Get
			Return _controlStyles
		End Get
	End Property

	Public Sub New(ctrlStyleSet As ResourceFile)
		_controlStyleSet = ctrlStyleSet

	End Sub

	Public Overrides Function ToString() As String
		Return String.Format("{0}", Name)
	End Function
End Class
End Namespace
