' Named integer codes used across the order-management code: order statuses, types, sides and
' time-in-force, customer and account types, market session states, settlement types and messaging
' flags. The numbers matter more than the names, because the OrdersStatus query concatenates them
' into SQL text, so renumbering a member changes which rows match. Several enums skip values or
' start at zero, and two of them declare Byte storage.
Namespace enums

    Public Enum enumLanguage
        Arabic = 1
        English = 2
    End Enum

    ''' <summary>
    ''' Byte storage limits the values to 0 through 255.
    ''' </summary>
    Public Enum enumUserType As Byte
        SuperAdmin = 1
        Admin = 2
        Broker = 3
        Customer = 4

    End Enum
    ''' <summary>
    ''' Uses the same numbers as enumUserType but with Integer storage, so converting between the
    ''' two enums keeps each value.
    ''' </summary>
    Public Enum enumOmsUserType
        SuperAdmin = 1
        Admin = 2
        Broker = 3
        Customer = 4
    End Enum

    ''' <summary>
    ''' Members run 1 through 28 without gaps. Rejected, Cancelled, Expired and DoneForDay are the
    ''' ones the transaction query excludes by number.
    ''' </summary>
    Public Enum enumOrderStatuse
        'Parent Order (Status column in ordersStatus Table)
        Queued = 1
        PartiallyFilled = 2
        Filled = 3
        Cancelled = 4
        Changed = 5
        PendingCancel = 6
        PendingReplace = 7
        Rejected = 8
        Suspended = 9
        DoneForDay = 10
        PendingNew = 11
        Expired = 12
        Stopped = 13
        Calculated = 14
        AcceptedForBedding = 15
        'New Merget From BO
        Waitting = 16
        'customer
        OpenOrders = 17
        ExecutedOrders = 18
        AllOrders = 19
        '---------------------Reason Acc-----------------
        AutomaticElemination = 20
        cancelledByMarketOperation = 21
        eliminatedByCorporateEvent = 22
        '--------------------------------------
        tradeCancel = 23
        pendingCancelRefused = 24
        'Child Order
        TradeCreation = 25
        'OMS Change
        Status_Trade = 26
        Cancel_Request = 27
        Change_Request = 28

    End Enum

    Public Enum enumOrderType
        Market = 1
        Limit = 2
        stopLoss = 3
        stopLimit = 4
        OpenPrice = 5
        ClosePrice = 6
        MaxPrice = 7
        MinPrice = 8
        MarketToLimit = 9
    End Enum


    Public Enum enumTimeInForce
        Day = 1
        GTC = 2
        gtd = 3
        GTW = 4
        GTM = 5
        GTX = 6
        OPG = 7
        IOC = 8
        FOK = 9
        ''' <summary>
        ''' GTT is 11, leaving 10 unused, so the values cannot be treated as a contiguous range.
        ''' </summary>
        GTT = 11
    End Enum

    Public Enum enumOrderSide
        newbuyorder = 1
        newsellorder = 2
        changeBuyOrder = 3
        changeSellOrder = 4
        cancelBuyOrder = 5
        cancelSellOrder = 6
        ChangeInGeneral = 7
        NewCrossOrder = 8
        CancelInGeneral = 9

    End Enum

    Public Enum enumOrderEncoding
        noEncoding = 0
        publicOrder = 1
        privateOrder = 2
    End Enum

    Public Enum enumExecInstructions
        AON = 1
        NoAction = 30
    End Enum

    Public Enum enumCreditLimitCoverType
        Chq = 1
        MustSell = 2
    End Enum

    Public Enum enumCreditLimitCheckExistance
        Exist = 1
        NoExist = 2
        NoChq = 3
    End Enum

    Public Enum enumCreditLimitRequestActionType As Byte
        ''' <summary>
        ''' Brackets allow the reserved word Any as a member name. Its value of 99 sits apart from
        ''' the 0 to 4 states and still fits the Byte storage.
        ''' </summary>
        [Any] = 99
        None = 0
        Pending = 1
        Accepted = 2
        Rejected = 3
        Expired = 4
    End Enum

    Public Enum CostType
        [Normal] = 0
        WaitedAverage = 1
        Speculation = 2

    End Enum

    Public Enum enumPriceTypes
        DefaultPrice = 0
        Bid = 1
        Offer = 2
        Open = 3
        Close = 4
        LimitUP = 5
        LimitDown = 6
    End Enum

    Public Enum enumPriceSource
        Unknown = 0
        OMSLastPrice = 1
        BackOfficeLastPrice = 2
        PriceNotExistForThisSecurity = 3
    End Enum

    Public Enum enumValidateFreeSharesQtyReturnCode
        OptionDisabled = 0
        Allow = 1
        Disallow = 2
        WrongeParameters = 3
    End Enum

    Public Enum enumChangeCancelStatus
        ''' <summary>
        ''' Zero is also the value of an unassigned variable of this enum, so an unset variable
        ''' reads as NotDetermined.
        ''' </summary>
        NotDetermined = 0

        Allow = 1
        'Cancel or change
        Disallow = 2
        'for change only
    End Enum

    Public Enum enumBackOfficeSystem
        Manaf = 2
        Jallaf = 3
    End Enum

    Public Enum enumOrderDestination
        ''' <summary>
        ''' ToBroker is 0, which makes it the default for an unassigned variable of this enum.
        ''' </summary>
        ToBroker = 0
        ToCustomerCare = 1
        ToInCompleteList = 2
        ToMarket = 3
    End Enum

    Public Enum enumClassState
        EAMO_EarlyMonitoring = 1
        COCA_CoreCall = 2
        COAU_CoreAuction = 3
        COCO_CoreContinuous = 4
        CLCA_ClosingCall = 5
        CLAU_ClosingAuction = 6
        LTAL_LastTradingAtLast = 7
        COMO_CoreMonitoring = 8
        LAMO_LateMonitoring = 9
        HALT = 10
        CTAL_CoreTradingAtLast = 11
        CLSD_Closed = 12

        TAL_TradingAtLast = 13

    End Enum

    Public Enum enumSecurityTypes
        RegularMarket = 1
        Bonds = 2
        Margin = 3
    End Enum

    ''' <summary>
    ''' These numbers are passed as accountType and written straight into SQL, so CompanyPortfolio
    ''' filters on 0 and MarginAccount on 3.
    ''' </summary>
    Public Enum enumCustomerTypes
        CompanyPortfolio = 0
        SpotCustomer = 1
        ManagedAccount = 2
        MarginAccount = 3
    End Enum

    Public Enum enumOrderOrigin
        Normal = 1
        House = 2
    End Enum

    Public Enum enumDelegationType
        BuyDelegation = 3
        SellDelagation = 4
    End Enum

    Public Enum enumMarketResource
        OMSMarketID = 1
        BOMarketID = 2
        DontSpecifyMarket = 3
    End Enum

    Public Enum enumCustomerInquiryType
        ByInternalNo = 1
        ByInvestorNo = 2
    End Enum

    Public Enum enumSettlementTypes

        Regular = 0
        Cash = 1
        TPlus1 = 2
        TPlus2 = 3
        TPlus3 = 4
        ''' <summary>
        ''' Values 5 to 7 are unused, so SelersOption is 8 and TPlus5 is 9.
        ''' </summary>
        SelersOption = 8
        TPlus5 = 9


    End Enum

    Public Enum enumSecurityIdentifier
        SecuritySymbol = 1
        SecurityCode = 2
        ISIN = 3
        ''' <summary>
        ''' DontSpecifySecurity is 0, so an unassigned variable of this enum means no security is
        ''' specified.
        ''' </summary>
        DontSpecifySecurity = 0
    End Enum

    Public Enum enumSmsLanguge
        lngArabic = 1
        lngEnglish = 2
    End Enum

    Public Enum enumInstitutionalOrderType
        NormalOrder = 0
        InstitutionTrade = 1
    End Enum

    Public Enum ManafSystem
        ''' <summary>
        ''' These members carry fixed large numbers that are not a sequence, so they must be kept
        ''' exactly as written.
        ''' </summary>
        OMSServer = 311
        OMSClient = 312
        Security = 20000
        ApplicationManager = 20001
        ETrade = 20002
    End Enum

    Public Enum enumEmailType
        Inbox = 1
        Outbox = 2
        Trach = 3
    End Enum

    Public Enum enumMsgStatus
        UnRead = 0
        Read = 1
    End Enum

    Public Enum enumMsgSource
        IsUser = 1
        IsSection = 2
    End Enum

    Public Enum enumBreakdownOrderClass
        Executed = 1
        Pending = 2
    End Enum

    Public Enum enumRequestMail
        WEB = 1
        CRM = 2
    End Enum
End Namespace
