Imports Services.zKillBoard.DataEntities
Imports Talmedor.Deployment

Namespace Models.Interfaces

    ''' <summary>
    ''' Resolves the full killmail of a killboard entry.
    ''' </summary>
    Public Interface IKillboardResolver

        ''' <summary>
        ''' Returns the killmail with the given id and hash, with <paramref name="zkb"/> attached,
        ''' or Nothing when it can't be had.
        ''' </summary>
        Function GetKillmail(killId As Long, hash As String, zkb As ZkbStats, Optional logger As Logger = Nothing) As Task(Of ZkbKill)

    End Interface

End Namespace
