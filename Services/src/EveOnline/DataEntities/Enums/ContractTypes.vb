Namespace EveOnline.DataEntities.Enums
    ''' <summary>
    ''' Defines the types of available contracts.
    ''' </summary>
    Public Enum ContractTypes
        ''' <summary>
        ''' Defines a contract to exchange items for items.
        ''' </summary>
        ItemExchange = 1

        ''' <summary>
        ''' Defines a contract to transport items (and pay/be paid for it)
        ''' </summary>
        Courier = 2

        ''' <summary>
        ''' Defines a loan.
        ''' </summary>
        Loan = 3

        ''' <summary>
        ''' Defines an auction.
        ''' </summary>
        Auction = 4
    End Enum
End Namespace
