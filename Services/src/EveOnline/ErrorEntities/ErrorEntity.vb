Imports Services.EveOnline.Enums

Namespace EveOnline.ErrorEntities

    ''' <summary>
    ''' Each subclass passes its own ErrorEntityTypes value to a base constructor, and the three
    ''' read-only properties return the fields unchanged.
    ''' </summary>
    <Serializable>
    Public MustInherit Class ErrorEntity
        ''' <summary>
        ''' Set once in either constructor and never changed afterwards.
        ''' </summary>
        Private ReadOnly _errorEntityType As ErrorEntityTypes
        ''' <summary>
        ''' Protected rather than read-only, so subclass constructors can fill the id and message
        ''' after calling the one-argument constructor.
        ''' </summary>
        Protected _errorId As Integer
        Protected _errorMessage As String

        Public ReadOnly Property ErrorEntityType() As ErrorEntityTypes
            Get
                Return _errorEntityType
            End Get
        End Property

        Public ReadOnly Property ErrorId() As Integer
            Get
                Return _errorId
            End Get
        End Property

        Public ReadOnly Property ErrorMessage() As String
            Get
                Return _errorMessage
            End Get
        End Property

        ''' <summary>
        ''' Sets all three fields in one call, with no checks on the id or message.
        ''' </summary>
        Public Sub New(ByVal eeType As ErrorEntityTypes, ByVal errId As Integer, ByVal errMsg As String)
            _errorEntityType = eeType
            _errorId = errId
            _errorMessage = errMsg
        End Sub

        ''' <summary>
        ''' Leaves the id at 0 and the message Nothing until the subclass assigns them.
        ''' </summary>
        Public Sub New(ByVal eeType As ErrorEntityTypes)
            _errorEntityType = eeType
        End Sub
    End Class
End Namespace
