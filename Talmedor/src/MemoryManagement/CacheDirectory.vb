' Describes one cache directory as a path plus a CacheDirectoryTypes value, both fixed at
' construction. The = and <> operators need both the path and the type to match, but CompareTo
' orders by path alone. So two entries with the same path and different types sort together yet
' compare unequal.
Option Strict On
Option Explicit On
Option Infer On
#Region "Imports"
Imports Talmedor.FileSystem
Imports Talmedor.MemoryManagement.Enums
Imports System.IO
#End Region
Namespace MemoryManagement
#Region "CLASS CacheDirectory"
    ''' <summary>Represents a directory cache
    ''' </summary>
    <Serializable>
    Public Class CacheDirectory
        Implements IComparable(Of CacheDirectory), ICloneable
#Region "Members"
        Private ReadOnly _directoryInfo As DirectoryInformation
        Private ReadOnly _directoryType As CacheDirectoryTypes
#End Region
#Region "Methods"
        ''' <summary>
        ''' Uses String.Compare with its default culture-sensitive, case-sensitive rules on the full
        ''' paths. The other argument must not be Nothing, because its DirectoryInfo is read
        ''' directly.
        ''' </summary>
        Public Function CompareTo(ByVal other As CacheDirectory) As Integer Implements IComparable(Of CacheDirectory).CompareTo
            Return String.Compare(_directoryInfo.FullPath, other.DirectoryInfo.FullPath)
        End Function

        Public Function Clone() As Object Implements ICloneable.Clone
            ' Builds a new DirectoryInformation from the same path, so the clone shares no path
            ' object with this instance.
            Return New CacheDirectory(_directoryInfo.FullPath, _directoryType)
        End Function
#End Region
#Region "Properties"
        Public ReadOnly Property DirectoryInfo As DirectoryInformation
            Get
                Return _directoryInfo
            End Get
        End Property

        Public ReadOnly Property DirectoryType As CacheDirectoryTypes
            Get
                Return _directoryType
            End Get
        End Property

        ''' <summary>Returns the last directory as identifier [PARENT\Cache]
        ''' </summary>
        Public ReadOnly Property Identifier As String
            Get
                If _directoryInfo Is Nothing Then
                    Return String.Empty
                End If

                ' The path is wrapped in System.IO.DirectoryInfo only to reach its parent, so the
                ' path must have a parent directory. For a path ending in \Work\Cache, the parent
                ' part is Work.
                Dim dnew = New DirectoryInfo(_directoryInfo.FullPath)

                Return $"{dnew.Parent.Name}\{_directoryInfo.Name}"
            End Get
        End Property
#End Region
#Region "Constructors"
        Public Sub New(ByVal fullPath As String, ByVal type As CacheDirectoryTypes)
            _directoryInfo = New DirectoryInformation(fullPath)
            _directoryType = type
        End Sub
#End Region
#Region "Overriden"
        Overrides Function ToString() As String
            Return $"{_directoryType.ToString()} - {_directoryInfo.FullPath}"
        End Function
#End Region
#Region "Operators"
        Public Shared Operator =(a As CacheDirectory, b As CacheDirectory) As Boolean
            ' Two Nothing operands are equal and exactly one Nothing makes them unequal; only when
            ' both exist are the path and type compared.
            If a Is Nothing AndAlso b Is Nothing Then Return True
            If (a Is Nothing And b IsNot Nothing) OrElse (a IsNot Nothing And b Is Nothing) Then Return False

            Return a.DirectoryInfo.FullPath = b.DirectoryInfo.FullPath AndAlso a.DirectoryType = b.DirectoryType
        End Operator

        Public Shared Operator <>(a As CacheDirectory, b As CacheDirectory) As Boolean
            Return Not a = b
        End Operator
#End Region
    End Class
#End Region
End Namespace
