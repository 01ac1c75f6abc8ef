' Batch jobs through clsCoreBankingIntegration on the stand-ins (rows of SeedLedger).
Public Class BatchTests
    Inherits StandInTest

    Private Shared Function Balance(parstrAccountNo As String) As Decimal
        Return CDec(Execute("select Balance from cbs.account where AccountNo = @p0", parstrAccountNo))
    End Function

    <Fact>
    Public Sub ProcessFundTransferMovesTheBatchAmountAndItsCharges()
        ' The batch moves 250 from 1001 to 4004 with charges of 5, so 1001 is expected to drop
        ' from 1000.5 to 745.5 (250 plus the 5), while 4004 is expected at exactly 250, without
        ' the charges.
        Execute("insert into Hdr_FundTransfer values (9001, 'C1', '1001', '4004', 250, 250, '263', 'ORD1', '20261224', 'N1', '', '', '', 1, '', 5, 'FT')")
        objIntegration.ProcessFundTransfer("9001", "admin", intStatus, strError, Nothing)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Equal(745.5D, Balance("1001"))
        Assert.Equal(250D, Balance("4004"))
    End Sub

    <Fact>
    Public Sub ProcessFundTransferOfAnEmptyBatchOrBeyondTheBalanceFails()
        ' The first call runs before any batch row exists, so it gets the details-not-available
        ' message; the same batch ID is then inserted for 2000, above the 1000.5 on 1001.
        objIntegration.ProcessFundTransfer("9001", "admin", intStatus, strError, Nothing)
        Assert.Equal("Unable to Proceed CoreBanking.Transaction Details are not available", strError)
        Execute("insert into Hdr_FundTransfer values (9001, 'C1', '1001', '4004', 2000, 2000, '263', 'ORD1', '20261224', '', '', '', '', 0, '', 0, 'FT')")
        objIntegration.ProcessFundTransfer("9001", "admin", intStatus, strError, Nothing)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Failure, intStatus)
        Assert.Equal("In-sufficient fund in account", strError)
        ' The refused transfer must leave the source balance at its seeded 1000.5.
        Assert.Equal(1000.5D, Balance("1001"))
    End Sub

    <Fact>
    Public Sub ProcessMessageGenerationRecordsTheChargeMessage()
        ' Two charge batches go in together: 9002 debits account 1001 and carries two address
        ' lines, and 9003 debits 9009, an account the ledger does not know.
        Execute("insert into Hdr_ChargeMessage (BatchID, SenderReference, DebitAcNumber, PayingCurrency, PayingAmount, OurChargeCur, OurCharges, DebitCurrency, CreditCurrency, ModeOfInstruction, AcInstAddr2, AcInstAddr3) values (9002, 'SR1', '1001', 'USD', 100, 'USD', 2, 'USD', 'USD', 'SW', 'Line 2', 'Line 3'), (9003, 'SR2', '9009', 'USD', 100, 'USD', 2, 'USD', 'USD', 'SW', '', '')")
        objIntegration.ProcessMessageGeneration("9002", "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        Assert.Equal(100D, CDec(Execute("select PayingAmount from cbs.charge where SenderReference = 'SR1' and DebitAcNumber = '1001'")))
        ' Request fields are stored as name$#$value pairs, so this finds the third address line
        ' inside the recorded request text.
        Assert.Contains("AcInstAddr3$#$Line 3", CStr(Execute("select Request from cbs.charge where SenderReference = 'SR1'")))
        objIntegration.ProcessMessageGeneration("9003", "admin", intStatus, strError)
        ' The ledger's own error text follows the fixed message-generation prefix.
        Assert.Equal("Core Banking - Message Generation Failed. Message From Core Banking: Account 9009 not found", strError)
    End Sub

    <Fact>
    Public Sub ProcessSIPChargesMovesTheFeesToTheIncomeLedger()
        ' The SIP entry charges an upfront fee of 20 from source account 1001, and 5005 is
        ' registered in the book ledger table.
        Execute("insert into TblSIPCalendar (SICalenderID, SIPHdrCalID, CustomerID, SIDate, SOFBankAccountNo, INVBankAccountNo, UpfrontFeesAmt) values (7001, 71, 'C1', '2026-12-24', '1001', '4004', 20);" &
            "insert into Hdr_WealthManagerBookLedger values ('5005', '5005')")
        objIntegration.ProcessSIPCharges(7001, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        ' Only the fee moves: 1001 goes from 1000.5 to 980.5 and investment account 4004 stays at
        ' 0.
        Assert.Equal(980.5D, Balance("1001"))
        Assert.Equal(0D, Balance("4004"))
        ' The income leg posts to the income ledger account, outside the customer accounts.
        Assert.Equal(20D, CDec(Execute("select Amount from cbs.entry where AccountNo is null and InterfaceID = 3")))
        ' ReqStatusID 1 on the SIP log row marks the request as successful.
        Assert.Equal(1, CInt(Execute("select ReqStatusID from Hdr_CoreBankingOrderIntgLog where AssetClass = 'SIP' and OrderNo = 7001")))
    End Sub

    <Fact>
    Public Sub ProcessCorporateActionSettlementPaysTheReceiptToAClientWithoutCredit()
        ' With settlement account 5005 at 1000 and no leverage row for account code 1, the coupon
        ' of 150 goes from 5005 to source account 1001.
        Execute("update cbs.account set Balance = 1000 where AccountNo = '5005';" &
            "insert into Dtl_CouponMaturitySett (AssetClass, CAType, TransactionNo, AccountCode, ClientUCCCode, SETBankAccountNo, INVBankAccountNo, SOFBankAccountNo, SECCurrencyCode) values ('DB', 'COUPON', 8001, 1, 'C1', '5005', '4004', '1001', 1)")
        objIntegration.ProcessCorporateActionSettlement("DB", "COUPON", 8001, 150D, "admin", intStatus, strError)
        Assert.Equal(clsCoreBankingIntegration.enuIntegrationStatus.Success, intStatus)
        ' 1000 less 150 leaves 850 on 5005, and 1000.5 plus 150 gives 1150.5 on 1001.
        Assert.Equal(850D, Balance("5005"))
        Assert.Equal(1150.5D, Balance("1001"))
    End Sub

    <Fact>
    Public Sub ProcessCorporateActionSettlementKeepsTheReceiptOfAClientWithCredit()
        ' A leverage row for account code 1 marks the client as having credit; it belongs to asset
        ' class DB order 1, not to the settled transaction.
        Execute("update cbs.account set Balance = 1000 where AccountNo = '5005';" &
            "insert into TblLeverageOrderDetails (AssetClass, OrderNo, AccountCode, LoanAccountNo) values ('DB', 1, 1, 'L1');" &
            "insert into Dtl_CouponMaturitySett (AssetClass, CAType, TransactionNo, AccountCode, ClientUCCCode, SETBankAccountNo, INVBankAccountNo, SOFBankAccountNo, SECCurrencyCode) values ('DB', 'COUPON', 8001, 1, 'C1', '5005', '4004', '1001', 1)")
        objIntegration.ProcessCorporateActionSettlement("DB", "COUPON", 8001, 150D, "admin", intStatus, strError)
        ' With credit the 150 stays on investment account 4004 and source account 1001 keeps
        ' 1000.5.
        Assert.Equal(150D, Balance("4004"))
        Assert.Equal(1000.5D, Balance("1001"))
        ' Transaction 8002 has no settlement row, which gives the not-found message.
        objIntegration.ProcessCorporateActionSettlement("DB", "COUPON", 8002, 150D, "admin", intStatus, strError)
        Assert.Equal("Corporate Action Settlement details not found", strError)
    End Sub

End Class
