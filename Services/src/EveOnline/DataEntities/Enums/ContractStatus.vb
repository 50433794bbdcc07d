Namespace EveOnline.DataEntities.Enums
    ''' <summary>
    ''' All possible states of a contract.
    ''' </summary>
    Public Enum ContractStatus
        ''' <summary>
        ''' Values are explicit, so a new state must not renumber the existing ones.
        ''' </summary>
        Outstanding = 0
        Deleted = 1
        Completed = 2
        Failed = 3
        CompletedByIssuer = 4
        CompletedByContractor = 5
        Cancelled = 6
        Rejected = 7
        Reversed = 8
        InProgress = 9
    End Enum
End Namespace
