' The enums of clsCoreBankingIntegration. Order stages, statuses and interface ids are written
' to the log tables as their numbers.
Partial Public Class clsCoreBankingIntegration

    Public Enum enuIntegrationStatus
        Success
        Failure
        Ignored
    End Enum

    Public Enum enuOrderStage
        PlaceOrder = 1
        OrderApply = 2
        OrderAuthorization = 3
        OrderPick = 4
        OMTAuthorization = 5
        LeverageAuthorization = 6
        OrderConfirmation = 7
        OrderCancel = 8
        OrderReject = 9
        RedemptionProceedsSettlement = 10
        BulkOrderAllocation = 11
        BulkOrderAllocationCancel = 12
        ChangeTradePool = 13
        AutoCashSettlement = 14
        CorporateActionSettlement = 15
        SIPCharges = 16
        RefundModuleFundTransfer = 17
        RefundModuleChargeMessageGeneration = 18
    End Enum

    ' Only the Parameter type changes how LogRequest labels a line.
    Public Enum enuLogType
        Normal
        Parameter
        Parameter_Values
        Condition_Values
        InputParameterValue
        MethodParameterLog
        MethodReturnLog
        FunctionCall
        Entry
        Request
        Outgoing
        Information
        Debug
        Trace
        ErrorMessage
        Others
    End Enum

    Public Enum enuFundTransferLocation
        OrderConfirmation = 1
        LoanRepayment = 2
        BalanceTransfer = 3
    End Enum

    Public Enum VantageIntegrationInterface
        NotApplicable = 0
        None = 0
        NA = 0
        LoanCreation = 1
        LoanDisbursment = 2
        LoanRepayment = 3
        VantageIntegrationParameter = 4
        Auto_Authorised_Debit_Entry = 5
        CBS = 6
        SecHoldingsValuationUpdateOnline = 7
    End Enum

    ' Interface id logged for the Vantage parameters; the Vantage sub-interface names the row.
    Public Enum enuIntegrationInterface
        VantageIntegrationParameter = 0
    End Enum

    ' Middleware interface ids sent for fund blocks (values of clsIntMiddleware.Interface_Name).
    Public Enum enuCoreBankingInterfaces
        CoreBankingInterface_FundBlock = 20
        CoreBankingInterface_FundBlockAmend = 21
        CoreBankingInterface_FundUnBlock = 23
    End Enum

    ' InterfaceID values of logged requests that RollBackInCoreBanking reverses, named by the
    ' reversal: a logged fund block (20) is reversed by ReleaseFund, a logged release (23) by
    ' FundBlock.
    Public Enum enuCoreBankingInterface
        BalanceEnquiry = 1
        CurrencyRate = 2
        ReleaseFund = 20
        FundBlock = 23
        UnauthorizedDebitEntry = 25
        CustomerDebitTaxAccount = 40
        IncomeAccountCredit = 41
        GSTIncomeAccountCredit = 42
        TaxAccountCredit = 43
        CustomerDebitnAccountCredit = 44
        SIPIncomeAccountManualCredit = 45
        SIPIncomeAccountCredit = 46
        CustomerSIPFrequencyChange = 47
        CustomerSIPTopup = 48
    End Enum

End Class
