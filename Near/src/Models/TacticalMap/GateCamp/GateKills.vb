Imports Near.Core.Entities.KillBoardEntities
Imports Talmedor.Collections
Imports Talmedor.Util

Namespace Models.TacticalMap.GateCamp
''' <summary>
''' Holds the killmails seen at one gate of a named system in a change-notifying collection, which
''' AddKills refills in place and ToString summarises.
''' </summary>
Public Class GateKills
    Inherits NotifyPropertyChangedExtObject

    Public Property GateId As Long
    Public Property SystemId As Long
    Public Property SystemName As String
    Private _kills As New ThreadSafeObservableCollection(Of KillMail)

    Public Property Kills As ThreadSafeObservableCollection(Of KillMail)
        Set(value As ThreadSafeObservableCollection(Of KillMail))
            ' AddKills writes to whichever collection is stored here, so a collection swapped in
            ' this way becomes the one it refills.
            SetProperty(_kills, value, "Kills", True)
        End Set
        Get
            Return _kills
        End Get
    End Property

    ''' <summary>
    ''' Replaces all kills instead of appending, and an empty list clears them.
    ''' </summary>
    Public Sub AddKills(ByVal ks As List(Of KillMail))
        ' The same collection instance is kept, so no Kills change is raised.
        _kills.Clear()
        _kills.AddRange(ks)
    End Sub

    ''' <summary>
    ''' Kills starts empty, so AddKills works straight after construction.
    ''' </summary>
    Public Sub New(ByVal gId As Long, ByVal sId As Long, ByVal sName As String)
        GateId = gId
        SystemId = sId
        SystemName = sName
    End Sub

    Public Overrides Function ToString() As String
        ' For example "Alpha - gate: 42 - kills: 3".
        Return String.Format("{0} - gate: {1} - kills: {2}", SystemName, GateId, _kills.Count)
    End Function
End Class
End Namespace
