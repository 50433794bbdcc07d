' Carries a CacheError through exception handling, keeps its own copy of it, and writes that copy
' into serialization data under one fixed key.
Option Strict On
Imports System.Runtime.Serialization

Namespace MemoryManagement
#Region "Class CacheException"
    ''' <summary>Represents a cache related exception object
    ''' </summary>
    <Serializable>
    Public Class CacheException
        Inherits Exception

#Region "Members"
        Private ReadOnly _exceptionInfo As CacheError
#End Region
#Region "Properties"
        Public ReadOnly Property ExceptionInfo As CacheError
            Get
                Return _exceptionInfo
            End Get
        End Property
#End Region
#Region "Constructor"
        Public Sub New(ByVal ce As CacheError)
            MyBase.New()
            ' Because the error is cloned, later changes to the caller's CacheError do not reach
            ' the exception. The ce argument must not be Nothing.
            _exceptionInfo = CType(ce.Clone(), CacheError)
        End Sub

        Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)

            ' The key must match the one written in GetObjectData.
            If info IsNot Nothing Then _exceptionInfo = CType(info.GetValue("exceptionInfo", GetType(CacheError)), CacheError)
        End Sub
#End Region
#Region "Methods"
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)

            ' Stored after the base fields; the deserialization constructor reads this same key
            ' back.
            If info IsNot Nothing Then info.AddValue("exceptionInfo", _exceptionInfo)
        End Sub
#End Region

    End Class
#End Region
End Namespace
