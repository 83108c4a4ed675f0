Namespace enumsBo

    ''' <summary>
    ''' Numbering starts at 1, so an unassigned MediaTypes variable holds 0 and matches no named
    ''' member.
    ''' </summary>
    Public Enum MediaTypes
        Fax = 1
        Mail = 2
        SMS = 3
        PO = 4

    End Enum

    ''' <summary>
    ''' Back-office services start at 100, leaving 12 to 99 free for customer services.
    ''' </summary>
    Public Enum CustomerSystemServices
        StatementOfAccounts = 1
        Portfolio = 2
        Balance = 3
        MarketValue = 4
        OnLineTrading = 5
        Invoices = 6
        OffLineTrading = 7
        InvoicesForm = 8
        TotalReports = 9
        CallCenter = 10
        CorporateAction = 11

        'BackOffice
        BalanceAttService = 100
        ''' <summary>
        ''' Back-office values run consecutively from 100, so the next one added would take 103.
        ''' </summary>
        CustomerInformationChanged = 101
        CustomerTransactions = 102
    End Enum

    ''' <summary>
    ''' As with MediaTypes, an unassigned AccountStatus is 0, outside the named range of 1 to 3.
    ''' </summary>
    Public Enum AccountStatus
        CallStatus = 1
        SafeStatus = 2
        LIQUIDATE = 3
    End Enum

End Namespace
