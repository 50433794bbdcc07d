Imports Talmedor.Util

Namespace Models

    ''' <summary>
    ''' The solar system a character (listener) is in. Two positions are the same when they belong
    ''' to the same character name; the active listener sorts first, the others by name.
    ''' </summary>
    Public Class CharacterPosition
        Inherits NotifyPropertyChangedExtObject
        Implements IComparable(Of CharacterPosition)

#Region "Fields"
        Private ReadOnly _characterName As String
        Private _systemName As String
        Private _isActiveListener As Boolean
#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the name of the character.
        ''' </summary>
        Public ReadOnly Property CharacterName As String
            Get
                Return _characterName
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the name of the solar system the character is in.
        ''' </summary>
        Public Property SystemName As String
            Get
                Return _systemName
            End Get
            Set(value As String)
                SetProperty(_systemName, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets whether the character is the active listener.
        ''' </summary>
        Public Property IsActiveListener As Boolean
            Get
                Return _isActiveListener
            End Get
            Set(value As Boolean)
                SetProperty(_isActiveListener, value)
            End Set
        End Property

#End Region

        Public Sub New(systemName As String, characterName As String, isActiveListener As Boolean)
            _systemName = systemName
            _characterName = characterName
            _isActiveListener = isActiveListener
        End Sub

#Region "Methods"

        ''' <summary>
        ''' Returns a copy of this position.
        ''' </summary>
        Public Function Clone() As CharacterPosition
            Return New CharacterPosition(_systemName, _characterName, _isActiveListener)
        End Function

        ''' <summary>
        ''' The active listener comes first, then the characters by name (ignoring case).
        ''' </summary>
        Public Function CompareTo(other As CharacterPosition) As Integer Implements IComparable(Of CharacterPosition).CompareTo
            If other Is Nothing Then Return 1
            If _isActiveListener <> other.IsActiveListener Then Return If(_isActiveListener, -1, 1)
            Return String.Compare(_characterName, other.CharacterName, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, CharacterPosition)
            Return other IsNot Nothing AndAlso String.Equals(_characterName, other.CharacterName, StringComparison.Ordinal)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(_characterName Is Nothing, 0, _characterName.GetHashCode())
        End Function

        Public Overrides Function ToString() As String
            Return $"{_characterName} ({_systemName})"
        End Function

#End Region

    End Class

End Namespace
