' Builds a loss record from a zKillboard kill: the constructor copies the victim's identity, picks
' the attacker who did the most damage as the representative attacker, flags whether the lost fit
' carried either of two cyno item types, and resolves both ship names through the DataCore product
' type table. All of this is filled once during construction, after MyBase.New has set up the base
' KillBoardEntry. Instances sort newest first through CompareTo.
Imports System.Xml.Serialization
Imports Essence.Core.Enums
Imports Near.Core.Entities.Enums
Imports Services.zKillBoard.DataEntities

Namespace Core.Entities.KillBoardEntities
    <Serializable>
    Public Class LossMail
        Inherits KillBoardEntry
        Implements IComparable(Of LossMail)

#Region "Cyno Type Ids"
        ''' <summary>
        ''' Item type ids matched against each of the victim's fitted items; one sets CynoFitted,
        ''' the other sets CovertCynoFitted.
        ''' </summary>
        Private Const _cynoTypeId As Integer = 21096
        Private Const _covCynoTypeId As Integer = 28646
#End Region

#Region "Private fields"
        Private _attackerCount As UInteger
        Private _cynoFitted As Boolean
        Private _covertCynoFitted As Boolean
#End Region

#Region "Public properties"
        ''' <summary>
        ''' Notifies only when the count actually changes; it is set once, from the size of the
        ''' attacker list, in the constructor.
        ''' </summary>
        Public Property AttackerCount As UInteger
            Get
                Return _attackerCount
            End Get
            Set(value As UInteger)
                If _attackerCount <> value Then
                    _attackerCount = value
                    OnPropertyChanged()
                End If
            End Set
        End Property
        Public Property CynoFitted As Boolean
            Set(value As Boolean)
                SetProperty(_cynoFitted, value)
            End Set
            Get
                Return _cynoFitted
            End Get
        End Property
        Public Property CovertCynoFitted As Boolean
            Set(value As Boolean)
                SetProperty(_covertCynoFitted, value)
            End Set
            Get
                Return _covertCynoFitted
            End Get
        End Property
#End Region

#Region "Constructors and initializers"
        Public Sub New(zKill As ZkbKill, dataCore As Essence.Core.DataCore)
            MyBase.New(zKill, dataCore)
            ' The count is cast to UInteger; an empty attacker list gives 0, and every attacker
            ' field below then keeps its default.
            AttackerCount = CUInt(zKill.Attackers.Count)
            Dim highest As Integer = 0
            Dim mostDamageAttacker As ZkbAttacker = Nothing
            For Each attacker As ZkbAttacker In zKill.Attackers
                ' Using >= means a tie goes to the later attacker, and an attacker with 0 damage
                ' can still be chosen: damages 100, 250, 250 pick the third entry, and all zeros
                ' pick the last.
                If attacker.DamageDone >= highest Then
                    highest = attacker.DamageDone
                    mostDamageAttacker = attacker
                End If
            Next
            If mostDamageAttacker IsNot Nothing Then
                _ShipTypeIdAttacker = mostDamageAttacker.ShipTypeId
                _CharacterIdAttacker = mostDamageAttacker.CharacterId
                CharacterNameAttacker = mostDamageAttacker.CharacterName
                _AllianceIdAttacker = mostDamageAttacker.AllianceId
                AllianceNameAttacker = mostDamageAttacker.AllianceName
                _CorporationIdAttacker = mostDamageAttacker.CorporationId
                CorporationNameAttacker = mostDamageAttacker.CorporationName
            End If
            _ShipTypeIdVictim = zKill.Victim.ShipTypeId
            _CharacterIdVictim = zKill.Victim.CharacterId
            CharacterNameVictim = zKill.Victim.CharacterName
            _AllianceIdVictim = zKill.Victim.AllianceId
            AllianceNameVictim = zKill.Victim.AllianceName
            _CorporationIdVictim = zKill.Victim.CorporationId
            CorporationNameVictim = zKill.Victim.CorporationName

            ' Flags are only ever set to True here, so one match anywhere in the item list is
            ' enough, and both flags can be true for the same fit.
            For Each fittedItem In zKill.Items
                If fittedItem.TypeId = _cynoTypeId Then
                    CynoFitted = True
                ElseIf fittedItem.TypeId = _covCynoTypeId Then
                    CovertCynoFitted = True
                End If
            Next

            ' targetPt is reused for both lookups; a failed lookup, or one that returns Nothing,
            ' leaves that ship name unchanged instead of clearing it.
            Dim targetPt As Essence.Tables.Inventory.ProductType = Nothing
            If dataCore.Browser.TryFind(DataTables.ProductTypes, _ShipTypeIdVictim, targetPt) Then
                If targetPt IsNot Nothing Then
                    ShipNameVictim = targetPt.Name
                End If
            End If
            If dataCore.Browser.TryFind(DataTables.ProductTypes, _ShipTypeIdAttacker, targetPt) Then
                If targetPt IsNot Nothing Then
                    ShipNameAttacker = targetPt.Name
                End If
            End If
        End Sub
#End Region

#Region "Ordering"
        ''' <summary>
        ''' Sorts newer kills first. When both kills' dates are the default value, it falls back to
        ''' ascending kill id. Equal dates compare as 0 whatever the ids.
        ''' </summary>
        Public Function CompareTo(other As LossMail) As Integer Implements IComparable(Of LossMail).CompareTo
            ' Nothing for a Date is its default value, the earliest possible date, so when only
            ' one side has it, that side compares as older and sorts after the dated kill.
            If _KillDate = Nothing AndAlso other._KillDate = Nothing Then
                Return _KillId.CompareTo(other._KillId)
            Else
                If _KillDate > other._KillDate Then
                    Return -1
                ElseIf _KillDate < other._KillDate Then
                    Return 1
                Else
                    Return 0
                End If
            End If
        End Function
#End Region

    End Class
End Namespace
