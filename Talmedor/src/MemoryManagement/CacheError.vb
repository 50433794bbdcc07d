' Holds a cache error as a numeric id, a message and an optional description, and CacheException
' keeps a copy of it. Each setter skips the write when VB equality already holds. The = operator
' compares all three fields in the same way, so Nothing and an empty string count as equal.
Option Strict On
Option Explicit On
Option Infer On
Imports Talmedor.General

Namespace MemoryManagement
#Region "Class CacheError"
    ''' <summary>Represents an error that has been raised during cache usage
    ''' </summary>
    <Serializable>
    Public Class CacheError
        Implements ICloneable

        Private _errorMessage As String
        Private _errorId As Long
        Private _description As String = String.Empty

#Region "Methods"
        Public Function Clone() As Object Implements ICloneable.Clone
            Return New CacheError(_errorMessage, _errorId, _description)
        End Function

#End Region
#Region "Properties"
        Public Property ErrorMessage As String
            Get
                Return _errorMessage
            End Get
            Set(ByVal value As String)
                ' VB string = treats Nothing and an empty string as equal, so assigning an empty
                ' string over Nothing leaves Nothing stored.
                If _errorMessage = value Then Return
                _errorMessage = value
            End Set
        End Property

        Public Property ErrorId As Long
            Get
                Return _errorId
            End Get
            Set(ByVal value As Long)
                If _errorId = value Then Return
                _errorId = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                If _description = value Then Return
                _description = value
            End Set
        End Property
#End Region
#Region "Constructors"
        ''' <summary>
        ''' Leaves the message Nothing, the id zero and the description empty.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(ByVal msg As String,
                       ByVal id As Long,
                       Optional ByVal description As String = Nothing)

            _errorMessage = msg
            _errorId = id

            ' A blank or whitespace description is dropped and the empty default is kept. Clone
            ' goes through this constructor, so copying an error whose description was set to
            ' whitespace gives a copy with an empty description.
            If Not String.IsNullOrWhiteSpace(description) Then _description = description
        End Sub

#End Region
#Region "Overriden"

        Overrides Function ToString() As String
            ' Puts the id first, then the message: id 42 with message Disk full gives 42: Disk
            ' full.
            Return $"{_errorId}: {_errorMessage}"
        End Function

#End Region
#Region "Operators"
        Public Shared Operator =(a As CacheError, b As CacheError) As Boolean
            If a Is Nothing AndAlso b Is Nothing Then Return True
            If (a Is Nothing And b IsNot Nothing) OrElse (a IsNot Nothing And b Is Nothing) Then Return False

            Return a.ErrorMessage = b.ErrorMessage AndAlso a.ErrorId = b.ErrorId AndAlso a.Description = b.Description
        End Operator

        Public Shared Operator <>(a As CacheError, b As CacheError) As Boolean
            Return Not a = b
        End Operator
#End Region

    End Class
#End Region
End Namespace
