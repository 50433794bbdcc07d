' Immutable pair of ids, a type id and a region id, fixed at construction; it has no serialization
' attributes, so it is plain in-memory data.
Namespace Crest.CrestModels.CrestParameterObjects
    Public Class CrestMarketHistoryParameters
        Private ReadOnly _typeId As Long
        Public ReadOnly Property TypeId() As Long
            Get
                Return _typeId
            End Get
        End Property

        Private ReadOnly _regionId As Long
        Public ReadOnly Property RegionId() As Long
            Get
                Return _regionId
            End Get
        End Property

        ''' <summary>
        ''' Argument order matters: the type id comes first and the region id second, and both are
        ''' Long.
        ''' </summary>
        Public Sub New(ByVal tId As Long, ByVal rId As Long)
            _typeId = tId
            _regionId = rId
        End Sub

        ''' <summary>
        ''' Example: type 1 and region 2 give "TypeId: 1, RegionId: 2".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("TypeId: {0}, RegionId: {1}", _typeId, _regionId)
        End Function
    End Class
End Namespace
