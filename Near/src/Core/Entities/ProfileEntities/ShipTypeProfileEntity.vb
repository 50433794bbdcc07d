' Holds a profile entry linking a name to a ship, its id, a market group and a priority, and
' raises property change notifications through the base class. Each setter stores a new value and
' notifies only when it differs. Each property has a ShouldSerialize method, so serializers that
' follow that naming convention skip blank text and zero numbers. The parameterized constructor
' writes the fields directly, so building an instance raises no notifications.
Imports Talmedor.Profiling
Imports System.ComponentModel.DataAnnotations

Namespace Core.Entities.ProfileEntities
    <Serializable()>
    Public Class ShipTypeProfileEntity : Inherits ProfileEntity

        Private _shipName As String
        Public Property ShipName As String
            Get
                Return _shipName
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and an empty string as equal, so changing
                ' one to the other raises no notification.
                If _shipName <> value Then
                    _shipName = value
                    OnPropertyChanged("ShipName")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Names that are only whitespace count as blank and are left out of serialized output.
        ''' </summary>
        Public Function ShouldSerializeShipName() As Boolean
            Return Not String.IsNullOrWhiteSpace(_shipName)
        End Function

        Private _shipId As Long
        Public Property ShipId As Long
            Get
                Return _shipId
            End Get
            Set(value As Long)
                If _shipId <> value Then
                    _shipId = value
                    OnPropertyChanged("ShipId")
                End If
            End Set
        End Property
        ''' <summary>
        ''' A ship id of 0 counts as unset and is not serialized; the market group id and priority
        ''' below follow the same zero rule.
        ''' </summary>
        Public Function ShouldSerializeShipId() As Boolean
            Return _shipId <> 0
        End Function

        Private _marketGroupName As String
        Public Property MarketGroupName As String
            Get
                Return _marketGroupName
            End Get
            Set(value As String)
                If _marketGroupName <> value Then
                    _marketGroupName = value
                    OnPropertyChanged("MarketGroupName")
                End If
            End Set
        End Property
        Public Function ShouldSerializeMarketGroupName() As Boolean
            Return Not String.IsNullOrWhiteSpace(_marketGroupName)
        End Function

        Private _marketGroupId As Long
        Public Property MarketGroupId As Long
            Get
                Return _marketGroupId
            End Get
            Set(value As Long)
                If _marketGroupId <> value Then
                    _marketGroupId = value
                    OnPropertyChanged("MarketGroupId")
                End If
            End Set
        End Property
        Public Function ShouldSerializeMarketGroupId() As Boolean
            Return _marketGroupId <> 0
        End Function

        Private _priority As Long
        Public Property Priority As Long
            Get
                Return _priority
            End Get
            Set(value As Long)
                If _priority <> value Then
                    _priority = value
                    OnPropertyChanged("Priority")
                End If
            End Set
        End Property
        Public Function ShouldSerializePriority() As Boolean
            Return _priority <> 0
        End Function

        Public Sub New()
        End Sub

        ''' <summary>
        ''' ptId fills ShipId, and the Integer priority widens to Long. Writing the backing fields
        ''' bypasses the setters, so no change events fire.
        ''' </summary>
        Public Sub New(name As String, shipName As String, ptId As Long, mgName As String, mgId As Long, Optional priority As Integer = 0)
            MyBase.New()
            _Name = name
            _shipName = shipName
            _shipId = ptId
            _marketGroupName = mgName
            _marketGroupId = mgId
            _priority = priority
        End Sub

        Public Overrides Function ToString() As String
            ' When the base name is Nothing, String.Format yields an empty string rather than
            ' failing.
            Return String.Format("{0}", _Name)
        End Function

    End Class
End Namespace
